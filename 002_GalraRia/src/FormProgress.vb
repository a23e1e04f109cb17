''' <summary>
''' Tracks each file's progress as a row in the list, keyed by file name without its folder: AddNew
''' adds a row at "0 %", UpdateProgress rewrites its percent column, and RemoveProgress deletes it.
''' The window stays centred and on top, and shows only while rows remain.
''' </summary>
Public Class FormProgress
    Public Sub AddNew(ByVal strFile As String)
        Dim l As New ListViewItem
        ' The name is the key that UpdateProgress and RemoveProgress look up, so two paths ending
        ' in the same file name share one key.
        l.Name = IO.Path.GetFileName(strFile)
        l.Text = IO.Path.GetFileName(strFile)
        l.SubItems.Add("0 %")
        lvProgress.Items.Add(l)
        If Program.frmProgress.lvProgress.Items.Count > 0 Then
            Program.frmProgress.Show()
        Else
            Program.frmProgress.Hide()
        End If
    End Sub

    Public Sub UpdateProgress(ByVal strFile As String, ByVal strProg As String)
        ' Column 1 is the sub-item AddNew created, so a value such as "42" shows as "42 %".
        lvProgress.Items.Item(IO.Path.GetFileName(strFile)).SubItems(1).Text = strProg & " %"
    End Sub

    Public Sub RemoveProgress(ByVal strFile As String)
        Dim l = lvProgress.Items.Item(IO.Path.GetFileName(strFile))
        If l IsNot Nothing Then
            lvProgress.Items.Remove(l)
        End If
        If lvProgress.Items.Count > 0 Then
            MyBase.Show()
        Else
            Me.Hide()
        End If
    End Sub

    Public Sub New()
        InitializeComponent()
        ' Centres the form on the primary screen: a 1080-high screen and a 200-high form give a
        ' top of 440.
        Top = (Screen.PrimaryScreen.Bounds.Height - Height) / 2
        Left = (Screen.PrimaryScreen.Bounds.Width - Width) / 2
        TopMost = True
        Hide()
    End Sub

End Class
