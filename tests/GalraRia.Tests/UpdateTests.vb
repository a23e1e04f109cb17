Public Class UpdateTests
    Implements IClassFixture(Of SiteFixture)

    Public Sub New(ByVal site As SiteFixture)
        GalraRia.Program.SiteUrl = site.Url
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
End Class
