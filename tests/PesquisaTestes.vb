' Job 6: the related-record lookup, through the SQL Server stand-in started in this process.
Public Class PesquisaTestes
    Private Shared ReadOnly Base As String = "Server=127.0.0.1," & _
        SqlServer.Servidor.Inicia(0, IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Clientes.sql"))) & _
        ";User ID=sa;Password=x"

    <Fact> Public Sub CodigoExistenteEInexistente()
        Dim Nome As New TextBox
        ' Sql is a bare table name here. For a found code, the name box is filled and Existe turns
        ' True.
        Dim Cliente As New TextBoxEx.TextBoxEx With {.Aver = "Cliente", .Sql = "Clientes", .txtNome = Nome, .Base = Base}
        Using T As New Tela(Cliente, Nome)
            T.Foca(Cliente)
            T.Teclas("type 12")
            T.Foca(T.Inicio)
            Assert.Equal("Maria Souza", Nome.Text)
            Assert.True(Cliente.Existe)
            ' The value comes back as Long 12L because the server sends every integer column as an
            ' 8-byte value.
            Assert.Equal(12L, Cliente.Tabela("Codigo"))
            T.Foca(Cliente)
            ' Code 99 is not in the seed data, so one warning is shown, both boxes are cleared and
            ' Existe becomes False.
            T.Teclas("type 99")
            T.Foca(T.Inicio)
            Assert.Equal({"Atenção: Registro 99 no campo Cliente Inexistente!"}, T.Mensagens)
            Assert.Equal("", Nome.Text)
            Assert.Equal("", Cliente.Text)
            Assert.False(Cliente.Existe)
        End Using
    End Sub

    <Fact> Public Sub SelectComInterrogacaoCampoPorNomeNuloVazioEDesabilitado()
        Dim Nome As New TextBox
        ' The full SELECT has '?' where the typed code goes, and CampoTela picks the Nome column
        ' for display.
        Dim Cliente As New TextBoxEx.TextBoxEx With {.Aver = "Cliente", .txtNome = Nome, .Base = Base, _
            .Sql = "Select Nome, Codigo from Clientes where Codigo = '?'", .CampoTela = "Nome"}
        Using T As New Tela(Cliente, Nome)
            Cliente.Text = "7"
            Assert.True(Cliente.Verifica())
            Assert.Equal("João Lima", Nome.Text)
            ' A Null in that column shows as empty text. An empty code also passes with an empty
            ' name.
            Cliente.Sql = "Select Null as Nome from Clientes where Codigo = ?"
            Assert.True(Cliente.Verifica())
            Assert.Equal("", Nome.Text)
            Cliente.Text = ""
            Assert.True(Cliente.Verifica())
            Assert.Equal("", Nome.Text)
            ' A disabled field fails Verifica and writes the spaced-out marker into the name box
            ' without showing any message box.
            Cliente.Enabled = False
            Cliente.Text = "99"
            Assert.False(Cliente.Verifica())
            Assert.Equal("I N E X I S T E N T E", Nome.Text)
            Assert.Empty(T.Mensagens)
        End Using
    End Sub
End Class
