Imports System.Windows.Forms
Imports Xunit

''' <summary>
''' Sends keys through the control's own KeyPress and KeyDown handlers, as a form does.
''' </summary>
Public Class TxtContaConTeclas
    Inherits Global.TxtConta.TxtConta

    ''' <summary>
    ''' Raises the protected OnKeyPress once per character, in order, so each key sees the caret and
    ''' text the one before left; ChrW(8) stands for Backspace.
    ''' </summary>
    Public Sub Teclea(ByVal teclas As String)
        For Each c As Char In teclas
            OnKeyPress(New KeyPressEventArgs(c))
        Next
    End Sub

    ''' <summary>
    ''' Setting the function's result before OnKeyDown runs lets the caller read Handled as the
    ''' control's handler left it.
    ''' </summary>
    Public Function Pulsa(ByVal tecla As Keys) As KeyEventArgs
        Pulsa = New KeyEventArgs(tecla)
        OnKeyDown(Pulsa)
    End Function
End Class

Public Class TxtContaTests

    <Fact>
    Public Sub TecleaDigitosSaltandoSeparadores()
        Dim t As New TxtContaConTeclas()
        Assert.Equal("xx.xx.xx.xx.xxx", t.Text)
        t.SelectionStart = 0
        t.Teclea("123")
        ' From caret 0, "1" and "2" fill indexes 0 and 1, the "." at index 2 is stepped over, and
        ' "3" lands at index 3, so the caret ends at 4.
        Assert.Equal("12.3x.xx.xx.xxx", t.Text)
        Assert.Equal(4, t.SelectionStart)
        Assert.Equal(2L, t.NivelCuenta)
        ' A letter must leave both the text and the caret untouched.
        t.Teclea("a")
        Assert.Equal("12.3x.xx.xx.xxx", t.Text)
        Assert.Equal(4, t.SelectionStart)
        ' Each filled segment is left-padded with zeros: "12" stays and "3x" becomes "03", giving
        ' "1203"; two segments hold digits, so the level is 2.
        Assert.Equal("1203", t.Cuenta)
        Assert.Equal(2L, t.NivelCuenta)
    End Sub

    <Fact>
    Public Sub RetrocesoDevuelveElMarcador()
        Dim t As New TxtContaConTeclas()
        t.SelectionStart = 0
        ' Backspace from caret 4 turns index 3 back into "x", which leaves only the first segment
        ' filled.
        t.Teclea("123" & ChrW(8))
        Assert.Equal("12.xx.xx.xx.xxx", t.Text)
        Assert.Equal(3, t.SelectionStart)
        Assert.Equal("12", t.Cuenta)
        Assert.Equal(1L, t.NivelCuenta)
        ' Behind a separator, Backspace only steps over it; at the start it stays.
        t.Teclea(ChrW(8))
        Assert.Equal("12.xx.xx.xx.xxx", t.Text)
        Assert.Equal(2, t.SelectionStart)
        t.SelectionStart = 0
        t.Teclea(ChrW(8))
        Assert.Equal("12.xx.xx.xx.xxx", t.Text)
        Assert.Equal(0, t.SelectionStart)
    End Sub

    <Fact>
    Public Sub SuprimirBorraDesdeElCursor()
        Dim t As New TxtContaConTeclas()
        t.SelectionStart = 0
        t.Teclea("12345")
        t.SelectionStart = 4
        ' Handled must be True so the base TextBox does not delete as well; every position from
        ' index 4 on goes back to "x".
        Assert.True(t.Pulsa(Keys.Delete).Handled)
        Assert.Equal("12.3x.xx.xx.xxx", t.Text)
        Assert.Equal(5, t.SelectionStart)
        Assert.Equal("1203", t.Cuenta)
        Assert.Equal(2L, t.NivelCuenta)
        t.SelectionStart = 0
        ' Clearing from 0 empties every segment, so Cuenta becomes Nothing and the level 0.
        t.Pulsa(Keys.Delete)
        Assert.Equal("xx.xx.xx.xx.xxx", t.Text)
        Assert.Null(t.Cuenta)
        Assert.Equal(0L, t.NivelCuenta)
    End Sub

    <Fact>
    Public Sub FlechasSaltanPorSegmento()
        Dim t As New TxtContaConTeclas()
        t.SelectionStart = 0
        ' Right moves the caret onto the next separator but leaves Handled False.
        Assert.False(t.Pulsa(Keys.Right).Handled)
        Assert.Equal(2, t.SelectionStart)
        t.SelectionStart = 7
        Assert.False(t.Pulsa(Keys.Left).Handled)
        Assert.Equal(4, t.SelectionStart)
        ' With no earlier pair of separators, Left goes to the start.
        t.SelectionStart = 4
        t.Pulsa(Keys.Left)
        Assert.Equal(0, t.SelectionStart)
        t.SelectionStart = 7
        Assert.True(t.Pulsa(Keys.Down).Handled)
        Assert.Equal(7, t.SelectionStart)
    End Sub

    <Fact>
    Public Sub CuentaRellenaConCerosPorSegmento()
        Dim t As New TxtContaConTeclas()
        t.Text = "1x.2x.xx.xx.xxx"
        Assert.Equal("0102", t.Cuenta)
        Assert.Equal(2L, t.NivelCuenta)
        t.Text = "xx.xx.xx.xx.xxx"
        Assert.Null(t.Cuenta)
        Assert.Equal(0L, t.NivelCuenta)
    End Sub

    <Fact>
    Public Sub SetTextCargaUnaCuenta()
        Dim t As New TxtContaConTeclas()
        Dim visto As String = Nothing
        ' Captures the text at the moment TextChanged fires, to check that SetText raises it with
        ' the masked result.
        AddHandler t.TextChanged, Sub(sender, e) visto = t.Text
        t.SetText("1234")
        Assert.Equal("12.34.xx.xx.xxx", t.Text)
        Assert.Equal("12.34.xx.xx.xxx", visto)
        Assert.Equal("1234", t.Cuenta)
        Assert.Equal(2L, t.NivelCuenta)
        t.SetText("")
        Assert.Equal("xx.xx.xx.xx.xxx", t.Text)
        Assert.Null(t.Cuenta)
    End Sub

    <Fact>
    Public Sub ResetYTextoEnBlancoReponenLaMascara()
        Dim t As New TxtContaConTeclas()
        t.Text = "12.34.xx.xx.xxx"
        t.Reset = True
        Assert.Equal("xx.xx.xx.xx.xxx", t.Text)
        t.Text = "12.34.xx.xx.xxx"
        ' A single space counts as blank and brings the mask back, as Reset does.
        t.Text = " "
        Assert.Equal("xx.xx.xx.xx.xxx", t.Text)
    End Sub

    <Fact>
    Public Sub MascaraPropia()
        Dim t As New TxtContaConTeclas()
        ' With "#&###", the "&" shows as "." and each "#" as "x", giving segments of one and three
        ' digits.
        t.Mask = "#&###"
        Assert.Equal("x.xxx", t.Text)
        t.SelectionStart = 0
        t.Teclea("78")
        Assert.Equal("7.8xx", t.Text)
        ' "7" stays as it is and "8xx" pads to "008", so Cuenta is "7008".
        Assert.Equal("7008", t.Cuenta)
        Assert.Equal(2L, t.NivelCuenta)
    End Sub

    <Fact>
    Public Sub AyudantesCompartidos()
        ' The start is 1-based: three characters of "12345" from position 2 give "234".
        Assert.Equal("234", Global.TxtConta.TxtConta.Extrae("12345", 2, 3))
        ' Only characters in the allowed set are kept; when none remain, the result is Nothing.
        Assert.Equal("12", Global.TxtConta.TxtConta.FilterString("1x.2", "0123456789"))
        Assert.Null(Global.TxtConta.TxtConta.FilterString("x.x", "0123456789"))
    End Sub
End Class
