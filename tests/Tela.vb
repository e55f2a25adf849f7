' Test helper: a shown form with the fields, real keys through xdotool, and the control's message
' boxes closed and recorded as "caption: text".
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class Tela
    Inherits Form
    Public ReadOnly Mensagens As New List(Of String)
    ' A plain field ahead of the others: it has the focus first, and taking it back leaves a field.
    Public ReadOnly Inicio As New TextBox
    Private WithEvents Relogio As New Timer With {.Interval = 50}

    Public Sub New(ByVal ParamArray Campos() As Control)
        Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("pt-BR")
        Me.Text = "Tela" & Guid.NewGuid().ToString("N")
        Me.Controls.Add(Inicio)
        For I As Integer = 0 To Campos.Length - 1
            Campos(I).SetBounds(10, 40 + I * 30, 150, 20)
            Me.Controls.Add(Campos(I))
        Next
        Me.Show()
        Relogio.Start()
        Espera()
        Foco()
    End Sub

    ' Gives the form the X focus; a message box takes it away.
    Public Sub Foco()
        Xdotool("search --name " & Me.Text & " windowfocus")
        Espera()
    End Sub

    ' Sends xdotool's keys to the focused field, e.g. "type 12" or "key Delete".
    Public Sub Teclas(ByVal Comando As String)
        Xdotool(Comando)
        Espera()
    End Sub

    Public Sub Xdotool(ByVal Comando As String)
        Process.Start("xdotool", Comando).WaitForExit()
    End Sub

    Public Sub Espera()
        Dim Fim As Date = Now.AddMilliseconds(300)
        While Now < Fim
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        End While
    End Sub

    ' Focuses the control, which makes the field that had the focus run its LostFocus.
    Public Sub Foca(ByVal Campo As Control)
        Campo.Focus()
        Espera()
    End Sub

    ' Runs the steps in the form's own message loop, which alone acts on Tab, then closes it.
    Public Sub Roda(ByVal ParamArray Passos() As Action)
        Dim Passo As Integer = 0
        Dim Ritmo As New Timer With {.Interval = 400}
        AddHandler Ritmo.Tick, Sub()
                                   If Passo = Passos.Length Then Ritmo.Stop() : Me.Close() : Exit Sub
                                   Passos(Passo)()
                                   Passo += 1
                               End Sub
        Ritmo.Start()
        Application.Run(Me)
    End Sub

    ' Closes the newest box, as one raised while another is open is nested in it.
    Private Sub Relogio_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Relogio.Tick
        Dim Caixa As Form = Nothing
        For Each F As Form In Application.OpenForms
            If F.GetType().Name = "MessageBoxForm" Then Caixa = F
        Next
        If Caixa Is Nothing Then Exit Sub
        Mensagens.Add(Caixa.Text & ": " & Caixa.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Caixa))
        Caixa.Close()
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Relogio.Stop()
        MyBase.Dispose(disposing)
    End Sub
End Class
