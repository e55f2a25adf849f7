' Example: one form with TextBoxEx fields to try the control.
' Uso: mono Exemplo.exe "<conexão com o SQL Server>"
Public Module Exemplo
    ''' <summary>
    ''' Culture is set first so numbers and dates use pt-BR formatting. The tests run under the same
    ''' culture and expect values such as "1.234,50".
    ''' </summary>
    Sub Main(ByVal Args() As String)
        Thread.CurrentThread.CurrentCulture = New CultureInfo("pt-BR")
        Dim Tela As New Form With {.Text = "TextBoxEx - Exemplo", .Width = 400, .Height = 260}
        ' NomeCliente is read-only and left out of the tab order. It is only a display target,
        ' linked to Cliente through txtNome below.
        Dim NomeCliente As New TextBox With {.ReadOnly = True, .TabStop = False}
        Dim Cliente As New TextBoxEx.TextBoxEx With {.Aver = "Cliente", .Sql = "Clientes", .txtNome = NomeCliente}
        ' With no command-line argument, Base is never assigned, even though Cliente still gets
        ' Sql "Clientes".
        If Args.Length > 0 Then Cliente.Base = Args(0)
        Dim Valor As New TextBoxEx.TextBoxEx With {.Aver = "Valor", .TipoCampo = TextBoxEx.TextBoxEx.TipoCampoConstants.Número, _
            .CasasDecimais = 2, .PermiteNegativo = True, .Obrigatorio = True}
        Dim Data As New TextBoxEx.TextBoxEx With {.Aver = "Data", .Mascara = "__/__/____"}
        Dim Nome As New TextBoxEx.TextBoxEx With {.Aver = "Nome", .Obrigatorio = True, .MinLength = 3}
        Dim Cpf As New TextBoxEx.TextBoxEx With {.Aver = "CPF", .Mascara = "___.___.___-__"}
        Dim Campos() As TextBoxEx.TextBoxEx = {Cliente, Valor, Data, Nome, Cpf}

        ' Each field takes a 30-pixel row. For I = 2 (Data), the label sits at Top 75 and the
        ' field at Top 72, three pixels higher.
        For I As Integer = 0 To Campos.Length - 1
            Tela.Controls.Add(New Label With {.Text = Campos(I).Aver, .Left = 10, .Top = 15 + I * 30, .Width = 80})
            Campos(I).SetBounds(100, 12 + I * 30, 120, 20)
            Tela.Controls.Add(Campos(I))
        Next
        ' NomeCliente shares Cliente's row (Top 12, I = 0). It starts at Left 230, ten pixels
        ' after Cliente's field ends at 100 + 120 = 220.
        NomeCliente.SetBounds(230, 12, 150, 20)
        Tela.Controls.Add(NomeCliente)

        Dim Verificar As New Button With {.Text = "Verificar", .Left = 100, .Top = 170}
        ' The fields are checked in array order, and the loop stops at the first Verifica that
        ' returns False. The success box shows only when all five return True.
        AddHandler Verificar.Click, Sub()
                                        For Each Campo As TextBoxEx.TextBoxEx In Campos
                                            If Not Campo.Verifica() Then Exit Sub
                                        Next
                                        MsgBox("Todos os campos conferem!", MsgBoxStyle.Information, "Exemplo")
                                    End Sub
        Tela.Controls.Add(Verificar)
        ' Application.Run blocks until the form is closed.
        Application.Run(Tela)
    End Sub
End Module
