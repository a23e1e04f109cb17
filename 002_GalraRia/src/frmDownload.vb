#Region "Imports "
Imports System.IO
Imports System.Threading
#End Region
Public Class frmDownload
    ''' <summary>
    ''' The Activated event fires each time the form regains focus, so this flag makes sure the
    ''' update check thread is started only on the first activation.
    ''' </summary>
    Private isActivated As Boolean
#Region "ThreadSafeVariables"
    Public Delegate Sub downloadDel(ByVal sender As Object, ByVal ea As System.ComponentModel.AsyncCompletedEventArgs)

    Public Delegate Sub progressDel(ByVal sender As Object, ByVal ea As System.Net.DownloadProgressChangedEventArgs)

#End Region

    Private Sub frmDownload_Activated(sender As Object, e As EventArgs) Handles MyBase.Activated
        If Not isActivated Then
            isActivated = True

            ' The check runs off the UI thread so the blocking download and the Thread.Sleep
            ' pauses don't freeze the form; every UI change goes through Log or NoUpdates, which
            ' marshal back to the form.
            Dim ct As New Thread(AddressOf CheckForUpdate)

            ct.Name = "UpdateCheck"
            ct.Start(Nothing)
        End If
    End Sub

    Private Sub CheckForUpdate(ByVal state As Object)
        Dim strHtml As String
        Dim downloadURL As String
        Dim latestVersion As String
        Dim currentProduct As String()
        Dim updateProduct As String()

        Try
            Using dc As New System.Net.WebClient()
                Log("Checking for updates")
                strHtml = dc.DownloadString(SiteUrl & "/updatecheck.txt")
                ' Text without the DOWNLOAD-URL marker counts as no update, and the form closes at
                ' once without any log line.
                If strHtml.Contains("DOWNLOAD-URL") Then
                    downloadURL = ParseMid(strHtml, "DOWNLOAD-URL[", "]", True, True)
                    latestVersion = ParseMid(strHtml, "VERSION[", "]", True, True)

                    ' The version needs at least three dot-separated integer parts: "1.4.2" gives
                    ' Version(1,4,2), and a fourth part is ignored; fewer parts or a non-number
                    ' throw, and the Catch below turns that into NoUpdates.
                    updateProduct = latestVersion.Split("."c)
                    Dim updateVersion As New Version(CInt(updateProduct(0)), CInt(updateProduct(1)), CInt(updateProduct(2)))

                    ' Only the first three parts of the running version are compared, and the
                    ' comparison is numeric, so 1.2.10 counts as newer than 1.2.9.
                    currentProduct = Application.ProductVersion.Split("."c)
                    Dim currentVersion As New Version(CInt(currentProduct(0)), CInt(currentProduct(1)), CInt(currentProduct(2)))

                    Log("Comparing Executables")

                    If updateVersion > currentVersion Then
                        If MessageBox.Show("New updates found. Download now?", "Mirrored.to", MessageBoxButtons.YesNo) =
                           Windows.Forms.DialogResult.Yes Then
                            ' Removes an installer left at this path by an earlier run before the
                            ' new download writes to the same file.
                            If File.Exists(Application.StartupPath + "\new_setup.exe") Then
                                File.Delete(Application.StartupPath + "\new_setup.exe")
                            End If

                            Using Client As New System.Net.WebClient()
                                Log("Downloading latest installer")
                                AddHandler Client.DownloadProgressChanged, AddressOf DownloadProgress
                                AddHandler Client.DownloadFileCompleted, AddressOf DownloadDone
                                ' DownloadFileAsync returns at once and this thread ends; the form
                                ' stays open until DownloadDone or NoUpdates closes it.
                                Client.DownloadFileAsync(New Uri(downloadURL), Application.StartupPath + "\new_setup.exe")
                            End Using
                        Else
                            Log("Update Cancelled")
                            ' The short pauses here and below leave the last log line visible
                            ' before the form closes.
                            Thread.Sleep(1000)
                            NoUpdates()
                        End If
                    Else
                        Log("No Updates Found")
                        Thread.Sleep(2500)
                        NoUpdates()
                    End If
                Else
                    NoUpdates()
                End If
            End Using
        Catch ex As Exception
            ' An unreachable site or an unreadable version is no update: the main form opens.
            Log("Update Check Failed: " & ex.Message)
            NoUpdates()
        End Try
    End Sub

    Private Sub DownloadProgress(ByVal sender As Object, ByVal e As System.Net.DownloadProgressChangedEventArgs)
        If InvokeRequired Then
            ' Progress events can arrive on another thread, so the call is posted back to the UI
            ' thread with the same arguments.
            BeginInvoke(New progressDel(AddressOf DownloadProgress), New Object() {sender, e})
        Else
            pBar.Value = e.ProgressPercentage
            ' Bytes are shown as kilobytes rounded to two places, so 1536 bytes reads as 1.5 KB.
            lbl.Text = String.Format("Received : {0} KB of {1} KB", Math.Round((e.BytesReceived / 1024), 2),
                                     Math.Round((e.TotalBytesToReceive / 1024), 2))
        End If
    End Sub

    Private Sub DownloadDone(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
        ' The error is checked before marshalling because NoUpdates marshals itself.
        If e.Error IsNot Nothing Then
            ' A missing or partial installer is not run: the main form opens.
            Log("Download Failed: " & e.Error.Message)
            NoUpdates()
        ElseIf InvokeRequired Then
            Log("Download Complete")
            Thread.Sleep(1000)
            ' Re-enters DownloadDone on the UI thread, where the Else branch closes the form.
            BeginInvoke(New downloadDel(AddressOf DownloadDone), New Object() {sender, e})
        Else
            ' OK tells the code that showed this form that the installer was downloaded, unlike
            ' Ignore in NoUpdates.
            DialogResult = Windows.Forms.DialogResult.OK
            MyBase.Dispose()
            Me.Close()
        End If
    End Sub

#Region "ThreadSafeOperations"
    ''' <summary>
    ''' Each delegate matches the signature of the method it re-posts, so BeginInvoke can call that
    ''' same method again on the UI thread.
    ''' </summary>
    Private Delegate Sub logDel(ByVal strtext As String)

    Private Delegate Sub noUpdatesDel()

    Private Sub Log(ByVal strText As Object)
        If InvokeRequired Then
            BeginInvoke(New logDel(AddressOf Log), New Object() {strText})
        Else
            lstEvent.Items.Add(strText)
            ' Selecting the last item keeps the newest log entry in view.
            lstEvent.SelectedIndex = lstEvent.Items.Count - 1
        End If
    End Sub

    Private Sub NoUpdates()
        If InvokeRequired Then
            BeginInvoke(New noUpdatesDel(AddressOf NoUpdates))
        Else
            ' Ignore reports that no update will be installed, for every outcome other than a
            ' finished download.
            DialogResult = Windows.Forms.DialogResult.Ignore
            MyBase.Dispose()
            Me.Close()
        End If
    End Sub

#End Region

End Class
