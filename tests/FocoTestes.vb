' Jobs 7 and 8: focus colours, and Enter and Up moving between fields.
Public Class FocoTestes
    ''' <summary>
    ''' On entry a field takes BackColorFocus and selects its text. On exit a plain field returns to
    ''' SystemColors.Window, while a required one takes BackColorObrigatorio.
    ''' </summary>
    <Fact> Public Sub CoresAoEntrarESair()
        Dim Livre As New TextBoxEx.TextBoxEx With {.Text = "abc"}
        Dim Obrigatorio As New TextBoxEx.TextBoxEx With {.Obrigatorio = True}
        Using T As New Tela(Livre, Obrigatorio)
            T.Foca(Livre)
            Assert.Equal(Livre.BackColorFocus, Livre.BackColor)
            ' The expected 3 is the length of "abc", so focusing selects the whole text.
            Assert.Equal(3, Livre.SelectionLength)
            T.Foca(Obrigatorio)
            Assert.Equal(SystemColors.Window, Livre.BackColor)
            Assert.Equal(Obrigatorio.BackColorFocus, Obrigatorio.BackColor)
            T.Foca(T.Inicio)
            Assert.Equal(Obrigatorio.BackColorObrigatorio, Obrigatorio.BackColor)
        End Using
    End Sub

    <Fact> Public Sub EnterAvancaEParaCimaVolta()
        Dim A As New TextBoxEx.TextBoxEx, B As New TextBoxEx.TextBoxEx
        Dim SemEnter As New TextBoxEx.TextBoxEx With {.SimularEnter = False}
        Dim Focados As New List(Of Control)
        Using T As New Tela(A, B, SemEnter)
            ' Keys are sent as steps of Roda, one every 400 ms, inside the form's own message
            ' loop. Return moves focus from A to B and Up moves it back to A. With SimularEnter
            ' False, Return leaves the focus on SemEnter.
            T.Roda(Sub() A.Focus(), Sub() T.Xdotool("key Return"), Sub() Focados.Add(T.ActiveControl),
                   Sub() T.Xdotool("key Up"), Sub() Focados.Add(T.ActiveControl),
                   Sub() SemEnter.Focus(), Sub() T.Xdotool("key Return"), Sub() Focados.Add(T.ActiveControl))
        End Using
        Assert.Equal(New Control() {B, A, SemEnter}, Focados)
    End Sub
End Class
