' Stand-in for SQL Server, which cannot be had on these machines. It listens on 127.0.0.1 and
' speaks only the TDS that SqlClient uses here: PRELOGIN, LOGIN7 and the sp_executesql RPC of
' SqlDataAdapter. The statement runs in an in-memory SQLite database loaded from a seed script.
' Uso: mono SqlServer.exe <porta> <script.sql>
Public Module Servidor
    Private Banco As SqliteConnection
    ' Latin1_General_CI_AS
    Private ReadOnly Colacao As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Sub Main(ByVal Args() As String)
        Inicia(CInt(Args(0)), File.ReadAllText(Args(1)))
        Console.WriteLine("SQL Server (stand-in) em 127.0.0.1:" & Args(0))
        Thread.Sleep(Timeout.Infinite)
    End Sub

    ' Loads the script and answers in the background; port 0 takes a free port, which is returned.
    Public Function Inicia(ByVal Porta As Integer, ByVal Script As String) As Integer
        Banco = New SqliteConnection("Data Source=:memory:")
        Banco.Open()
        Dim Comando As New SqliteCommand(Script, Banco)
        Comando.ExecuteNonQuery()
        Dim Ouvinte As New TcpListener(IPAddress.Loopback, Porta)
        Ouvinte.Start()
        Dim Escuta As New Thread(Sub()
                                     Do
                                         Dim Cliente As TcpClient = Ouvinte.AcceptTcpClient()
                                         Dim Conexao As New Thread(Sub() Atende(Cliente))
                                         Conexao.IsBackground = True
                                         Conexao.Start()
                                     Loop
                                 End Sub)
        Escuta.IsBackground = True
        Escuta.Start()
        Return CType(Ouvinte.LocalEndpoint, IPEndPoint).Port
    End Function

    Private Sub Atende(ByVal Cliente As TcpClient)
        Dim Fluxo As Stream = Cliente.GetStream()
        Dim Tipo As Byte
        Try
            Do
                Dim Dados As Byte() = LeMensagem(Fluxo, Tipo)
                If Dados Is Nothing Then Exit Do
                Select Case Tipo
                    Case &H12
                        ' VERSION, and ENCRYPTION = not supported, so no TLS is started.
                        Envia(Fluxo, New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 15, 0, 0, 0, 0, 0, 2})
                    Case &H10
                        Envia(Fluxo, RespostaLogin())
                    Case 3
                        Envia(Fluxo, Executa(Dados))
                End Select
            Loop
        Catch ex As Exception
            ' The client sees the connection closed.
            Console.Error.WriteLine(ex.Message)
        End Try
        Cliente.Close()
    End Sub

    Private Function LeMensagem(ByVal Fluxo As Stream, ByRef Tipo As Byte) As Byte()
        Dim Mensagem As New MemoryStream
        Dim Cabecalho(7) As Byte
        Do
            If Not Le(Fluxo, Cabecalho) Then Return Nothing
            Tipo = Cabecalho(0)
            Dim Corpo(Cabecalho(2) * 256 + Cabecalho(3) - 9) As Byte
            If Not Le(Fluxo, Corpo) Then Return Nothing
            Mensagem.Write(Corpo, 0, Corpo.Length)
        Loop Until (Cabecalho(1) And 1) = 1
        Return Mensagem.ToArray()
    End Function

    Private Function Le(ByVal Fluxo As Stream, ByVal Buffer As Byte()) As Boolean
        Dim Lidos As Integer = 0
        While Lidos < Buffer.Length
            Dim N As Integer = Fluxo.Read(Buffer, Lidos, Buffer.Length - Lidos)
            If N = 0 Then Return False
            Lidos += N
        End While
        Return True
    End Function

    ' Sends a reply in packets of at most 4096 bytes, the size given at login.
    Private Sub Envia(ByVal Fluxo As Stream, ByVal Dados As Byte())
        Dim Pos As Integer = 0
        Do
            Dim Parte As Integer = Math.Min(4088, Dados.Length - Pos)
            Dim Status As Byte = If(Pos + Parte = Dados.Length, 1, 0)
            Fluxo.Write(New Byte() {4, Status, (Parte + 8) >> 8, (Parte + 8) And &HFF, 0, 0, 1, 0}, 0, 8)
            Fluxo.Write(Dados, Pos, Parte)
            Pos += Parte
        Loop While Pos < Dados.Length
    End Sub

    Private Function RespostaLogin() As Byte()
        Dim Saida As New MemoryStream
        Dim W As New BinaryWriter(Saida)
        ' ENVCHANGE: collation (the client needs it for nvarchar parameters) and packet size.
        W.Write(CByte(&HE3)) : W.Write(CShort(8)) : W.Write(CByte(7)) : W.Write(CByte(5)) : W.Write(Colacao) : W.Write(CByte(0))
        W.Write(CByte(&HE3)) : W.Write(CShort(19)) : W.Write(CByte(4)) : EscreveNome(W, "4096") : EscreveNome(W, "4096")
        ' LOGINACK with TDS 7.4.
        W.Write(CByte(&HAD)) : W.Write(CShort(1 + 4 + 1 + 2 * 9 + 4)) : W.Write(CByte(1))
        W.Write(New Byte() {&H74, 0, 0, 4}) : EscreveNome(W, "SqlServer") : W.Write(New Byte() {15, 0, 0, 0})
        EscreveFim(W, 0, 0)
        Return Saida.ToArray()
    End Function

    ' sp_executesql: @stmt, @params, then the statement's own parameters, all NVARCHAR.
    Private Function Executa(ByVal Dados As Byte()) As Byte()
        Dim Comando As New SqliteCommand("", Banco)
        ' Skips ALL_HEADERS (its length comes first), 0xFFFF, the proc id and the option flags.
        Dim Pos As Integer = BitConverter.ToInt32(Dados, 0) + 6
        Dim Indice As Integer = 0
        While Pos < Dados.Length
            Dim Nome As String = Encoding.Unicode.GetString(Dados, Pos + 1, Dados(Pos) * 2)
            ' Name, status, type, max length and collation come before the value's length.
            Pos += 1 + Dados(Pos) * 2 + 1 + 1 + 2 + 5
            Dim Tamanho As Integer = BitConverter.ToUInt16(Dados, Pos)
            Dim Valor As Object = DBNull.Value
            If Tamanho = &HFFFF Then Tamanho = 0 Else Valor = Encoding.Unicode.GetString(Dados, Pos + 2, Tamanho)
            Pos += 2 + Tamanho
            If Indice = 0 Then Comando.CommandText = Valor
            If Indice > 1 Then Comando.Parameters.AddWithValue(Nome, Valor)
            Indice += 1
        End While

        Dim Saida As New MemoryStream
        Dim W As New BinaryWriter(Saida)
        Dim Linhas As Long = 0
        SyncLock Banco
            Using Leitor As SqliteDataReader = Comando.ExecuteReader()
                Dim Tipos(Leitor.FieldCount - 1) As Byte
                ' COLMETADATA: user type, flags (nullable), type info and name of each column.
                W.Write(CByte(&H81)) : W.Write(CShort(Leitor.FieldCount))
                For I As Integer = 0 To Leitor.FieldCount - 1
                    Select Case Type.GetTypeCode(Leitor.GetFieldType(I))
                        Case TypeCode.Int64, TypeCode.Int32, TypeCode.Int16, TypeCode.Byte, TypeCode.Boolean
                            Tipos(I) = &H26
                        Case TypeCode.Double, TypeCode.Single, TypeCode.Decimal
                            Tipos(I) = &H6D
                        Case Else
                            Tipos(I) = &HE7
                    End Select
                    W.Write(0) : W.Write(CShort(1)) : W.Write(Tipos(I))
                    If Tipos(I) = &HE7 Then
                        W.Write(CShort(8000)) : W.Write(Colacao)
                    Else
                        W.Write(CByte(8))
                    End If
                    EscreveNome(W, Leitor.GetName(I))
                Next
                While Leitor.Read()
                    W.Write(CByte(&HD1))
                    For I As Integer = 0 To Leitor.FieldCount - 1
                        Dim Valor As Object = Leitor.GetValue(I)
                        If Tipos(I) = &HE7 Then
                            If IsDBNull(Valor) Then
                                W.Write(CUShort(&HFFFF))
                            Else
                                Dim Texto As Byte() = Encoding.Unicode.GetBytes(CStr(Valor))
                                W.Write(CShort(Texto.Length)) : W.Write(Texto)
                            End If
                        ElseIf IsDBNull(Valor) Then
                            W.Write(CByte(0))
                        Else
                            W.Write(CByte(8))
                            If Tipos(I) = &H26 Then W.Write(CLng(Valor)) Else W.Write(CDbl(Valor))
                        End If
                    Next
                    Linhas += 1
                End While
            End Using
        End SyncLock
        ' DONE with the row count.
        EscreveFim(W, &H10, Linhas)
        Return Saida.ToArray()
    End Function

    ' B_VARCHAR: length in characters, then UTF-16.
    Private Sub EscreveNome(ByVal W As BinaryWriter, ByVal Texto As String)
        W.Write(CByte(Texto.Length)) : W.Write(Encoding.Unicode.GetBytes(Texto))
    End Sub

    Private Sub EscreveFim(ByVal W As BinaryWriter, ByVal Status As Short, ByVal Linhas As Long)
        W.Write(CByte(&HFD)) : W.Write(Status) : W.Write(CShort(0)) : W.Write(Linhas)
    End Sub
End Module
