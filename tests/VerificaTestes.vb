' Job 5: required fields and minimum length, checked by Verifica().
Public Class VerificaTestes
    <Fact> Public Sub ObrigatorioVazioDevolveOFoco()
        ' The field shows BackColorObrigatorio from the start because the focus begins on Inicio.
        Dim Nome As New TextBoxEx.TextBoxEx With {.Aver = "Nome", .Obrigatorio = True, .BackColorObrigatorio = Color.Pink}
        Using T As New Tela(Nome)
            Assert.Equal(Color.Pink, Nome.BackColor)
            Assert.False(Nome.Verifica())
            ' The message box takes the X focus, so Foco returns it to the form before the test
            ' checks that the field regained focus.
            T.Foco()
            Assert.Equal({"Sistema Dranolix: Campo Nome Obrigatório!"}, T.Mensagens)
            Assert.True(Nome.Focused)
            Nome.Text = "Ana"
            Assert.True(Nome.Verifica())
        End Using
    End Sub

    <Fact> Public Sub MascaraIntactaNumeroZeroETamanhoMinimo()
        Dim Cpf As New TextBoxEx.TextBoxEx With {.Aver = "CPF", .Mascara = "___.___.___-__", .Obrigatorio = True}
        Dim Valor As New TextBoxEx.TextBoxEx With {.Aver = "Valor", .TipoCampo = TextBoxEx.TextBoxEx.TipoCampoConstants.Número, .Obrigatorio = True}
        Dim Codigo As New TextBoxEx.TextBoxEx With {.Aver = "Código", .MinLength = 4, .Text = "123"}
        Using T As New Tela(Cpf, Valor, Codigo)
            ' A mask with no digits counts as empty for a required field, and a numeric zero is
            ' refused. Code "123" is below MinLength 4, and the three messages appear in call
            ' order.
            Assert.False(Cpf.Verifica())
            Assert.False(Valor.Verifica())
            Assert.False(Codigo.Verifica())
            T.Espera()
            Assert.Equal({"Sistema Dranolix: Campo CPF Obrigatório!", "Sistema Dranolix: Campo Valor não pode ser zero!", _
                          "Atenção: Obrigatório informar no mínimo [4] dígitos no campo [Código]!"}, T.Mensagens)
            Codigo.Text = "1234"
            Assert.True(Codigo.Verifica())
        End Using
    End Sub
End Class
