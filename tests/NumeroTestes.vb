' Jobs 1, 2 and 9: numeric fields, their keys, defaults and Value.
Public Class NumeroTestes
    ''' <summary>
    ''' Helper that builds a numeric field with the given number of decimal places.
    ''' </summary>
    Private Function Numero(ByVal Casas As Byte) As TextBoxEx.TextBoxEx
        Return New TextBoxEx.TextBoxEx With {.TipoCampo = TextBoxEx.TextBoxEx.TipoCampoConstants.Número, .CasasDecimais = Casas}
    End Function

    <Fact> Public Sub FormataAoDefinirValorEAoSair()
        Dim Valor As TextBoxEx.TextBoxEx = Numero(2)
        Using T As New Tela(Valor)
            ' The Value setter adds the thousands separator and pads to CasasDecimais, so "1234,5"
            ' becomes "1.234,50".
            Valor.Value = "1234,5"
            Assert.Equal("1.234,50", Valor.Text)
            T.Foca(Valor)
            ' The 7 is typed over the text selected on entry. On leaving, it is padded to "7,00".
            T.Teclas("type 7")
            T.Foca(T.Inicio)
            Assert.Equal("7,00", Valor.Text)
        End Using
    End Sub

    <Fact> Public Sub TeclasDecimaisESinal()
        Dim Valor As TextBoxEx.TextBoxEx = Numero(2)
        Using T As New Tela(Valor)
            T.Foca(Valor)
            ' The "x" is dropped, the first "." becomes the decimal comma and the second "." is
            ' ignored, giving "12,53".
            T.Teclas("type x12.5.3")
            Assert.Equal("12,53", Valor.Text)
            Valor.PermiteNegativo = True
            Valor.Text = "42"
            ' With PermiteNegativo set, "-" prefixes the sign and "+" removes it.
            T.Teclas("type -")
            Assert.Equal("-42", Valor.Text)
            T.Teclas("type +")
            Assert.Equal("42", Valor.Text)
        End Using
    End Sub

    <Fact> Public Sub PadraoEValor()
        Dim Valor As TextBoxEx.TextBoxEx = Numero(2)
        Using T As New Tela(Valor)
            Valor.ValorPadrao = "1,00"
            ' A DBNull Value shows ValorPadrao.
            Valor.Value = DBNull.Value
            Assert.Equal("1,00", Valor.Text)
            T.Foca(Valor)
            ' Backspace then leaves "1,00" unchanged, while typing "," yields "0,".
            T.Teclas("key BackSpace")
            Assert.Equal("1,00", Valor.Text)
            T.Teclas("type ,")
            Assert.Equal("0,", Valor.Text)
        End Using
    End Sub

    <Fact> Public Sub CasasDecimaisAcimaDeNoveRecusadas()
        Dim Valor As TextBoxEx.TextBoxEx = Numero(2)
        Using T As New Tela(Valor)
            ' A value of 10 is rejected with a message. The field keeps 2 decimal places and its
            ' text stays "0,00".
            Valor.CasasDecimais = 10
            Assert.Equal({"Sistema Dranolix: Deve ser entre 0 e 9!"}, T.Mensagens)
            Assert.Equal(2, CInt(Valor.CasasDecimais))
            Assert.Equal("0,00", Valor.Text)
        End Using
    End Sub

    <Fact> Public Sub InteiroSemNegativoRecusaSeparadoresESinal()
        Dim Inteiro As TextBoxEx.TextBoxEx = Numero(0)
        Using T As New Tela(Inteiro)
            T.Foca(Inteiro)
            ' With zero decimals and no negatives, ".", ",", "-" and "a" are all dropped, so only
            ' the digits "152" remain.
            T.Teclas("type 1.5,-a2")
            Assert.Equal("152", Inteiro.Text)
        End Using
    End Sub
End Class
