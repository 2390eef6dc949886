' Implements a masked entry control for account codes. The mask string marks digit slots with "#"
' and separators with "&", and the control shows "x" and "." placeholders in those places. SetMask
' builds two parallel arrays from the mask: one keeps the raw mask characters and the other holds
' what is displayed. Every edit writes into the display array and then rebuilds Text from it. The
' key handlers take over Backspace, Delete and printable keys and move the caret between groups.
' KeyPress and the Cuenta getter both derive a zero-padded digit string and a group count
' (NivelCuenta) from Text.
Option Explicit On 

Imports System
Imports System.Windows.Forms
Imports System.ComponentModel

Public Class TxtConta

    ''' <summary>
    ''' aMskMask keeps the raw mask characters so the handlers can still tell separators from digit
    ''' slots after aMask has been overwritten with typed characters; tmpMask is the mask string
    ''' itself.
    ''' </summary>
    Private aMskMask() As Char, aMask() As Char, tmpMask As String
    ''' <summary>
    ''' a is one loop counter shared by every method of the class; ValorCuenta is written by the
    ''' Cuenta setter and NumNivel backs NivelCuenta.
    ''' </summary>
    Dim a As Long, ValorCuenta As Long = 0, NumNivel As Long = 0

    Private WithEvents miForm As TxtConta

    Public Sub New()
        MyBase.New()
        BorderStyle = BorderStyle.FixedSingle
        ' tmpMask starts as Nothing, which compares equal to "", so every new instance gets the
        ' default mask. It shows as "xx.xx.xx.xx.xxx": four two-digit groups and one three-digit
        ' group.
        If Mask = "" Then
            Mask = "##&##&##&##&###"
            ' The Mask setter has already run SetMask, so this call repeats it.
            SetMask()
        End If
        'el Diseñador de Windows Forms requiere esta llamada.
        InitializeComponent()
        'Agregar cualquier inicialización después de la llamada a InitializeComponent()
    End Sub

    ''' <summary>
    ''' The getter always returns False. Assigning True rebuilds Text and both arrays from the mask,
    ''' which discards any typed digits.
    ''' </summary>
    <Browsable(True), Localizable(True), DefaultValue(0), Description("Resetea la mascara del objeto, como por ejemplo para borrarlo"), Category("Appearance")> _
   Public Property Reset() As Boolean
        Get
            Return False
        End Get
        Set(ByVal value As Boolean)
            If value Then SetMask()
        End Set
    End Property

    ''' <summary>
    ''' Setting the mask immediately replaces Text with its placeholders, so any existing entry is
    ''' lost.
    ''' </summary>
    Public Property Mask() As String
        Get
            Return tmpMask
        End Get
        Set(ByVal Value As String)
            tmpMask = Value
            SetMask()
        End Set
    End Property

    Private Sub SetMask()
        On Error Resume Next
        Text = tmpMask
        Text = Text.Replace("#", "x")
        Text = Text.Replace("&", ".")
        ' Both arrays are sized to the mask length, so the index of a displayed character is also
        ' its index in the mask. With an empty mask the upper bound is -1, which gives empty
        ' arrays.
        ReDim aMask(Text.Length - 1)
        ReDim aMskMask(Text.Length - 1)
        ' Only "#" and "&" positions are written into aMask here.
        For a = 0 To tmpMask.Length - 1
            If tmpMask.Substring(a, 1) = "#" Then
                aMask.SetValue("x"c, a)
            End If
            If tmpMask.Substring(a, 1) = "&" Then
                aMask.SetValue("."c, a)
            End If
        Next

        For a = 0 To tmpMask.Length - 1
            aMskMask.SetValue(CChar(tmpMask.Substring(a, 1)), a)
        Next
    End Sub

    Private Sub TxtConta1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        ' inicio is an Object holding the caret position, and the arithmetic on it is late bound.
        Dim inicio As Object
        inicio = SelectionStart

        On Error Resume Next
        Select Case e.KeyCode
            Case Keys.Down
                ' Marking Down as handled stops it reaching the base control; Up is matched but
                ' does nothing.
                e.Handled = True
            Case Keys.Up
            Case Keys.Right
                ' With the default mask and the caret at 0, the scan stops at the separator at
                ' index 2 and the caret moves there. With the caret already on a separator, it
                ' stays put, and if no separator follows, inicio is unchanged.
                For a = inicio To aMask.Length - 1
                    Select Case aMskMask.GetValue(a)
                        Case "&"
                            inicio = a
                            Exit For
                    End Select
                Next
                SelectionStart = inicio
            Case Keys.Left
                Dim cambiado As Boolean
                cambiado = False

                ' The caret goes to two past the second separator found before it. For example,
                ' with the caret at 7, separators are found at 5 and then 2, giving 4. From 4 only
                ' the separator at 2 exists, so cambiado stays False and the caret goes to 0.
                For a = inicio To 0 Step -1
                    Select Case aMskMask.GetValue(a)
                        Case "&"
                            For x As Long = a - 1 To 0 Step -1
                                Select Case aMskMask.GetValue(x)
                                    Case "&"
                                        cambiado = True
                                        inicio = x + 2
                                        SelectionStart = inicio
                                        Exit For
                                End Select
                            Next
                            Exit For
                    End Select
                Next
                If Not cambiado Then
                    inicio = 0
                    SelectionStart = inicio
                End If
            Case Keys.Delete
                ' Only the slots from the caret onward get their placeholders back.
                For a = inicio To aMask.Length - 1
                    Select Case aMskMask.GetValue(a)
                        Case "&"
                            aMask.SetValue("."c, a)
                        Case Else
                            aMask.SetValue("x"c, a)
                    End Select
                Next
                e.Handled = True
                Dim salida As String
                salida = ""
                For a = 0 To aMask.Length - 1
                    salida += aMask.GetValue(a)
                Next
                Text = salida
                ' The caret ends one position past where Delete was pressed.
                SelectionStart = inicio + 1
        End Select
    End Sub

    Private Sub TxtConta1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles MyBase.KeyPress
        Dim inicio As Object
        inicio = SelectionStart
        On Error Resume Next
        Dim aux As String, vx As String
        ' Backspace restores the slot just before the caret to its placeholder. inicio drops by
        ' two and the caret is set to inicio + 1, so it lands on the restored slot. For example,
        ' with the caret at 4 in "12.34...", slot 3 becomes "x" and the caret moves to 3. With the
        ' caret at 0, inicio becomes -1 and the caret stays at 0.
        If e.KeyChar = ControlChars.Back Then
            If inicio <> 0 Then
                Select Case aMskMask.GetValue(inicio - 1)
                    Case "&"
                        inicio -= 1
                        aMask.SetValue("."c, inicio)
                        inicio -= 1
                    Case Else
                        inicio -= 1
                        aMask.SetValue("x"c, inicio)
                        inicio -= 1
                End Select
            Else
                inicio = -1
            End If

            e.Handled = True
            aux = ""
            For a = 0 To aMask.Length - 1
                aux += aMask.GetValue(a)
            Next
            Text = aux
            SelectionStart = inicio + 1
        Else
            If Not Char.IsControl(e.KeyChar) Then
                Select Case aMskMask.GetValue(inicio)
                    ' With the caret on a separator, the key goes into the next slot. For example,
                    ' with the caret at 2 and the key "5", slot 3 gets "5" and the caret goes to
                    ' 4. A non-digit writes nothing but still moves the caret to 3.
                    Case "&"
                        inicio += 1
                        Select Case aMskMask.GetValue(inicio)
                            Case "#"
                                If Char.IsDigit(e.KeyChar) Then
                                    aMask.SetValue(e.KeyChar, inicio)
                                Else
                                    inicio -= 1
                                End If
                            Case Else
                                Select Case aMskMask.GetValue(inicio)
                                    Case "&"
                                        aMask.SetValue(e.KeyChar, inicio)
                                End Select
                        End Select
                    ' On a digit slot, a digit is written and the caret advances by one. A
                    ' non-digit lowers inicio so that the caret is set back to where it was.
                    Case Else
                        Select Case aMskMask.GetValue(inicio)
                            Case "#"
                                If Char.IsDigit(e.KeyChar) Then
                                    aMask.SetValue(e.KeyChar, inicio)
                                Else
                                    inicio -= 1
                                End If
                            Case Else
                                Select Case aMskMask.GetValue(inicio)
                                    Case "&"
                                        aMask.SetValue(e.KeyChar, inicio)
                                End Select
                        End Select
                End Select
                ' Handling the key stops the base control from inserting it. Text is rebuilt from
                ' aMask, so its length stays equal to the mask length.
                e.Handled = True
                aux = ""
                For a = 0 To aMask.Length - 1
                    aux += aMask.GetValue(a)
                Next

                Text = aux
                SelectionStart = inicio + 1
            End If
        End If
        Dim inicio2, inicio3, nivel As Long, acumulado As String, resultadox As String, resultadoy As String
        inicio2 = 0
        inicio3 = 0
        nivel = 0
        acumulado = ""
        vx = "0123456789"
        ' The walk runs only when the digits kept from Text don't compare equal to 0, so an
        ' all-zero entry leaves acumulado empty and nivel at 0.
        If FilterString(Text, vx) <> 0 Then
            Do While inicio2 <= aMask.Length - 1
                ' Each separator closes the segment that started at inicio3. Its digits are
                ' left-padded with zeros to the segment's width. inicio3 moves past the separator
                ' only when the segment held a digit, so an empty group merges into the next one.
                ' For example, mask "##&##&##" with Text "12.xx.34" gives "12", then nothing, then
                ' "xx.34" yields "34" padded to five places, so acumulado is "1200034" and nivel
                ' is 2.
                Select Case aMskMask.GetValue(inicio2)
                    Case "&"
                        aux = ""
                        aux = Text.Substring(inicio3, inicio2 - inicio3)
                        vx = "0123456789"
                        resultadox = FilterString(aux, vx)
                        If resultadox <> vbNullString Then
                            aux = resultadox
                            Do While aux.Length < (inicio2 - inicio3)
                                aux = "0" & aux
                            Loop
                            nivel += 1
                            acumulado += aux
                            inicio3 = inicio2 + 1
                        End If
                End Select
                Select Case inicio2
                    ' The last character of Text closes the final segment in the same way,
                    ' including the last group, which has no separator after it.
                    Case Text.Length - 1

                        aux = ""
                        aux = Text.Substring(inicio3, (inicio2 + 1) - inicio3)
                        vx = "0123456789"
                        resultadoy = FilterString(aux, vx)
                        If resultadoy <> vbNullString Then
                            aux = resultadoy
                            Do While aux.Length < (inicio2 + 1) - inicio3
                                aux = "0" & aux
                            Loop
                            nivel += 1
                            acumulado += aux

                        End If
                End Select
                inicio2 += 1
            Loop
        End If
        ' This goes through the Cuenta setter, which only stores CLng of the value in
        ' ValorCuenta. An empty value raises an error that On Error Resume Next discards.
        Cuenta = acumulado
        NivelCuenta = nivel
    End Sub


    Public Shared Function Extrae(ByVal MiCadena As String, ByVal inicio As Long, ByVal cuantos As Long) As String
        ' Takes a 1-based start like Mid: Extrae("ABCDE", 2, 3) returns "BCD".
        Extrae = MiCadena.Substring(inicio - 1, cuantos)
    End Function

    Public Sub SetText(ByVal txt As String)
        On Error Resume Next
        If txt = "" Then
            For a = 0 To tmpMask.Length - 1
                ' An empty txt puts "x" back in digit slots and "." in separator slots.
                If tmpMask.Substring(a, 1) = "#" Then
                    aMask.SetValue("x"c, a)
                ElseIf tmpMask.Substring(a, 1) = "&" Then
                    aMask.SetValue("."c, a)
                Else
                    aMask.SetValue(CChar(tmpMask.Substring(a, 1)), a)
                End If
            Next
        Else
            ' Reset rebuilds Text and both arrays from the mask before the characters of txt are
            ' placed.
            Reset = True
            Dim cA As Integer
            cA = 0
            ' Each character of txt goes into the next "#" slot. When the mask position is not
            ' "#", that slot gets "." and a is stepped back so the same character is tried at the
            ' next position. For example, "1234" with the default mask becomes "12.34.xx.xx.xxx".
            For a = 0 To txt.Length - 1
                If tmpMask.Substring(cA, 1) = "#" Then
                    aMask.SetValue(CChar(txt.Substring(a, 1)), cA)
                Else
                    aMask.SetValue("."c, cA)
                    a -= 1
                End If
                cA += 1
            Next
        End If
        Dim nuevo As String
        nuevo = ""
        For a = 0 To aMask.Length - 1
            nuevo += aMask.GetValue(a)
        Next
        Text = nuevo
    End Sub

    <Description("Indica el nivel de la cuenta contable que contiene el objeto"), DefaultValue(0), Browsable(True), Category("Appearance"), Localizable(True)> _
   Public Property NivelCuenta() As Long
        Get
            Return NumNivel
        End Get
        Set(ByVal Value As Long)
            NumNivel = Value
        End Set
    End Property

    <Description("Contiene la cuenta contable rellenada con 0 en caso que no se haya rellenado"), DefaultValue(0), Category("Appearance"), Localizable(True), Browsable(True)> _
    Public Property Cuenta() As String
        Get
            Dim inicio, inicio3, nivel As Long, aux, vx As String, resultadox As String, resultadoy As String, acumulado As String
            inicio = 0
            inicio3 = 0
            nivel = 0
            acumulado = ""
            vx = "0123456789"
            If FilterString(Text, vx) <> 0 Then
                ' The same segment walk as in KeyPress, but bounded by both the Text length and
                ' the mask length.
                Do While inicio <= Text.Length - 1 And inicio <= aMask.Length - 1
                    Select Case aMskMask.GetValue(inicio)
                        Case "&"
                            aux = ""
                            aux = Text.Substring(inicio3, inicio - inicio3)
                            vx = "0123456789"
                            resultadox = FilterString(aux, vx)
                            If resultadox <> vbNullString Then
                                aux = resultadox
                                Do While aux.Length < (inicio - inicio3)
                                    aux = "0" & aux
                                Loop
                                nivel += 1
                                acumulado += aux
                                inicio3 = inicio + 1
                            End If
                    End Select
                    Select Case inicio
                        Case Text.Length - 1

                            aux = ""
                            aux = Text.Substring(inicio3, (inicio + 1) - inicio3)
                            vx = "0123456789"
                            resultadoy = FilterString(aux, vx)
                            If resultadoy <> vbNullString Then
                                aux = resultadoy
                                Do While aux.Length < (inicio + 1) - inicio3
                                    aux = "0" & aux
                                Loop
                                nivel += 1
                                acumulado += aux
                            End If
                    End Select
                    inicio += 1
                Loop
            End If
            ' Inside Get, assigning to Cuenta sets the getter's return value rather than calling
            ' the setter. The result is the padded digit string, or Nothing when no group yielded
            ' a digit.
            If acumulado <> "" Then Cuenta = acumulado
            ' Reading Cuenta also updates NivelCuenta as a side effect.
            NivelCuenta = nivel
            Return Cuenta
        End Get
        Set(ByVal Value As String)
            ValorCuenta = CLng(Value)
        End Set
    End Property
    ''' <summary>
    ''' Keeps, in order, the characters of text that appear in ValidChars, using 1-based Mid and
    ''' InStr. For example, FilterString("1x.2", "0123456789") gives "12". When nothing matches, it
    ''' returns Nothing.
    ''' </summary>
    Public Shared Function FilterString(ByRef text As String, ByRef ValidChars As String) As String
        Dim i As Long, Result As String
        For i = 1 To Len(text)
            If InStr(ValidChars, Mid$(text, i, 1)) Then
                Result = Result + Mid$(text, i, 1)
            End If
        Next i
        Return Result
    End Function

    ''' <summary>
    ''' A blank or whitespace Text re-applies the mask, and TextChanged is raised.
    ''' </summary>
    Protected Overloads Overrides Sub OnTextChanged(ByVal e As System.EventArgs)
        If Text.Trim = "" Then
            ' The nested change carries placeholder text, so for a mask with "#" or "&" slots this
            ' check does not fire again.
            Reset = True
        End If
        MyBase.OnTextChanged(e)
    End Sub

End Class
