''' <summary>
''' Runs the start-up update check against the shared site. Main is run end to end: it must take
''' SiteUrl from the INI, ask about the update, get No, and open the main form. The download form is
''' tested for accepting and for declining. Check rewrites updatecheck.txt and points SiteUrl at it
''' (or at a closed port), so each case only changes the reply text. Timers answer the message boxes
''' and close windows, so every dialog returns.
''' </summary>
Public Class UpdateTests
    Implements IClassFixture(Of SiteFixture)

    Private ReadOnly mSite As SiteFixture

    Public Sub New(ByVal site As SiteFixture)
        mSite = site
        GalraRia.Program.SiteUrl = site.Url
    End Sub

    <Fact>
    Public Sub StartReadsTheSiteSettingChecksForUpdatesThenOpensTheMainForm()
        ' The INI holds the working site URL while SiteUrl itself points at a closed port, so the
        ' question is asked only if Main reads the INI first.
        GalraRia.Program.INI_PATH = Path.Combine(mSite.Store, "GalraRia.ini")
        GalraRia.WriteINI(GalraRia.Program.INI_PATH, "Settings", "SiteUrl", mSite.Url)
        GalraRia.Program.SiteUrl = "https://localhost:1"
        Dim asked, opened As Boolean
        Using t As New Timer With {.Interval = 100}
            AddHandler t.Tick, Sub()
                                   For Each f As Form In Application.OpenForms.Cast(Of Form).ToArray()
                                       If f.GetType().Name = "MessageBoxForm" Then asked = True : f.DialogResult = DialogResult.No
                                       ' Answering No and then closing the visible main form lets
                                       ' Main return from Application.Run.
                                       If TypeOf f Is GalraRia.frmMain AndAlso f.Visible Then opened = True : f.Close()
                                   Next
                               End Sub
            t.Start()
            GalraRia.Program.Main()
        End Using
        Assert.True(asked)
        Assert.True(opened)
    End Sub

    <Fact>
    Public Sub NewerVersionAcceptedDownloadsTheInstaller()
        Using f As New GalraRia.frmDownload
            Dim result As DialogResult
            AnswerMessageBox(Sub() result = f.ShowDialog(), DialogResult.Yes)
            Assert.Equal(DialogResult.OK, result)
        End Using
        ' The saved installer must match the site's file byte for byte.
        Assert.Equal(New Net.WebClient().DownloadData(mSite.Url & "/new_setup.exe"),
                     File.ReadAllBytes(Path.Combine(Application.StartupPath, "new_setup.exe")))
    End Sub

    <Fact>
    Public Sub NewerVersionDeclinedClosesWithoutDownload()
        Using f As New GalraRia.frmDownload
            Dim result As DialogResult
            Dim text = AnswerMessageBox(Sub() result = f.ShowDialog(), DialogResult.No)
            Assert.Equal("New updates found. Download now?", text)
            Assert.Equal(DialogResult.Ignore, result)
        End Using
    End Sub

    ''' <summary>Runs the update check on the given updatecheck.txt (or a closed port when Nothing); says Yes if asked; closes a dialog left open after 20 s.</summary>
    Private Function Check(ByVal reply As String, Optional ByRef asked As String = Nothing) As DialogResult
        File.WriteAllText(Path.Combine(mSite.Store, "static", "updatecheck.txt"), reply)
        ' SiteUrl is pointed at the static folder so the check reads the file just written. A
        ' Nothing reply uses a closed port instead.
        GalraRia.Program.SiteUrl = If(reply Is Nothing, "https://localhost:1", mSite.Url & "/static")
        Dim result As DialogResult
        ' The 20-second timer closes a dialog that is still open, so a hung check cannot block the
        ' test.
        Using f As New GalraRia.frmDownload, t As New Timer With {.Interval = 20000, .Enabled = True}
            AddHandler t.Tick, Sub() f.Close()
            asked = AnswerMessageBox(Sub() result = f.ShowDialog(), DialogResult.Yes)
        End Using
        Return result
    End Function

    <Fact>
    Public Sub FailedCheckOpensTheMainForm()
        Assert.Equal(DialogResult.Ignore, Check(Nothing))
        ' A reply with an unusable link counts as a failed check, just like no reply.
        Assert.Equal(DialogResult.Ignore, Check("DOWNLOAD-URL[x] VERSION[2.0]"))
    End Sub

    <Fact>
    Public Sub FailedDownloadIsNotRun()
        ' The reply offers a version, but the file is not on the site, so the dialog still ends
        ' with Ignore.
        Assert.Equal(DialogResult.Ignore, Check("DOWNLOAD-URL[" & mSite.Url & "/static/none.exe] VERSION[9.9.9]"))
    End Sub

    <Fact>
    Public Sub OlderVersionWithTwoDigitPartIsNotOffered()
        Dim asked As String = Nothing
        ' asked stays Nothing when no message box appeared, so this version is not treated as
        ' newer.
        Assert.Equal(DialogResult.Ignore, Check("DOWNLOAD-URL[" & mSite.Url & "/new_setup.exe] VERSION[0.11.0]", asked))
        Assert.Null(asked)
    End Sub
End Class
