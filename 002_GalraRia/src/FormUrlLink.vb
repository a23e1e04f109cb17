''' <summary>
''' Dialog that collects URLs, one per line, capped at ten lines while typing. Clicking the button
''' keeps only lines starting with "http:" or "https:", stores them in Urls, and closes with
''' DialogResult OK once at least one is left. Callers should read Urls only after an OK result.
''' </summary>
Public Class FormUrlLink

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        If String.IsNullOrEmpty(Me.TextBox1.Text) Then
            MessageBox.Show("Please add url's", Program.APP_NAME, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End If
        Dim lines() = Me.TextBox1.Text.Split(New String() {Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)
        Me.Urls = (From l As String In lines
                  Where l.StartsWith("http:") Or l.StartsWith("https:")).ToArray
        If Me.Urls.Length = 0 Then
            MessageBox.Show("No valid Url, add valid url", Program.APP_NAME, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End If
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub TextBox1_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBox1.TextChanged
        If String.IsNullOrEmpty(Me.TextBox1.Text) Then Return
        ' Keeps the first ten non-empty lines, dropping extras as they are typed or pasted.
        ' Ten or fewer are left as they are, so typing goes on at the caret.
        Dim lines = Me.TextBox1.Text.Split(New String() {Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)
        If lines.Length <= 10 Then Return
        ' Setting Text raises TextChanged again; that call sees ten lines and stops at the length
        ' check. The trailing newline leaves the caret on an empty new line.
        Me.TextBox1.Text = String.Join(Environment.NewLine, (From l As String In lines
                                          Take 10).ToArray) & Environment.NewLine
        Me.TextBox1.SelectionStart = Me.TextBox1.TextLength
    End Sub

    Public Property Urls() As String()

    Public Sub New()
        InitializeComponent()
    End Sub
End Class
