Module Program
    Public Const APP_NAME As String = "GalraRia"
    ' Remote uploads are refused by the site outside 1 MB .. these sizes; IS_PRO picks the limit shown.
    Public Const REM_PRO_SIZE As Integer = 5120
    Public Const REM_REG_SIZE As Integer = 1024
    Public IS_PRO As Boolean = False

    Public INI_PATH As String = IO.Path.Combine(Application.StartupPath, "GalraRia.ini")
    Public SiteUrl As String = "https://www.mirrored.to"
    Public frmProgress As FormProgress
    Public Cookies As New Net.CookieContainer
    Public UrlUploadSyncLock As New Object

    Sub Main()
        PridaDex.ExceptionHandler.Activate()
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)
        SiteUrl = ReadINI(INI_PATH, "Settings", "SiteUrl", SiteUrl)
        frmProgress = New FormProgress
        Using f As New frmDownload
            ' OK means the installer was downloaded: run it and end, as an updater does.
            If f.ShowDialog() = DialogResult.OK Then
                Process.Start(IO.Path.Combine(Application.StartupPath, "new_setup.exe"))
                Return
            End If
        End Using
        Application.Run(New frmMain)
    End Sub
End Module
