Imports System.Windows.Forms

''' <summary>
''' A form that holds a TxtConta and a Label showing its Cuenta and NivelCuenta, updated on
''' the control's TextChanged.
''' </summary>
Module Ejemplo

    Sub Main()
        Dim campo As New Global.TxtConta.TxtConta()
        Dim etiqueta As New Label() With {.Top = 30, .Width = 260}
        Dim muestra = Sub() etiqueta.Text = "Cuenta: " & campo.Cuenta & "   Nivel: " & campo.NivelCuenta
        AddHandler campo.TextChanged, Sub(sender, e) muestra()
        muestra()
        Dim ventana As New Form() With {.Text = "TxtConta", .Width = 300, .Height = 120}
        ventana.Controls.Add(campo)
        ventana.Controls.Add(etiqueta)
        Application.Run(ventana)
    End Sub

End Module
