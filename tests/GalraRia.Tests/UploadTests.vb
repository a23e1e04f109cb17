''' <summary>
''' Runs real uploads through frmMain against the shared site and waits until no row is tagged
''' Running. The rows' tags and columns are then checked: the status text, 100 %, the speed and a
''' link whose download matches the source. The site's refusals must end rows as FailedCompletely
''' with its message shown. A failed attempt must be retryable, both in clsUpload itself and through
''' StartUpload.
''' </summary>
Public Class UploadTests
    Implements IClassFixture(Of SiteFixture)

    Private ReadOnly mSite As SiteFixture
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own folder.
    ''' </summary>
    Private ReadOnly mDir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName

    Public Sub New(ByVal site As SiteFixture)
        mSite = site
        GalraRia.Program.SiteUrl = site.Url
        GalraRia.Program.frmProgress = New GalraRia.FormProgress
    End Sub

    Private Function MakeFile(ByVal folder As String, ByVal name As String, ByVal size As Integer) As String
        Dim p = Path.Combine(folder, name)
        ' Bytes cycle through 0 to 250, so the content varies and the downloaded copy can be
        ' compared byte for byte.
        File.WriteAllBytes(p, Enumerable.Range(0, size).Select(Function(i) CByte(i Mod 251)).ToArray())
        Return p
    End Function

    Private Function Upload(ByVal f As GalraRia.frmMain, ByVal ParamArray items() As String) As ListViewItem()
        f.AddItems(items)
        f.StartUpload()
        Dim rows = f.lvUpload.Items.Cast(Of ListViewItem).ToArray()
        ' Waits up to 60 seconds for every row to leave Running. StartUpload sets Running before
        ' it returns, so the wait cannot pass too early.
        Assert.True(WaitFor(Function() rows.All(Function(l) l.Tag <> "Running"), 60))
        Return rows
    End Function

    <Fact>
    Public Sub LocalFilesUploadWithProgressAndRefusalsEndAsTheSiteSays()
        Using f As New GalraRia.frmMain
            f.Show()
            Dim good = MakeFile(mDir, "one.bin", 1200000)
            ' The first file runs alone so that the progress window can be seen while it runs. The
            ' later StartUpload skips this row because it is still Running.
            f.AddItems({good})
            f.StartUpload()
            Assert.True(GalraRia.Program.frmProgress.Visible)
            Dim rows = Upload(f, MakeFile(mDir, "banned.bin", 10), MakeFile(mDir, "black.bin", 10), MakeFile(mDir, "e999.bin", 10))
            ' The window hides only after all four rows have finished.
            Assert.False(GalraRia.Program.frmProgress.Visible)
            ' On failure, the assert message shows the row's status text.
            Assert.True("Complete" = rows(0).Tag, rows(0).SubItems(1).Text)
            Assert.Equal("100 %", rows(0).SubItems(2).Text)
            Assert.EndsWith(" KB/s", rows(0).SubItems(3).Text)
            Assert.Equal(File.ReadAllBytes(good), New Net.WebClient().DownloadData(rows(0).SubItems(4).Text))
            Assert.Equal({"FailedCompletely", "FailedCompletely", "FailedCompletely"}, rows.Skip(1).Select(Function(l) CStr(l.Tag)))
            Assert.Equal("Complete Failed: Banned Filename!", rows(1).SubItems(1).Text)
            Assert.Equal("Complete Failed: Blacklisted File...", rows(2).SubItems(1).Text)
            Assert.Equal("Complete Failed: File upload failed. Error # 999", rows(3).SubItems(1).Text)
        End Using
    End Sub

    <Fact>
    Public Sub RemoteUrlsUploadAndTooLargeIsRefused()
        Dim static1 = Path.Combine(mSite.Store, "static")
        MakeFile(static1, "remote.bin", 5000)
        ' At 1,100,000 bytes this file is over the 1 MB limit. The message's upper bound of 1024
        ' is REM_REG_SIZE, because IS_PRO is False.
        MakeFile(static1, "huge.bin", 1100000)
        Using f As New GalraRia.frmMain
            f.Show()
            Dim rows = Upload(f, mSite.Url & "/static/remote.bin", mSite.Url & "/static/huge.bin")
            Assert.True("Complete" = rows(0).Tag, rows(0).SubItems(1).Text)
            Assert.Equal(File.ReadAllBytes(Path.Combine(static1, "remote.bin")), New Net.WebClient().DownloadData(rows(0).SubItems(4).Text))
            Assert.Equal("FailedCompletely", rows(1).Tag)
            Assert.Equal("Error: File should between 1 and 1024 MB", rows(1).SubItems(1).Text)
        End Using
    End Sub

    <Fact>
    Public Sub UploadRunsAgainAfterAFailedAttempt()
        Dim u As New GalraRia.clsUpload With {.Url = "https://localhost:1/uploadify/uploadifive.php"}
        u.FileReference(MakeFile(mDir, "again.bin", 100), "Filedata")
        ' The closed port gives a RecoverableException, and the same object then succeeds once Url
        ' is changed.
        Assert.Throws(Of GalraRia.RecoverableException)(Function() u.Execute())
        u.Url = mSite.Url & "/uploadify/uploadifive.php"
        Assert.Contains("200 OK", u.Execute())
    End Sub

    <Fact>
    Public Sub StartAgainRetriesFailedItemsOnly()
        Using f As New GalraRia.frmMain
            f.Show()
            ' A closed port leaves the row Failed, which makes it eligible to run again.
            GalraRia.Program.SiteUrl = "https://localhost:1"
            Dim rows = Upload(f, MakeFile(mDir, "retry.bin", 100))
            Assert.Equal("Failed", rows(0).Tag)
            GalraRia.Program.SiteUrl = mSite.Url
            ' The new banned2 row starts, and the Failed row 0 is retried against the working
            ' site.
            rows = Upload(f, MakeFile(mDir, "banned2.bin", 10))
            Assert.True("Complete" = rows(0).Tag, rows(0).SubItems(1).Text)
            ' With no new items, StartUpload skips both the Complete and the FailedCompletely
            ' rows, so banned2 keeps its refusal text.
            rows = Upload(f)
            Assert.Equal("Complete Failed: Banned Filename!", rows(1).SubItems(1).Text)
        End Using
    End Sub
End Class
