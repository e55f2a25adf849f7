' Jobs 3 and 4: masked entry and dates.
Public Class MascaraTestes
    ''' <summary>
    ''' Typed digits fill the underscores and skip the "." and "-" literals.
    ''' </summary>
    <Fact> Public Sub DigitaApagaERolaSobreAMascara()
        Dim Cpf As New TextBoxEx.TextBoxEx With {.Mascara = "___.___.___-__"}
        Using T As New Tela(Cpf)
            T.Foca(Cpf)
            T.Teclas("type 12345678901")
            Assert.Equal("123.456.789-01", Cpf.Text)
            Cpf.Select(0, 0)
            ' Delete at position 0 shifts every digit one slot left, leaving the last slot as "_".
            T.Teclas("key Delete")
            Assert.Equal("234.567.890-1_", Cpf.Text)
            Cpf.Select(5, 0)
            ' The caret at 5 sits after the "5" at index 4, so Backspace removes that digit and
            ' shifts the rest left, giving "234.678.901-__".
            T.Teclas("key BackSpace")
            Assert.Equal("234.678.901-__", Cpf.Text)
        End Using
    End Sub

    <Fact> Public Sub EspacoCortarApagarTudoESeparadoresErrados()
        Dim Cpf As New TextBoxEx.TextBoxEx With {.Mascara = "___.___.___-__", .Aver = "CPF"}
        Using T As New Tela(Cpf)
            T.Foca(Cpf)
            ' The space between the digits is dropped and does not use up a slot, so the result is
            ' "12_".
            T.Teclas("type 1 2")
            Assert.Equal("12_.___.___-__", Cpf.Text)
            Cpf.SelectAll()
            ' Cutting copies the filled text to the clipboard and resets the field to the bare
            ' mask.
            T.Teclas("key ctrl+x")
            Assert.Equal("___.___.___-__", Cpf.Text)
            Assert.Equal("12_.___.___-__", Clipboard.GetText())
            T.Teclas("type 9")
            Cpf.SelectAll()
            T.Teclas("key Delete")
            Assert.Equal("___.___.___-__", Cpf.Text)
            ' Fourteen digits with no separators do not fit the mask. On leaving the field, one
            ' box reports incompatible content and the field reverts to the mask.
            Cpf.Text = "12345678901234"
            T.Foca(T.Inicio)
            Assert.Equal({"Sistema Dranolix: Conteúdo incompatível com o campo!"}, T.Mensagens)
            Assert.Equal("___.___.___-__", Cpf.Text)
        End Using
    End Sub

    <Fact> Public Sub DataComAnoDeDoisDigitosEDataInvalida()
        Dim Data As New TextBoxEx.TextBoxEx With {.Mascara = "__/__/____", .Aver = "Vencimento"}
        Using T As New Tela(Data)
            T.Foca(Data)
            ' Six digits leave a two-digit year. On leaving the field, "24" is expanded to "2024".
            T.Teclas("type 150324")
            Assert.Equal("15/03/24__", Data.Text)
            T.Foca(T.Inicio)
            Assert.Equal("15/03/2024", Data.Text)
            T.Foca(Data)
            ' 31/02/2024 is not a real date, so leaving the field shows the warning with Aver's
            ' name and clears the field back to the mask.
            T.Teclas("type 31022024")
            T.Foca(T.Inicio)
            Assert.Equal({"Atenção: Data Vencimento Inválida!"}, T.Mensagens)
            Assert.Equal("__/__/____", Data.Text)
        End Using
    End Sub

    <Fact> Public Sub TestaDataRecusaMesAnoEDiaImpossiveis()
        Dim Data As New TextBoxEx.TextBoxEx With {.Mascara = "__/__/____"}
        Using T As New Tela(Data)
            ' The rejected inputs are month 13, years 1799 and 2101, a February 31st, and a month
            ' written in letters.
            For Each Texto As String In {"15/13/2024", "15/03/1799", "15/03/2101", "31/02/2024", "15/ab/2024"}
                Data.Text = Texto
                Assert.False(Data.TestaData(), Texto)
            Next
            ' 29/02/2024 passes because 2024 is a leap year.
            Data.Text = "29/02/2024"
            Assert.True(Data.TestaData())
        End Using
    End Sub

    <Fact> Public Sub VerificaRecusaDataInvalidaEVoltaAMascara()
        Dim Data As New TextBoxEx.TextBoxEx With {.Mascara = "__/__/____", .Aver = "Vencimento"}
        Using T As New Tela(Data)
            T.Foca(Data)
            T.Teclas("type 31132024")
            ' Verifica on an invalid date raises two boxes with different captions. It then clears
            ' the field and keeps the focus on it, and Espera lets the timer record both boxes.
            Assert.False(Data.Verifica())
            T.Espera()
            Assert.Equal({"Atenção: Data Vencimento Inválida!", "Sistema Dranolix: Data Vencimento Inválida!"}, T.Mensagens)
            Assert.Equal("__/__/____", Data.Text)
            Assert.True(Data.Focused)
        End Using
    End Sub
End Class
