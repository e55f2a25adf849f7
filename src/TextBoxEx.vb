' Extends the WinForms text box with data-entry behaviour: numeric fields reformatted to a fixed
' number of decimals, fixed-layout masks whose separators stay in place while typing and deleting,
' required and minimum-length checks, date validation, and a lookup that runs a SQL query on the
' typed code and writes a column of the found row into a related control. Key handlers filter
' characters as they arrive. LostFocus normalizes the text and runs the lookup, and Verifica
' repeats the checks with messages. ValorPadrao and Mascara together decide what a cleared field
' shows, through SetaPadrao. Enter and Up move focus by injecting Tab keystrokes.
Imports System.ComponentModel
Imports System.Data.SqlClient

<ToolboxBitmap("tbxTextbox.ico")> <ToolboxItem(True)> _
Public Class TextBoxEx
    Inherits System.Windows.Forms.TextBox

    ''' <summary>
    ''' Texto accepts any character; Número filters keys in KeyPress and has its text reformatted
    ''' through ENumerico.
    ''' </summary>
    Enum TipoCampoConstants
        Texto
        Número
    End Enum
    ''' <summary>
    ''' Last character of the mask, captured in GotFocus; Rola appends it so the shifted text keeps
    ''' the mask's length.
    ''' </summary>
    Private UltCaracter As String
    ''' <summary>
    ''' Scratch buffer for Rola, one slot per character position of the masked text.
    ''' </summary>
    Private Guarda(50) As String
    ''' <summary>
    ''' Raised while ProcuraCadastro shows its not-found message, so a LostFocus caused by the
    ''' message box does not run the lookup again.
    ''' </summary>
    Private IgnoraEventoFoco As Boolean = False
    Private m_BackColorNormal As System.Drawing.Color
    ''' <summary>
    ''' Applied in GotFocus only when the current color is the window default or the required color.
    ''' </summary>
    Private m_BackColorFocus As System.Drawing.Color = System.Drawing.Color.FromArgb(255, 255, 255, 192)
    Private m_MinLength As Integer
    Private m_BackColorObrigatorio As System.Drawing.Color = System.Drawing.Color.MistyRose
    Dim m_TipoCampo As TipoCampoConstants
    ''' <summary>
    ''' Left true by ProcuraCadastro only when the query returned a row; false for an empty code or
    ''' no row.
    ''' </summary>
    Private m_Existe As Boolean = False
    ''' <summary>
    ''' Set true by ProcuraCadastro only when the query returns no row.
    ''' </summary>
    Private m_Invalido As Boolean = False
    Private m_DBCampo As String = ""
    Private m_CasasDecimais As Byte = 0
    Private m_ValorPadrao As String = ""
    Private m_Obrigatorio As Boolean = False
    Private m_PermiteNegativo As Boolean = False
    Private m_Mascara As String = ""
    Private m_Tabela As System.Data.DataRow
    Private m_Base As String
    Private m_txtNome As System.Windows.Forms.Control
    Private m_CampoTela As String = "1"
    Private m_Sql As String = "Select * from T Where Codigo = ?"
    Private m_Aver As String = ""
    Private m_ListaPesquisa As String = ""
    Private m_SimularEnter As Boolean = True
    ' Windows' user32: Enter and Up send Tab and Shift+Tab through it.
    Private Declare Sub keybd_event Lib "user32" (ByVal bVk As Byte, ByVal bScan As Byte, ByVal dwFlags As Integer, ByVal dwExtraInfo As Integer)
    Private Const VK_TAB As Byte = &H9
    Private Const VK_SHIFT As Byte = &H10
    Private Const KEYEVENTF_KEYUP As Integer = &H2

    <CategoryAttribute("Dranolix"), _
    Description("Mesma função da propriedade Text. Só que aceita valores nulos e formata campos numéricos.")> _
    Public Overloads Property Value() As Object
        Get
            ' Returns Text as is, so a numeric field yields its formatted string, not a number.
            Return Me.Text
        End Get
        Set(ByVal Value As Object)
            ' A database null shows the mask when there is one, otherwise the default, e.g. "0,00"
            ' for a numeric field with two decimals.
            If IsDBNull(Value) Then
                If m_Mascara = "" Then
                    Me.Text = m_ValorPadrao
                Else
                    Me.Text = m_Mascara
                End If
            Else
                Me.Text = CStr(Value)
            End If
            ' Reformats with byObrigatorio False, so assigning a value never pops the "cannot be
            ' zero" message.
            If m_TipoCampo = TipoCampoConstants.Número And m_Mascara = "" Then Me.ENumerico(False)

        End Set
    End Property

    <CategoryAttribute("Dranolix"), _
    Description("Passar para o próximo campo com ENTER.")> _
    Public Property SimularEnter() As Boolean
        Get
            Return m_SimularEnter
        End Get
        Set(ByVal Value As Boolean)
            m_SimularEnter = Value
        End Set
    End Property

    <CategoryAttribute("Dranolix"), _
    Description("Descrição do Campo.")> _
    Public Property Aver() As String
        Get
            Return m_Aver
        End Get

        Set(ByVal Value As String)
            m_Aver = Value
        End Set
    End Property

    <CategoryAttribute("Dranolix"), _
    Description("Nome da Lista Pesquisa.")> _
    Public Property ListaPesquisa() As String
        Get
            Return m_ListaPesquisa
        End Get

        Set(ByVal Value As String)
            m_ListaPesquisa = Value
        End Set
    End Property

    <CategoryAttribute("Dranolix"), _
    Description("SELECT para carregar campos relacionados.")> _
    Public Property Sql() As String
        Get
            Return m_Sql
        End Get

        Set(ByVal Value As String)
            m_Sql = Value
        End Set
    End Property

    <CategoryAttribute("Dranolix"), _
    Description("Coluna da tabela para ser exibido no campo relacionado.")> _
    Public Property CampoTela() As String
        Get
            Return m_CampoTela
        End Get

        Set(ByVal Value As String)
            m_CampoTela = Value
        End Set
    End Property

    <CategoryAttribute("Dranolix"), _
    Description("Campo relacionado.")> _
    Public Property txtNome() As System.Windows.Forms.Control
        Get
            Return m_txtNome
        End Get

        Set(ByVal Value As System.Windows.Forms.Control)
            m_txtNome = Value
        End Set
    End Property

    <CategoryAttribute("Dranolix"), _
    Description("Conexão com Banco de Dados (APENAS STRING).")> _
    Public Property Base() As String
        Get
            Return m_Base
        End Get

        Set(ByVal Value As String)
            m_Base = Value
        End Set
    End Property

    <CategoryAttribute("Dranolix"), _
    Description("Tabela com Resultado do SELECT para campos relacionados.")> _
    Public Property Tabela() As System.Data.DataRow
        Get
            Return m_Tabela
        End Get

        Set(ByVal Value As System.Data.DataRow)
            m_Tabela = Value
        End Set
    End Property

    <CategoryAttribute("Dranolix"), _
    Description("Máscara para campos. Ex. Data = __/__/____.")> _
    Public Property Mascara() As String
        Get
            Return (m_Mascara)
        End Get

        Set(ByVal Value As String)
            m_Mascara = (Value)
            ' MaxLength follows the mask length and the mask itself is the empty state; the key
            ' handlers rely on both matching.
            If m_Mascara <> "" Then
                Me.MaxLength = Len(m_Mascara)
                Me.Text = m_Mascara
            Else
                Me.Text = m_ValorPadrao
            End If
        End Set
    End Property

    <CategoryAttribute("Dranolix"), _
    Description("Campo pode aceitar valores negativos.")> _
    Public Property PermiteNegativo() As Boolean
        Get
            Return m_PermiteNegativo
        End Get

        Set(ByVal Value As Boolean)
            m_PermiteNegativo = Value
        End Set
    End Property

    <CategoryAttribute("Dranolix"), _
    Description("Define se é obrigatório informar um valor no campo.")> _
    Public Property Obrigatorio() As Boolean
        Get
            Return m_Obrigatorio
        End Get

        Set(ByVal Value As Boolean)
            m_Obrigatorio = Value

            If m_Obrigatorio Then
                Me.BackColor = m_BackColorObrigatorio
            Else
                Me.BackColor = m_BackColorNormal
            End If
        End Set
    End Property

    <CategoryAttribute("Dranolix"), _
    Description("Valor padrão quando o campo é limpo.")> _
    Public Property ValorPadrao() As String
        Get
            Return (m_ValorPadrao)
        End Get

        Set(ByVal Value As String)
            m_ValorPadrao = (Value)
            ' SetaPadrao rewrites Text at once, so changing the default at run time clears what
            ' was typed.
            SetaPadrao()
        End Set
    End Property

    <CategoryAttribute("Dranolix"), _
    Description("Número de Casas Decimais para formatar campo numérico.")> _
    Public Property CasasDecimais() As Byte
        Get
            Return m_CasasDecimais
        End Get
        Set(ByVal Value As Byte)
            ' Values above 9 are rejected with a message and the old value is kept.
            If Value > 9 Then
                MsgBox("Deve ser entre 0 e 9!", MsgBoxStyle.Critical, "Sistema Dranolix")
                Exit Property
            End If
            m_CasasDecimais = Value
            ' The default follows the decimals: 0 gives "0" for numbers and "" for text, 3 gives
            ' "0,000". Setting ValorPadrao afterwards overrides this.
            If m_CasasDecimais = 0 Then
                If m_TipoCampo = TipoCampoConstants.Número Then
                    ValorPadrao = "0"
                Else
                    ValorPadrao = ""
                End If
            Else
                ValorPadrao = "0," & New String("0"c, m_CasasDecimais)
            End If
        End Set
    End Property

    <CategoryAttribute("Dranolix"), _
    Description("Nome do Campo no Banco de Dados para gravação automática do registro.")> _
    Public Property DBCampo() As String
        Get
            Return (m_DBCampo)
        End Get

        Set(ByVal Value As String)
            m_DBCampo = (Value)
        End Set
    End Property

    <CategoryAttribute("Dranolix"), _
    Description("Tem a informação de que EXISTE o registro quando o campo é relacionado.")> _
    Public Property Existe() As Boolean
        Get
            Return m_Existe
        End Get

        Set(ByVal Value As Boolean)
            m_Existe = Value
        End Set
    End Property

    <CategoryAttribute("Dranolix"), _
    Description("[0 Texto] - Campo aceita qualquer texto  [1 Número] - Somente números.")> _
    Public Property TipoCampo() As TipoCampoConstants
        Get
            Return m_TipoCampo
        End Get
        Set(ByVal Value As TipoCampoConstants)
            m_TipoCampo = Value
            ' Only the plain defaults "" and "0" are swapped between the two types; a default such
            ' as "0,00" is kept.
            If m_TipoCampo = TipoCampoConstants.Texto And _
                (m_ValorPadrao = "0" Or m_ValorPadrao = "") Then
                m_ValorPadrao = ""
            End If

            If m_TipoCampo = TipoCampoConstants.Número And _
                (m_ValorPadrao = "0" Or m_ValorPadrao = "") Then
                m_ValorPadrao = "0"
            End If
            SetaPadrao()
        End Set
    End Property
    ''' <summary>
    ''' Passes straight through to the base color; hidden from the property grid.
    ''' </summary>
    <Description("DON'T USE ANYMORE, use BackColorNormal"), Browsable(False)> _
   Public Overrides Property BackColor() As System.Drawing.Color
        Get
            Return MyBase.BackColor
        End Get
        Set(ByVal Value As System.Drawing.Color)
            MyBase.BackColor = Value
        End Set
    End Property
    <CategoryAttribute("Dranolix"), _
   Description("Cor de Fundo Normal")> _
  Public Property BackColorNormal() As System.Drawing.Color
        Get
            BackColorNormal = m_BackColorNormal
        End Get

        Set(ByVal Value As System.Drawing.Color)
            m_BackColorNormal = Value
            If m_Obrigatorio Then
                Me.BackColor = m_BackColorObrigatorio
            Else
                Me.BackColor = m_BackColorNormal
            End If
        End Set
    End Property

    <CategoryAttribute("Dranolix"), _
    Description("Tamanho mínimo obrigatório.")> _
    Public Property MinLength() As Integer
        Get
            Return m_MinLength
        End Get
        Set(ByVal Value As Integer)
            ' Clamped to MaxLength at assignment time; a later change of MaxLength is not
            ' re-checked.
            If Value > Me.MaxLength Then
                m_MinLength = Me.MaxLength
            Else
                m_MinLength = Value
            End If
        End Set
    End Property
    <CategoryAttribute("Dranolix"), _
   Description("Cor de Fundo para campos obrigatórios.")> _
   Public Property BackColorObrigatorio() As System.Drawing.Color
        Get
            Return m_BackColorObrigatorio
        End Get

        Set(ByVal Value As System.Drawing.Color)
            m_BackColorObrigatorio = Value
            If m_Obrigatorio Then
                Me.BackColor = Me.BackColorObrigatorio
            Else
                Me.BackColor = Me.BackColorNormal
            End If
        End Set
    End Property

    <CategoryAttribute("Dranolix"), _
    Description("Cor de Fundo quando campo recebe foco.")> _
    Public Property BackColorFocus() As System.Drawing.Color
        Get
            Return m_BackColorFocus
        End Get

        Set(ByVal Value As System.Drawing.Color)
            m_BackColorFocus = Value
        End Set
    End Property

    ''' <summary>
    ''' Turns the text into a number, formats it and returns False only when the field is required,
    ''' byObrigatorio is set and the value is zero.
    ''' </summary>
    Public Function ENumerico(ByVal byObrigatorio As Boolean) As Boolean
        Dim sFormato As String

        ENumerico = False
        sFormato = "###,###,##0."
        ' Empty or non-numeric text silently becomes 0 before formatting.
        If Len(Me.Text) = 0 Then Me.Text = 0
        If IsNumeric(Me.Text) Then
        Else
            Me.Text = 0
        End If
        ' With no decimals there is no grouping, so 12345 stays "12345"; with 2 decimals the
        ' pattern becomes "###,###,##0.00", so 1234.5 shows as "1.234,50" under a culture with
        ' comma decimals.
        If m_CasasDecimais = 0 Then
            sFormato = "#############0"
        Else
            sFormato = "###,###,##0."
        End If
        ' Reached only when ValorPadrao was set to "0" or "1" after CasasDecimais; whole numbers
        ' then show without decimals and fractions with three or four, e.g. 2.5 as "2,500".
        If m_CasasDecimais = 4 And (m_ValorPadrao = "0" Or m_ValorPadrao = "1") Then
            If Me.Text <> Int(Me.Text) Then
                sFormato = "###,###,##0.000#"
            Else
                sFormato = "###,###,##0"
            End If
        Else
            sFormato = sFormato & New String("0"c, m_CasasDecimais)
        End If
        Me.Text = Format(CDbl(Me.Text), sFormato)

        ' On failure the text is selected and focus returned so the user can correct it.
        If m_Obrigatorio And byObrigatorio AndAlso CDbl(Me.Text) = 0 Then
            MsgBox("Campo " & Aver & " não pode ser zero!", MsgBoxStyle.Information, "Sistema Dranolix")
            Me.SelectAll()
            Me.Focus()
        Else
            ENumerico = True
        End If
    End Function

    ''' <summary>
    ''' Runs the checks in order; the first failure shows a message, focuses the box and returns
    ''' False, and the lookup runs last.
    ''' </summary>
    Public Function Verifica() As Boolean
        Verifica = False

        If m_TipoCampo = TipoCampoConstants.Número And m_Mascara = "" Then
            If Not ENumerico(True) Then Exit Function
        End If
        ' A masked required field fails while its text still equals the bare mask.
        If (m_Mascara <> "") And (Me.Text = m_Mascara) And m_Obrigatorio Then
            MsgBox("Campo " & Aver & " Obrigatório!", MsgBoxStyle.Critical, "Sistema Dranolix")
            Me.SelectAll()
            Me.Focus()
            Exit Function
        ElseIf (m_Mascara = "") And (m_TipoCampo = TipoCampoConstants.Texto) And _
         m_Obrigatorio And Me.Text = "" Then
            MsgBox("Campo " & Aver & " Obrigatório!", MsgBoxStyle.Critical, "Sistema Dranolix")
            Me.SelectAll()
            Me.Focus()
            Exit Function
        ElseIf (m_Mascara = "__/__/____") And Not (Me.Text = m_Mascara) AndAlso Not TestaData() Then
            MsgBox("Data " & Aver & " Inválida!", MsgBoxStyle.Critical, "Sistema Dranolix")
            Me.SelectAll()
            Me.Focus()
            Exit Function
        ElseIf m_MinLength > 0 AndAlso Len(Me.Text) < m_MinLength Then
            MsgBox("Obrigatório informar no mínimo [" & m_MinLength & "] dígitos no campo [" & m_Aver & "]!", MsgBoxStyle.Critical, "Atenção")
            Me.Focus()
            Exit Function
        End If

        ' The lookup needs both a related control and a connection string.
        If Not m_txtNome Is Nothing And Not m_Base Is Nothing Then
            If Not ProcuraCadastro() Then
                Exit Function
            End If
        End If

        Verifica = True
    End Function

    ''' <summary>
    ''' Reads Text as dd/mm/yyyy by position. "05/13/2024" fails on month 13, and "05/03/24__" is
    ''' expanded to "05/03/2024" before the year is checked against 1800–2100 and IsDate under the
    ''' current culture.
    ''' </summary>
    Public Function TestaData() As Boolean
        Dim iAno As Int16

        TestaData = False
        ' A non-numeric month such as "__" is not rejected here; it fails later at IsDate.
        If IsNumeric(Mid(Me.Text, 4, 2)) Then
            If CDbl(Mid(Me.Text, 4, 2)) > 12 Then Exit Function
        End If

        If Mid(Me.Text, 9, 2) = "__" Then
            If Not IsNumeric(Mid(Me.Text, 7, 2)) Then Exit Function
            iAno = CShort(Mid(Me.Text, 7, 2))
            iAno = iAno + 2000
            ' Keeps "dd/mm/" and appends the four-digit year, so the text changes even if a later
            ' check fails.
            Me.Text = Mid(Me.Text, 1, 6)
            Me.Text = Me.Text & CStr(iAno)

        End If

        If Not IsNumeric(Mid(Me.Text, 7, 4)) Then Exit Function
        If CDbl(Mid(Me.Text, 7, 4)) > 2100 Then Exit Function
        If CDbl(Mid(Me.Text, 7, 4)) < 1800 Then Exit Function
        If Not IsDate(Me.Text) Then Exit Function
        TestaData = True
    End Function

    ''' <summary>
    ''' Returns True when there is nothing to look up or a row is found, False when the code has no
    ''' row.
    ''' </summary>
    Public Function ProcuraCadastro() As Boolean
        Dim objAdapter As SqlDataAdapter
        Dim Dados As New DataSet
        Dim byRetorno As Boolean = False

        m_Existe = True
        m_Invalido = False


        ' "0" counts as empty, so a numeric code field at its default runs no query.
        If Len(Me.Text) = 0 Or Me.Text = "0" _
           Or Me.Text = m_Mascara Then
            m_Existe = False
            m_txtNome.Text = ""
            ProcuraCadastro = True
            Exit Function
        End If

        Dim PSql As String
        ' A bare table name such as "Clientes" becomes "Select * from Clientes where Codigo = ? ".
        If UCase(Strings.Left(m_Sql, 6)) <> "SELECT" Then
            PSql = "Select * from " & m_Sql & " where Codigo = ? "
        Else
            PSql = m_Sql
        End If

        ' The quoted form is replaced first so "'?'" does not end up as a string literal; every
        ' placeholder becomes @Codigo and shares the one value. Fill opens and closes the
        ' connection itself.
        objAdapter = New SqlDataAdapter(Replace(Replace(PSql, "'?'", "@Codigo"), "?", "@Codigo"), m_Base)
        ' The code is bound as the typed string.
        objAdapter.SelectCommand.Parameters.AddWithValue("@Codigo", Me.Text)

        Dados.Clear()
        objAdapter.Fill(Dados, "Visao")

        If Dados.Tables("Visao").Rows.Count = 0 Then
            m_Existe = False
            m_Invalido = True
            If Me.Enabled Then
                ' A related control holding just vbCr suppresses the message, but the field is
                ' still reset.
                If m_txtNome.Text <> vbCr Then
                    IgnoraEventoFoco = True
                    MsgBox("Registro " & Me.Text & " no campo " & m_Aver & " Inexistente!", MsgBoxStyle.Critical, "Atenção")
                    IgnoraEventoFoco = False
                End If
                m_txtNome.Text = ""
                SetaPadrao()
                SelecionaTexto()
            Else
                ' A disabled box cannot take focus back, so the missing record is shown in the
                ' related control instead.
                m_txtNome.Text = "I N E X I S T E N T E"
            End If
        Else
            ' The first row is kept in Tabela so callers can read its other columns.
            m_Tabela = Dados.Tables("Visao").Rows(0)
            ' A numeric CampoTela is read as a column index, so the default "1" shows the second
            ' column; any other value is a column name. A null description shows as empty.
            If IsNumeric(m_CampoTela) Then
                m_txtNome.Text = m_Tabela(CInt(m_CampoTela)) & ""
            Else
                m_txtNome.Text = m_Tabela(m_CampoTela) & ""
            End If
            byRetorno = True
        End If

        ProcuraCadastro = byRetorno
    End Function

    ''' <summary>
    ''' The mask wins over the default when both are set.
    ''' </summary>
    Public Sub SetaPadrao()
        Me.Text = m_ValorPadrao
        If m_Mascara <> "" Then Me.Text = m_Mascara
    End Sub

    ''' <summary>
    ''' Shifts characters left by one from the cursor, skipping separators. With mask "__/__/____",
    ''' text "12/34/5678" and the cursor at 0, the result is "23/45/678_".
    ''' </summary>
    Private Sub Rola()
        Dim Contador As Byte
        Dim sTemp As String

        For Contador = 0 To (Me.MaxLength - 1)
            Guarda(Contador) = Mid(Me.Text, Contador + 1, 1)
        Next
        ' When the cursor sits on a separator, the shift starts one to the right, so the next
        ' digit is removed instead.
        sTemp = Mid(Me.Text, Me.SelectionStart + 1, 1)
        If sTemp = "/" Or sTemp = "-" Or sTemp = "\" Or sTemp = "." Or sTemp = "|" Or _
                  sTemp = ":" Then
            Me.SelectionStart = Me.SelectionStart + 1
        End If
        For Contador = Me.SelectionStart To (Me.MaxLength - 2)
            sTemp = Mid(Me.Text, Contador + 2, 1)
            If sTemp = "/" Or sTemp = "-" Or sTemp = "\" Or sTemp = "." Or sTemp = "|" Or _
                  sTemp = ":" Then
                Guarda(Contador) = Mid(Me.Text, Contador + 3, 1)
                Contador = Contador + 1
            Else
                Guarda(Contador) = Mid(Me.Text, Contador + 2, 1)
            End If
        Next
        ' Rebuilding from MaxLength-1 slots plus the last mask character keeps the length equal to
        ' MaxLength.
        Me.Text = ""
        For Contador = 0 To (Me.MaxLength - 2)
            Me.Text = Me.Text & Guarda(Contador)
        Next
        Me.Text = Me.Text & UltCaracter

    End Sub

    Public Sub SelecionaTexto()
        Me.Focus()
        Me.SelectAll()
    End Sub

    ''' <summary>
    ''' Only separator positions are compared; a mismatch, e.g. from pasted text, resets the field
    ''' to the bare mask.
    ''' </summary>
    Public Sub ValidaMascara()
        Dim PosSeparador As Integer
        Dim Comparar As String = "/-\.|:"
        Dim Contador As Long

        For Contador = 1 To Len(m_Mascara)
            PosSeparador = InStr(Comparar, Mid(m_Mascara, Contador, 1), CompareMethod.Text)

            If PosSeparador > 0 Then
                If Mid(m_Mascara, Contador, 1) <> Mid(Me.Text, Contador, 1) Then
                    MsgBox("Conteúdo incompatível com o campo!", MsgBoxStyle.Critical, "Sistema Dranolix")
                    Me.Text = m_Mascara
                    Me.Focus()
                    Exit Sub
                End If

            End If
        Next
    End Sub

    Private Sub TextBoxEx_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.GotFocus

        ' Only the window default or the required color is replaced, so a custom BackColorNormal
        ' stays visible on focus.
        If Me.BackColor = SystemColors.Window Or Me.BackColor = Me.m_BackColorObrigatorio Then
            Me.BackColor = m_BackColorFocus
        End If
        If Not Me.Multiline Then
            Me.SelectAll()
        End If

        If m_Mascara <> "" Then
            ' Because the Mascara setter sets MaxLength to the mask length, this is the mask's
            ' last character.
            UltCaracter = Mid(m_Mascara, Me.MaxLength, 1)
            If Me.Text = "" Then Me.Text = m_Mascara
        End If
    End Sub

    Private Sub TextBoxEx_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        ' The injected Shift+Tab goes through the input queue, so focus moves after this handler
        ' returns.
        If e.KeyCode = Keys.Up And Not e.Shift And Not e.Control Then
            keybd_event(VK_SHIFT, 0, 0, 0)
            keybd_event(VK_TAB, 0, 0, 0)
            keybd_event(VK_TAB, 0, KEYEVENTF_KEYUP, 0)
            keybd_event(VK_SHIFT, 0, KEYEVENTF_KEYUP, 0)
        End If

        ' The Enter character itself is suppressed in KeyPress, so only the Tab takes effect.
        If e.KeyCode = Keys.Enter And Not e.Shift And Not e.Control And _
          Me.m_SimularEnter Then
            keybd_event(VK_TAB, 0, 0, 0)
            keybd_event(VK_TAB, 0, KEYEVENTF_KEYUP, 0)
        End If

        If (m_Mascara <> "") Then
            ' Delete at the very end is ignored; with everything selected the field resets to the
            ' mask, otherwise Rola shifts the text and the cursor is put back.
            If (e.KeyCode = Keys.Delete) And (Not Me.SelectionStart = Me.MaxLength) Then
                If Me.SelectionLength = Me.MaxLength Then
                    Me.Text = m_Mascara
                    e.Handled = True
                Else
                    Dim Pos As Integer
                    Pos = Me.SelectionStart
                    Call Rola()
                    e.Handled = True
                    Me.SelectionStart = Pos
                End If
            End If
        End If
    End Sub

    Private Sub TextBoxEx_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles MyBase.KeyPress
        Dim CdKey As Integer
        Dim Pos As Integer

        ' CdKey is set to 0 to mark a key as consumed so later checks skip it; e.Handled is what
        ' stops the character.
        CdKey = Asc(e.KeyChar)
        If CdKey = 13 Then CdKey = 0 : e.Handled = True

        If m_Mascara <> "" Then
            ' Ctrl+X copies the selection but then resets the whole field, not only the selected
            ' part.
            If CdKey = 24 Then
                CdKey = 0
                e.Handled = True
                If Me.SelectionLength > 0 Then
                    Clipboard.SetText(Me.SelectedText)
                End If
                Call SetaPadrao()
            End If
            ' Ctrl+C and Ctrl+V are zeroed without e.Handled, so the box still processes them
            ' while the mask logic below skips them.
            If CdKey = 3 Then
                CdKey = 0
            End If
            If CdKey = 22 Then
                CdKey = 0
            End If
        End If

        ' In an integer field, space, punctuation and letters are rejected; digits, '+', '-' and
        ' control keys such as Backspace pass, so ',' and '.' are refused.
        If ((((CdKey >= 32) And (CdKey <= 47) And (CdKey <> 45) And (CdKey <> 43)) Or ((CdKey >= 58) And _
          (CdKey <= 242)))) And m_TipoCampo <> TipoCampoConstants.Texto And _
         m_CasasDecimais = 0 Then
            CdKey = 0
            e.Handled = True
        End If

        'Eliminar as teclas para campo Número e DECIMAL
        If ((((CdKey >= 32) And (CdKey <= 43) And (CdKey <> 45) And (CdKey <> 43)) Or ((CdKey >= 58) And _
           (CdKey <= 242)) Or CdKey = 47)) And m_TipoCampo <> TipoCampoConstants.Texto And _
          m_CasasDecimais > 0 Then
            ' For decimals the rejected range stops at 43, so ',', '.', '+', '-' and digits pass
            ' and only '/' is rejected explicitly.
            CdKey = 0
            e.Handled = True
        End If

        ' In a decimal field the '.' key is turned into ',', the decimal separator this control
        ' uses, as the "0,00" defaults show.
        If m_TipoCampo = TipoCampoConstants.Número And m_CasasDecimais > 0 And CdKey = 46 Then
            e.KeyChar = ","
            CdKey = 44
        End If

        If m_TipoCampo = TipoCampoConstants.Número Then
            ' The sign is moved to the front wherever the cursor is: "12,50" plus '-' gives
            ' "-12,50", and '+' removes it again.
            If m_PermiteNegativo Then
                If CdKey = 45 Then
                    Me.Text = Replace(Me.Text, "-", "")
                    Me.Text = "-" & Me.Text
                    CdKey = 0
                    e.Handled = True
                    SelecionaTexto()
                End If
                If CdKey = 43 Then
                    Me.Text = Replace(Me.Text, "-", "")
                    CdKey = 0
                    e.Handled = True
                    Call SelecionaTexto()
                End If
            Else
                If (CdKey = 43 Or CdKey = 45) Then
                    CdKey = 0
                    e.Handled = True
                End If
            End If
            ' A second comma is refused unless the whole text is selected and about to be
            ' replaced.
            If CdKey = 44 Then
                If Len(Me.Text) <> Me.SelectionLength Then
                    If InStr(1, Me.Text, ",", CompareMethod.Text) > 0 Then
                        CdKey = 0
                        e.Handled = True
                    End If
                End If
            End If
        End If

        ' Esc is left alone so the form can still react to it.
        If m_Mascara <> "" And CdKey <> 27 Then
            If CdKey = 32 Then
                CdKey = 0
                e.Handled = True
            End If
            If CdKey = 8 Then
                If Me.SelectionLength = Me.MaxLength Then
                    Me.Text = m_Mascara
                End If
            End If
            ' Backspace steps one left and shifts like Delete there: with the cursor after "12",
            ' the "2" is removed.
            If CdKey = 8 And Me.SelectionStart > 0 Then
                Pos = Me.SelectionStart - 1
                Me.SelectionStart = Pos
                Rola()
                CdKey = 0
                e.Handled = True
                Me.SelectionStart = Pos
            End If
            ' Backspace at position 0 is swallowed so the mask is not shortened.
            If CdKey = 8 Then
                CdKey = 0
                e.Handled = True
            End If

            ' Selecting one character makes the typed key overwrite a placeholder instead of
            ' inserting, keeping the length fixed.
            If CdKey <> 0 Then
                If Me.SelectionLength = Me.MaxLength Then Me.Text = m_Mascara
                Me.SelectionLength = 1
            End If

            If CdKey <> 0 Then
                ' A separator is skipped, so the key lands in the next position and separators are
                ' never overwritten.
                If Me.SelectedText = "/" Or Me.SelectedText = "-" Or Me.SelectedText = "\" Or _
                   Me.SelectedText = "." Or Me.SelectedText = "|" Or _
                   Me.SelectedText = ":" Then
                    Me.SelectionStart = Me.SelectionStart + 1
                    Me.SelectionLength = 1
                End If
            End If
        End If
    End Sub

    Private Sub TextBoxEx_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.LostFocus
        ' The color is restored only if it is still the focus color.
        If Me.BackColor = m_BackColorFocus Then
            If m_Obrigatorio Then
                Me.BackColor = m_BackColorObrigatorio
            Else
                Me.BackColor = SystemColors.Window
            End If
        End If

        If m_TipoCampo = TipoCampoConstants.Número And m_Mascara = "" Then
            ' Formats without the zero message; Verifica is the place that reports a required
            ' zero.
            If Not ENumerico(False) Then Exit Sub
        End If
        If (m_Mascara <> "") Then ValidaMascara()
        ' A bad date resets the field to the bare mask and keeps focus on it.
        If (m_Mascara = "__/__/____") And Not (m_Mascara = Me.Text) Then
            If Not TestaData() Then
                MsgBox("Data " & m_Aver & " Inválida!", MsgBoxStyle.Critical, "Atenção")
                Me.SetaPadrao()
                Me.Focus()
                Exit Sub
            End If
        End If

        If Not m_txtNome Is Nothing And Not m_Base Is Nothing Then
            ' Skips the lookup while ProcuraCadastro's own message box is open.
            If IgnoraEventoFoco Then Exit Sub
            ProcuraCadastro()
        End If
    End Sub

    ''' <summary>
    ''' Fires on every edit of an unmasked numeric field: a lone "," becomes "0,", and empty or
    ''' non-numeric text is replaced by the default and selected.
    ''' </summary>
    Private Sub TextBoxEx_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.TextChanged
        If m_TipoCampo = TipoCampoConstants.Número And m_Mascara = "" Then
            If Me.Text = "," Then
                Me.Text = "0,"
                Me.SelectionStart = 2
            End If
            If Me.Text = "" Or Not IsNumeric(Me.Text) Then
                Me.Text = m_ValorPadrao
                Me.SelectAll()
            End If
        End If
    End Sub

    Public Sub New()
        MyBase.New()
        ' Captures the base color at construction as the normal color.
        Me.BackColorNormal = Me.BackColor
    End Sub

End Class
