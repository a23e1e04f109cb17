''' <summary>
''' Uploads one local file or remote URL to a hosting site on a background thread and reports each
''' stage through events tagged with Key. UploadAsync runs UploadFile on a new thread. A File
''' starting with http: or https: goes to UploadUrl. Otherwise the filename is validated, the file
''' is posted with progress and speed forwarded from clsUpload, and a second request turns the
''' returned name into a download link. The paths end in Complete, Failed or FailedCompletely, all
''' raised on the worker thread, so handlers that touch a UI must marshal back themselves.
''' </summary>
Public Class iUpload

    Public Username As String = ""
    Public Password As String = ""
    Public UrlPass As String = ""
    ''' <summary>
    ''' Either a local path or a URL beginning with http: or https:, which switches the upload to
    ''' the remote-URL path.
    ''' </summary>
    Public File As String = ""
    ''' <summary>
    ''' Semicolon-separated host names, passed whole into the link request for files and split into
    ''' form fields for URLs.
    ''' </summary>
    Public Hosts As String = ""
    ''' <summary>
    ''' Passed as Index on every event so one listener can tell several instances apart.
    ''' </summary>
    Public Key As Int32
    Public Token As String = ""
    Public SessionId As String = ""


    ''' <summary>
    ''' Only one worker per instance; UploadAsync aborts any earlier one before starting again.
    ''' </summary>
    Private mThread As Threading.Thread


    Public Event Status(ByVal Index As Integer, ByVal strStatus As String)
    Public Event Complete(ByVal Index As Integer, ByVal strLink As String)
    Public Event Failed(ByVal Index As Integer)
    Public Event FailedCompletely(ByVal Index As Integer)
    Public Event UploadProgress(ByVal Index As Integer, ByVal mProg As Double)
    Public Event UploadSpeed(ByVal Index As Integer, ByVal mSpeed As Double)


    Private Sub UploadFile()
        Dim strInput As String = ""
        Dim objWC As New Net.WebClient

        Try
            ' UploadUrl runs inside this Try, so the UnrecoverableException it throws still lands
            ' in the catches below and ends in FailedCompletely.
            If File.StartsWith("http:") Or File.StartsWith("https:") Then
                UploadUrl()
                Exit Sub
            End If


            RaiseEvent Status(Key, "Preparing file upload")
            ' A network error here falls to the general catch and raises Failed, not
            ' FailedCompletely.
            strInput = objWC.DownloadString(String.Format("{1}/fnvalidator.php?fn={0}", Uri.EscapeDataString(IO.Path.GetFileName(File)), SiteUrl))

            ' A reply without this marker means the name is refused, which is treated as final
            ' rather than retryable.
            If Not strInput.Contains("###000###") Then
                RaiseEvent Status(Key, String.Format("Sorry, uploading with filename  '{0}' is not allowed!", IO.Path.GetFileName(File)))
                Throw New UnrecoverableException("Banned Filename!")

            End If


            Dim objUpl As New clsUpload
            Dim objInput As Net.HttpWebResponse
            Dim objRequest As Net.HttpWebRequest

            'Send Upload Request
            RaiseEvent Status(Key, "Uploading...")

            objUpl.Url = SiteUrl & "/uploadify/uploadifive.php"
            objUpl.Timeout = 60000


            objUpl.AddParam("timestamp", "")
            objUpl.AddParam("token", Token)
            ' The file is sent under the form field name Filedata along with the timestamp and
            ' token fields added above.
            objUpl.FileReference(File, "Filedata")

            ' OnProgress and OnSpeed re-raise the uploader's figures with Key attached.
            AddHandler objUpl.Progress, AddressOf OnProgress
            AddHandler objUpl.Speed, AddressOf OnSpeed

            strInput = objUpl.Execute()
            objUpl.Dispose()

            ' Anything other than a reply containing 200 OK is treated as retryable and raises
            ' Failed.
            If Not strInput.Contains("200 OK") Then
                RaiseEvent Status(Key, "Failed: Unexpected Data Returned From Server")
                RaiseEvent Failed(Key)
                Exit Sub
            End If

            ' An empty result from ParseMid means no stored name came back, which is also
            ' retryable.
            Dim strLink As String = ParseMid(strInput, "{""fileName"": """, """", True, True)
            Dim strVar As String = ""
            If strLink.Length <= 0 Then
                RaiseEvent Status(Key, "Failed: Invalid Filename Returned")
                RaiseEvent Failed(Key)
                Exit Sub
            End If

            'Upload Succeeded - Now Process

            Dim FinfoUpload As New IO.FileInfo(File)
            ' For example, name a.zip of 2048 bytes, Hosts h1;h2 and UrlPass p give
            ' a.zip#0#2048;0;@e@#H#h1;h2#P#p, which is then Base64-encoded into the query string.
            strVar = String.Format("{0}#0#{1};0;@e@#H#{2}#P#{3}", strLink, FinfoUpload.Length, Hosts, UrlPass)

            Dim byData() As Byte = System.Text.Encoding.UTF8.GetBytes(strVar)

            RaiseEvent Status(Key, "Upload Complete, Generating Link...")
            objRequest = Net.HttpWebRequest.Create(SiteUrl & "/process.php?&source=desktop&data=" & Convert.ToBase64String(byData))
            objRequest.Method = "GET"
            objRequest.Timeout = 30000
            objRequest.Accept = "*/*"
            objRequest.AutomaticDecompression = Net.DecompressionMethods.GZip Or Net.DecompressionMethods.Deflate
            objRequest.UserAgent = "Mozilla/5.0 (Windows NT 6.1; rv:7.0.1) Gecko/20100101 Firefox/7.0.1"
            objRequest.KeepAlive = False
            objRequest.CookieContainer = Cookies
            ' HTTP error statuses make GetResponse throw WebException, which the general catch
            ' reports as Failed.
            objInput = objRequest.GetResponse()

            Using objRDR As New IO.StreamReader(objInput.GetResponseStream)
                strInput = objRDR.ReadToEnd()
                objRDR.Close()
            End Using

            ' The link is read only from a page containing this phrase; blacklist and error 999
            ' replies are final, and any other reply is retryable here.
            If strInput.Contains("download links will appear") Then
                strLink = ParseMid(strInput, "link1"").innerHTML = '<a href=""", """", True, True)
                If strLink.Length > 0 Then
                    RaiseEvent Status(Key, "Complete")
                    RaiseEvent UploadProgress(Key, 100)
                    RaiseEvent Complete(Key, strLink)
                Else
                    RaiseEvent Status(Key, "Failed: Unable To Generate Download Link")
                    RaiseEvent Failed(Key)
                End If
            Else
                If strInput.Contains("file has been blacklisted") Then
                    Throw New UnrecoverableException("Blacklisted File...")

                ElseIf strInput.Contains("Error code 999") Then
                    Throw New UnrecoverableException("File upload failed. Error # 999")
                Else
                    RaiseEvent Status(Key, "Failed: Unable To Generate Download Link")
                    RaiseEvent Failed(Key)
                End If

            End If
        Catch ex As Threading.ThreadAbortException
            RaiseEvent Status(Key, "Upload Cancelled")
            RaiseEvent Failed(Key)
        Catch ex As RecoverableException
            RaiseEvent Status(Key, "Failed: " & ex.Message)
            RaiseEvent Failed(Key)
        Catch ex As UnrecoverableException
            RaiseEvent Status(Key, "Complete Failed: " & ex.Message)
            RaiseEvent FailedCompletely(Key)
        Catch ex As Exception
            RaiseEvent Status(Key, "Error: Upload cancelled")
            RaiseEvent Failed(Key)
        Finally
            ' Runs on every path, including the early exits and the URL branch.
            objWC.Dispose()
        End Try
    End Sub
    Private Sub UploadUrl()
        RaiseEvent Status(Key, "Upload in Queue...")
        ' Status is raised before waiting, so a queued upload shows Upload in Queue until no other
        ' thread holds UrlUploadSyncLock.
        SyncLock UrlUploadSyncLock

            Dim mHosts() As String
            Dim mVarPost As String
            Dim byData() As Byte
            Dim objRequest As Net.HttpWebRequest
            Dim objInput As Net.HttpWebResponse

            RaiseEvent Status(Key, "Uploading ...")

            ' Empty entries are dropped, so a;b;;c becomes three hosts.
            mHosts = Hosts.Split(New String() {";"}, StringSplitOptions.RemoveEmptyEntries)
            ' Each host becomes a field whose name and value are the same, so a and b give a=a&b=b
            ' after the fixed fields.
            mVarPost = String.Format("url={0}&mail=&pass=&flashorhtml=html5&enableflash=0&{1}",
                                     Uri.EscapeDataString(File), String.Join("&", mHosts.Select(Function(s As String) s & "=" & s).ToArray))

            byData = System.Text.Encoding.UTF8.GetBytes(mVarPost)
            objRequest = Net.WebRequest.Create(SiteUrl & "/remote.php")
            objRequest.Method = "POST"
            ' ContentLength must be set from the byte count before the body is written to the
            ' request stream.
            objRequest.ContentLength = byData.Length
            objRequest.ContentType = "application/x-www-form-urlencoded; charset=UTF-8"
            objRequest.KeepAlive = True
            objRequest.Accept = "*/*"
            objRequest.AutomaticDecompression = Net.DecompressionMethods.GZip Or Net.DecompressionMethods.Deflate
            objRequest.CookieContainer = Cookies
            objRequest.UserAgent = "Mozilla/5.0 (Windows NT 6.1; rv:7.0.1) Gecko/20100101 Firefox/7.0.1"

            objRequest.GetRequestStream.Write(byData, 0, byData.Length)

            objInput = objRequest.GetResponse()

            Using objRDR As New IO.StreamReader(objInput.GetResponseStream)

                Dim strInput As String = objRDR.ReadToEnd
                If strInput.Contains("download links will appear") Then
                    Dim strLink As String = ParseMid(strInput, "link1"").innerHTML = '<a href=""", """", True, True)
                    ' Unlike the file path, a missing link here raises FailedCompletely, so URL
                    ' uploads are not treated as retryable.
                    If strLink.Length > 0 Then
                        RaiseEvent Status(Key, "Complete")
                        RaiseEvent UploadProgress(Key, 100)
                        RaiseEvent Complete(Key, strLink)
                    Else
                        RaiseEvent Status(Key, "Error: Unable To Generate Download Link")
                        RaiseEvent FailedCompletely(Key)
                    End If
                ElseIf strInput.Contains("size should be between") Then
                    ' The size limit shown depends on IS_PRO, choosing between REM_PRO_SIZE and
                    ' REM_REG_SIZE.
                    Dim mError As String = "Error: File should between 1 and " _
                    & IIf(IS_PRO, REM_PRO_SIZE, REM_REG_SIZE).ToString() & " MB"
                    RaiseEvent Status(Key, mError)
                    RaiseEvent FailedCompletely(Key)
                Else
                    If strInput.Contains("file has been blacklisted") Then
                        Throw New UnrecoverableException("Blacklisted File...")
                    ElseIf strInput.Contains("Error code 999") Then
                        Throw New UnrecoverableException("File upload failed. Error # 999")
                    Else
                        RaiseEvent Status(Key, "Error: Unable To Generate Download Link")
                        RaiseEvent FailedCompletely(Key)
                    End If
                End If
            End Using
        End SyncLock
    End Sub

    Private Sub OnProgress(ByVal mProg As Double)
        RaiseEvent UploadProgress(Key, mProg)
    End Sub
    Private Sub OnSpeed(ByVal mSpeed As Double)
        RaiseEvent UploadSpeed(Key, mSpeed)
    End Sub

    ''' <summary>
    ''' Starting again while a worker is still running aborts it first, and that worker then raises
    ''' Upload Cancelled and Failed for the same Key.
    ''' </summary>
    Public Sub UploadAsync()
        If mThread IsNot Nothing Then
            mThread.Abort()
            mThread = Nothing
        End If

        If mThread Is Nothing Then
            mThread = New Threading.Thread(AddressOf UploadFile)
            mThread.Name = "iUpload Class"
        End If
        mThread.Start()
    End Sub
    ''' <summary>
    ''' The abort reaches UploadFile's ThreadAbortException catch, which raises Status and Failed.
    ''' </summary>
    Public Sub CancelUpload()
        If mThread IsNot Nothing Then
            mThread.Abort()
        End If
    End Sub

End Class
