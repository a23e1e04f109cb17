''' <summary>
''' Drives the forms directly, without any upload. The URL form is checked for its two refusal
''' messages, for how it filters lines, for its ten-line cap and for typed input. The main form is
''' checked for adding, exporting and clearing rows against the shared progress window. The progress
''' window is checked for showing while rows exist and hiding when the last one goes.
''' </summary>
Public Class FormTests
    <Fact>
    Public Sub UrlFormRefusesEmptyAndInvalidTextAndKeepsValidLines()
        Using f As New GalraRia.FormUrlLink
            f.Show()
            Assert.Equal("Please add url's", AnswerMessageBox(Sub() f.Button1.PerformClick()))
            Assert.Null(f.Urls)
            ' The uppercase scheme counts as invalid, just like ftp, so neither line is kept.
            f.TextBox1.Text = "ftp://a/x" & Environment.NewLine & "HTTP://b/y"
            Assert.Equal("No valid Url, add valid url", AnswerMessageBox(Sub() f.Button1.PerformClick()))
            Assert.Empty(f.Urls)
            f.TextBox1.Text = "http://a/1" & Environment.NewLine & "x" & Environment.NewLine & "https://b/2"
            f.Button1.PerformClick()
            Assert.Equal(DialogResult.OK, f.DialogResult)
            Assert.Equal(New String() {"http://a/1", "https://b/2"}, f.Urls)
        End Using
    End Sub

    <Fact>
    Public Sub UrlFormKeepsTenLines()
        Using f As New GalraRia.FormUrlLink
            ' Twelve lines go in and ten non-empty lines remain.
            f.TextBox1.Text = String.Join(Environment.NewLine, Enumerable.Range(1, 12).Select(Function(i) "http://h/" & i))
            Assert.Equal(10, f.TextBox1.Lines.Count(Function(l) l.Length > 0))
        End Using
    End Sub

    <Fact>
    Public Sub UrlFormTakesTypedKeys()
        Using f As New GalraRia.FormUrlLink
            For Each c As Char In "http://a/1"
                f.TextBox1.SelectedText = c
            Next
            Assert.Equal("http://a/1", f.TextBox1.Text)
        End Using
    End Sub

    <Fact>
    Public Sub MainFormAddsExportsAndClearsItems()
        GalraRia.Program.frmProgress = New GalraRia.FormProgress
        Using f As New GalraRia.frmMain
            f.Show()
            f.AddItems(New String() {"/tmp/a.bin", "/tmp/b.bin", "http://h/c", "https://h/d"})
            Assert.Equal(4, f.lvUpload.Items.Count)
            f.lvUpload.Items(1).Tag = "Complete"
            f.lvUpload.Items(1).SubItems(4).Text = "https://site/f/b.bin"
            f.lvUpload.Items(2).Tag = "Failed"
            Dim links = Path.GetTempFileName()
            f.ExportLinks(links)
            Assert.Equal(New String() {"https://site/f/b.bin"}, File.ReadAllLines(links))
            GalraRia.Program.frmProgress.AddNew("/tmp/a.bin")
            f.ClearList()
            Assert.Equal(0, f.lvUpload.Items.Count)
            Assert.Equal(0, GalraRia.Program.frmProgress.lvProgress.Items.Count)
            ' ClearList hides the progress window as well as emptying it.
            Assert.False(GalraRia.Program.frmProgress.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub ProgressWindowShowsWhileItemsRun()
        Dim p As New GalraRia.FormProgress
        GalraRia.Program.frmProgress = p
        p.AddNew("/tmp/dir/one.bin")
        Assert.True(p.Visible)
        ' The row is found by file name alone, so a path in another folder with the same name
        ' updates it.
        p.UpdateProgress("/other/one.bin", "42.5")
        Assert.Equal("42.5 %", p.lvProgress.Items("one.bin").SubItems(1).Text)
        p.RemoveProgress("one.bin")
        Assert.False(p.Visible)
    End Sub
End Class
