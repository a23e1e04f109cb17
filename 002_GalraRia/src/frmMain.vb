Imports System.Reflection

''' <summary>
''' Each upload reports back with its list index. Events are marshalled to the UI thread and dropped
''' if the row is gone. The item Tag then steers what StartUpload does on the next press.
''' </summary>
Public Class frmMain
    ' Running and finished uploads by list index; the item's Tag holds its state.
    Private mUploads As New Dictionary(Of Integer, iUpload)
    ''' <summary>
    ''' Built in frmMain_Load around the window handle of lvUpload's column header.
    ''' </summary>
    Private mHeader As ListViewHeader
    ''' <summary>
    ''' List-view message that returns the list's column header window. It is sent only when the
    ''' Mono field is absent.
    ''' </summary>
    Private Const LVM_GETHEADER As Integer = &H101F
    Private Declare Auto Function SendMessage Lib "user32" (ByVal hWnd As IntPtr, ByVal msg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr

    Private Sub frmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Text = APP_NAME
        Me.Icon = Icon.FromHandle(My.Resources.MAIN_ICON.GetHicon())
        ' The column header is a child window of the list: on Windows LVM_GETHEADER gives its
        ' handle, on Mono the list keeps it as its header_control.
        Dim hdr As FieldInfo = GetType(ListView).GetField("header_control", BindingFlags.NonPublic Or BindingFlags.Instance)
        ' A missing field means the framework is not Mono, so the message is sent to the list's
        ' handle. Reading lvUpload.Handle here creates the list's window if it does not exist yet.
        mHeader = New ListViewHeader(If(hdr Is Nothing, SendMessage(lvUpload.Handle, LVM_GETHEADER, IntPtr.Zero, IntPtr.Zero), CType(hdr.GetValue(lvUpload), Control).Handle))
    End Sub

    ''' <summary>
    ''' Each path or URL becomes one row, with status, progress, speed and link at sub-item indices
    ''' 1 to 4, which the handlers below write by index. The Tag stays Nothing, which StartUpload
    ''' reads as not yet started. Duplicate entries become separate rows.
    ''' </summary>
    Friend Sub AddItems(ByVal Items As IEnumerable(Of String))
        For Each s As String In Items
            Dim l As ListViewItem = lvUpload.Items.Add(s)
            l.SubItems.AddRange(New String() {"Waiting", "0 %", "", ""})
        Next
    End Sub

    Private Sub btnAddFiles_Click(sender As Object, e As EventArgs) Handles btnAddFiles.Click
        Using d As New OpenFileDialog With {.Multiselect = True, .Title = "Add Files"}
            If d.ShowDialog(Me) = DialogResult.OK Then AddItems(d.FileNames)
        End Using
    End Sub

    Private Sub btnRemoteUpload_Click(sender As Object, e As EventArgs) Handles btnRemoteUpload.Click
        Using f As New FormUrlLink
            If f.ShowDialog(Me) = DialogResult.OK Then AddItems(f.Urls)
        End Using
    End Sub

    Private Sub btnStartUpload_Click(sender As Object, e As EventArgs) Handles btnStartUpload.Click
        StartUpload()
    End Sub

    ''' <summary>
    ''' Starts every item that is new or Failed; Complete and FailedCompletely are final.
    ''' </summary>
    Friend Sub StartUpload()
        For Each l As ListViewItem In lvUpload.Items
            ' A Tag of Nothing means a new row. Running, Complete and FailedCompletely rows are
            ' skipped, so pressing start again never starts a row twice.
            If l.Tag IsNot Nothing AndAlso l.Tag <> "Failed" Then Continue For
            ' Key is the row index, which the upload hands back in every event, so rows must keep
            ' their positions while uploads run. The settings are read from the INI again for each
            ' row that starts.
            Dim u As New iUpload With {.Key = l.Index, .File = l.Text,
                .Hosts = ReadINI(INI_PATH, "Settings", "Hosts", ""),
                .UrlPass = ReadINI(INI_PATH, "Settings", "UrlPass", ""),
                .Token = ReadINI(INI_PATH, "Settings", "Token", "")}
            AddHandler u.Status, AddressOf OnStatus
            AddHandler u.UploadProgress, AddressOf OnProgress
            AddHandler u.UploadSpeed, AddressOf OnSpeed
            AddHandler u.Complete, AddressOf OnComplete
            AddHandler u.Failed, AddressOf OnFailed
            AddHandler u.FailedCompletely, AddressOf OnFailedCompletely
            ' A retried row replaces its earlier upload in the dictionary.
            mUploads(l.Index) = u
            ' Marked Running before the upload begins, so a StartUpload during this one skips the
            ' row.
            l.Tag = "Running"
            frmProgress.AddNew(l.Text)
            ' Returns at once, and the results arrive through the handlers below.
            u.UploadAsync()
        Next
    End Sub

    Private Sub btnClearList_Click(sender As Object, e As EventArgs) Handles btnClearList.Click
        ClearList()
    End Sub

    Friend Sub ClearList()
        ' Handlers are detached before each cancel, so nothing the cancelled uploads raise
        ' afterwards reaches this form. Events already posted to the UI thread are dropped by the
        ' index check once the rows are gone.
        For Each u As iUpload In mUploads.Values
            RemoveHandler u.Status, AddressOf OnStatus
            RemoveHandler u.UploadProgress, AddressOf OnProgress
            RemoveHandler u.UploadSpeed, AddressOf OnSpeed
            RemoveHandler u.Complete, AddressOf OnComplete
            RemoveHandler u.Failed, AddressOf OnFailed
            RemoveHandler u.FailedCompletely, AddressOf OnFailedCompletely
            u.CancelUpload()
        Next
        mUploads.Clear()
        lvUpload.Items.Clear()
        frmProgress.lvProgress.Items.Clear()
        frmProgress.Hide()
    End Sub

    Private Sub btnExportLinks_Click(sender As Object, e As EventArgs) Handles btnExportLinks.Click
        Using d As New SaveFileDialog With {.Filter = "Text files|*.txt", .FileName = "links.txt"}
            If d.ShowDialog(Me) = DialogResult.OK Then ExportLinks(d.FileName)
        End Using
    End Sub

    Friend Sub ExportLinks(ByVal strFile As String)
        ' Only rows tagged Complete are written, one link per line in list order. With no such
        ' rows, the file is created empty.
        IO.File.WriteAllLines(strFile, From l As ListViewItem In lvUpload.Items
                                       Where l.Tag = "Complete" Select l.SubItems(4).Text)
    End Sub

#Region "ThreadSafeOperations"
    ' iUpload raises its events on its own thread; each is handed on to the UI thread. Items
    ' cleared meanwhile are skipped.
    Private Function OnUiThread(ByVal d As [Delegate], ByVal Index As Integer, ByVal arg As Object) As Boolean
        ' Off the UI thread, the same handler is posted back with its arguments, and False tells
        ' the caller to do nothing now. On the UI thread the result says whether the row still
        ' exists: after ClearList the count is 0, so a late event for row 2 is ignored.
        If InvokeRequired Then
            BeginInvoke(d, Index, arg)
            Return False
        End If
        Return Index < lvUpload.Items.Count
    End Function

    Private Sub OnStatus(ByVal Index As Integer, ByVal strStatus As String)
        If OnUiThread(New Action(Of Integer, String)(AddressOf OnStatus), Index, strStatus) Then
            lvUpload.Items(Index).SubItems(1).Text = strStatus
        End If
    End Sub

    Private Sub OnProgress(ByVal Index As Integer, ByVal mProg As Double)
        If OnUiThread(New Action(Of Integer, Double)(AddressOf OnProgress), Index, mProg) Then
            ' For example, 42.5 shows as "42.5 %". The progress window row is found by the item's
            ' text.
            lvUpload.Items(Index).SubItems(2).Text = mProg & " %"
            frmProgress.UpdateProgress(lvUpload.Items(Index).Text, mProg)
        End If
    End Sub

    Private Sub OnSpeed(ByVal Index As Integer, ByVal mSpeed As Double)
        If OnUiThread(New Action(Of Integer, Double)(AddressOf OnSpeed), Index, mSpeed) Then
            ' For example, 1536 divided by 1024 gives 1.5, shown as "1.5 KB/s".
            lvUpload.Items(Index).SubItems(3).Text = Math.Round(mSpeed / 1024, 2) & " KB/s"
        End If
    End Sub

    Private Sub OnComplete(ByVal Index As Integer, ByVal strLink As String)
        If OnUiThread(New Action(Of Integer, String)(AddressOf OnComplete), Index, strLink) Then
            ' The link goes in column 4, which ExportLinks reads.
            lvUpload.Items(Index).SubItems(4).Text = strLink
            Finish(Index, "Complete")
        End If
    End Sub

    Private Sub OnFailed(ByVal Index As Integer)
        ' Posts Finish itself rather than this handler.
        If OnUiThread(New Action(Of Integer, String)(AddressOf Finish), Index, "Failed") Then Finish(Index, "Failed")
    End Sub

    Private Sub OnFailedCompletely(ByVal Index As Integer)
        If OnUiThread(New Action(Of Integer, String)(AddressOf Finish), Index, "FailedCompletely") Then Finish(Index, "FailedCompletely")
    End Sub

    ''' <summary>
    ''' The state set here decides the next StartUpload: Failed is retried, while Complete and
    ''' FailedCompletely are not. The row's line is also removed from the progress window.
    ''' </summary>
    Private Sub Finish(ByVal Index As Integer, ByVal strState As String)
        ' Needed because OnFailed and OnFailedCompletely post this method directly, so no other
        ' index check runs on the UI thread.
        If Index >= lvUpload.Items.Count Then Return
        lvUpload.Items(Index).Tag = strState
        frmProgress.RemoveProgress(lvUpload.Items(Index).Text)
    End Sub
#End Region

End Class
