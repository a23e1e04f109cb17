' Uploads one local file to an HTTPS URL. It writes a hand-built HTTP/1.1 request straight onto a
' TLS stream over a raw TCP socket, then returns the server's whole raw reply. Callers set the
' properties and call AddParam, FileReference and optionally AddDummy, then call Execute. Execute
' sends either a multipart/form-data POST (form fields, an optional empty file part, then the
' file) or a PUT carrying only the file bytes. Execute reports its stages through the Status,
' Progress, Speed and Complete events. mimeType chooses the file part's content type,
' GenerateBoundary makes the multipart separator, and ParseMid splits the URL into host and path.
Imports System
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Net
Imports System.Net.Sockets
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Authentication
Imports System.Threading
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Public Class clsUpload : Implements IDisposable
    Private Disposed As Boolean
    ''' <summary>
    ''' Form field names and values are kept in two parallel lists, so index x in one matches index
    ''' x in the other. AddParam appends to both, and a successful Execute clears both.
    ''' </summary>
    Private colParam As List(Of String)
    Private colValue As List(Of String)
    Private mFile As String
    Private mFileParam As String
    ''' <summary>
    ''' Set while Execute runs. A second call made in the meantime returns an empty string without
    ''' sending anything.
    ''' </summary>
    Private isBusy As Boolean
    Public Enum MethodType
        [POST] = 0
        [PUT] = 1
    End Enum
    ''' <summary>
    ''' The disposing flag is not consulted. The first call empties both parameter lists and sets
    ''' them to Nothing, so AddParam or a POST Execute afterwards would fail on a Nothing list.
    ''' Later calls do nothing.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not Me.Disposed Then
            colParam.Clear()
            colParam = Nothing
            colValue.Clear()
            colValue = Nothing
            Debug.Print("Upload Class Distroyed")
        End If
        Me.Disposed = True
    End Sub 'Dispose

    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub 'Dispose
    Public Event Complete(ByVal mKey As Integer, ByVal sData As String)
    Public Event Status(ByVal mKey As Integer, ByVal mStatus As String)
    Public Event Speed(ByVal mSpeed As Double)
    Public Event Progress(ByVal mProg As Double)
    ''' <summary>
    ''' Name and file name for an extra file part with no content. It is sent before the real file
    ''' only when HasDummy is True; AddDummy on its own does not turn it on.
    ''' </summary>
    Private _DummyName As String = String.Empty
    Private _DummyFile As String = String.Empty

    Public Property HasDummy As Boolean
    Public Property Method As MethodType = MethodType.POST
    ''' <summary>
    ''' Execute overwrites this property when the URL host carries an explicit port, and the new
    ''' value stays for later calls.
    ''' </summary>
    Public Property Port As Integer = 443
    Public Property Referer As String = String.Empty
    Public Property Cookie As String = String.Empty
    Public Property Key As Integer
    ''' <summary>
    ''' Size in bytes of each chunk read from the file and written to the TLS stream.
    ''' </summary>
    Public Property BufferCapacity As Integer = 32768
    Public Property Timeout As Integer = 25000
    Public Property Url As String = String.Empty
    Public Sub AddParam(ByVal strParam As String, ByVal strValue As String)
        colParam.Add(strParam)
        colValue.Add(strValue)
    End Sub
    ''' <summary>
    ''' mFile is the local path read during Execute. In POST mode, FileParam becomes the form field
    ''' name of the file part.
    ''' </summary>
    Public Sub FileReference(ByVal strFile As String, ByVal FileParam As String)
        mFile = strFile
        mFileParam = FileParam
    End Sub

    Public Sub AddDummy(ByVal strParam As String, ByVal strFileName As String)
        _DummyName = strParam
        _DummyFile = strFileName
    End Sub
    Public Function Execute() As String
        Dim sentSize As Long
        Dim result As Integer
        Dim strData As String = String.Empty
        Try
            If isBusy Then Return String.Empty
            isBusy = True
            Dim Domain As String = ParseMid(Url, "://", "/", True)
            Dim sPath As String = ParseMid(Url, Domain, "", True)


            Dim bHeader As New StringBuilder()
            Dim request As StringBuilder = New StringBuilder()

            Dim inputBuffer As Byte() = Nothing, outputBuffer As Byte() = Nothing
            Dim MultipartHeader As Byte() = Nothing, MultipartFooter As Byte() = Nothing
            Dim Boundary As String = GenerateBoundary()
            ' IPv4 TCP socket; the Using block closes it, including when an exception is thrown.
            Using socket As Socket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
                socket.Blocking = True
                socket.SendTimeout = Timeout
                socket.ReceiveTimeout = Timeout
                socket.ReceiveBufferSize = 8129
                socket.SendBufferSize = 32768
                ' Form fields are built in request, apart from the headers, because Content-Length
                ' must count their encoded bytes.
                If Me.Method = MethodType.POST Then
                    With request
                        For x = 0 To colParam.Count - 1
                            .Append(String.Format("--{0}{1}", Boundary, vbNewLine))
                            .Append(String.Format("Content-Disposition: form-data; name=""{0}""{1}{1}", colParam.Item(x), vbNewLine))
                            .Append(colValue.Item(x) & vbNewLine)
                        Next


                        ' The extra part has headers but no body. The blank line ends its headers,
                        ' and the next boundary follows straight after.
                        If Me.HasDummy Then
                            .Append(String.Format("--{0}{1}", Boundary, vbNewLine))
                            .Append(String.Format("Content-Disposition: form-data; name=""{0}""; filename=""{1}""{2}", Me._DummyName, Me._DummyFile, vbNewLine))
                            .Append(String.Format("Content-Type: application/octet-stream{0}{0}{0}", vbNewLine))
                        End If


                        ' The file part's headers end here, but its body is streamed from disk
                        ' later, so the request text stops right after the blank line that closes
                        ' these headers.
                        .Append(String.Format("--{0}{1}", Boundary, vbNewLine))
                        .Append(String.Format("Content-Disposition: form-data; name=""{0}""; filename=""{1}""{2}", Me.mFileParam, IO.Path.GetFileName(Me.mFile), vbNewLine))
                        .Append(String.Format("Content-Type: {0}{1}{1}", mimeType(IO.Path.GetFileName(Me.mFile)), vbNewLine))
                    End With
                End If


                With bHeader

                    If Me.Method = MethodType.POST Then
                        bHeader.Append("POST ")
                    Else
                        bHeader.Append("PUT ")
                    End If
                    .Append(String.Format("{0} HTTP/1.1{1}", sPath, vbNewLine))
                    .Append(String.Format("Host: {0}{1}", Domain, vbNewLine))
                    .Append("User-Agent: Mozilla/5.0 (Windows NT 6.1; rv:6.0) Gecko/20100101 Firefox/6.0" & vbNewLine)

                    .Append("Accept: text/html,application/xhtml+xml,application/xml;q=0.9,*/*;q=0.8" & vbNewLine)

                    If Me.Referer.Length > 0 Then
                        .Append(String.Format("Referer: {0}{1}", Me.Referer, vbNewLine))
                    End If
                    ' Connection: Close makes the server end the connection after replying, which
                    ' is what lets the read loop below stop when Read returns 0.
                    .Append("Connection: Close" & vbNewLine)

                    If Me.Cookie.Length > 0 Then
                        .Append(String.Format("Cookie: {0}{1}", Me.Cookie, vbNewLine))
                    End If

                    If Me.Method = MethodType.POST Then
                        .Append(String.Format("Content-Type: multipart/form-data; boundary={0}{1}", Boundary, vbNewLine))
                    End If
                    ' FileInfo reads the length up front, so a missing file throws here, before
                    ' any connection is made.
                    Dim f As New FileInfo(Me.mFile)

                    ' Lengths come from the UTF-8 bytes, not from character counts, so non-ASCII
                    ' field values are counted correctly. Example: a 300-byte multipart header, a
                    ' 50-byte footer and a 1000-byte file give a Content-Length of 1350.
                    MultipartHeader = System.Text.Encoding.UTF8.GetBytes(request.ToString())
                    MultipartFooter = System.Text.Encoding.UTF8.GetBytes(String.Format("{0}--{1}--{0}", vbNewLine, Boundary))

                    ' The doubled line break ends the header block, so Content-Length must stay
                    ' the last header in POST mode. In PUT mode the Origin line plays that role.
                    If Me.Method = MethodType.POST Then

                        .Append(String.Format("Content-Length: {0}{1}{1}", MultipartHeader.Length + MultipartFooter.Length + f.Length, vbNewLine))
                    ElseIf Me.Method = MethodType.PUT Then
                        .Append(String.Format("X-File-Name: {0}{1}", f.Name, vbNewLine))
                        .Append(String.Format("X-File-Size: {0}{1}", f.Length, vbNewLine))
                        .Append(String.Format("Content-Type: multipart/form-data{0}", vbNewLine))
                        .Append(String.Format("Content-Length: {0}{1}", f.Length, vbNewLine))
                        .Append(String.Format("Origin: https://{0}{1}{1}", Domain, vbNewLine))
                    End If

                    outputBuffer = System.Text.Encoding.UTF8.GetBytes(bHeader.ToString())

                    Debug.Print(bHeader.ToString)
                    If Me.Method = MethodType.POST Then
                        Debug.Print(request.ToString)
                    Else
                        Debug.Print("sending file please wait")
                    End If

                End With
                RaiseEvent Status(Me.Key, $"Connecting to {Domain} . . .")
                ' The split happens after the Host header was built. The header keeps host:port,
                ' while Connect and the certificate check use the bare host.
                If Domain.Contains(":") Then
                    Dim Dt As String() = Domain.Split(":")
                    Domain = Dt(0)
                    Port = CInt(Dt(1))
                End If
                socket.Connect(Domain, Port)
                Dim tcpStream As NetworkStream = New NetworkStream(socket, True)
                ' No validation callback is given, so AuthenticateAsClient applies the default
                ' certificate checks against Domain and throws if they fail.
                Dim sslStream As System.Net.Security.SslStream = New System.Net.Security.SslStream(tcpStream, False)
                RaiseEvent Status(Me.Key, $"Sending Request To {Domain} . . .")
                sslStream.AuthenticateAsClient(Domain)
                ' Order on the wire: headers, then the multipart text in POST mode, then the file,
                ' then the footer.
                sslStream.Write(outputBuffer)
                If Me.Method = MethodType.POST Then
                    sslStream.Write(MultipartHeader)
                End If
                Array.Resize(inputBuffer, BufferCapacity)

                Dim sw As Stopwatch = New Stopwatch()
                sw.Start()

                Dim ticks As Long = 0

                Using FileStream As New FileStream(Me.mFile, FileMode.Open, FileAccess.Read)
                    While True
                        ' Checked before reading, so an empty file sends no body bytes and leaves
                        ' the loop at once.
                        If sentSize >= FileStream.Length Then
                            FileStream.Close()
                            Exit While
                        End If
                        result = FileStream.Read(inputBuffer, 0, inputBuffer.Length)
                        If result > 0 Then
                            sentSize = sentSize + result
                            sslStream.Write(inputBuffer, 0, result)
                            ' Reports at most once per second. Example: 65536 of 131072 bytes sent
                            ' after 2000 ms gives Progress 50 and Speed 32768 bytes per second.
                            ' The > 0 test keeps the speed division from dividing by zero.
                            If sw.ElapsedMilliseconds > 0 Then
                                If sw.ElapsedMilliseconds - ticks >= 1000 Then
                                    ticks = sw.ElapsedMilliseconds
                                    RaiseEvent Progress(Math.Round(sentSize / FileStream.Length * 100, 2))
                                    RaiseEvent Speed(Math.Round(sentSize * 1000 / sw.ElapsedMilliseconds, 2))
                                End If
                            End If

                        End If
                        If sentSize >= FileStream.Length Then
                            FileStream.Close()
                            Exit While
                        End If
                        ' A zero-byte read ends the loop even if fewer bytes than the file length
                        ' were sent.
                        If result <= 0 Then
                            Exit While
                        End If
                    End While
                End Using
                sw.Stop()

                If Me.Method = MethodType.POST Then
                    sslStream.Write(MultipartFooter)
                End If


                RaiseEvent Status(Me.Key, $"Waiting For Response From {Domain} . . .")
                Dim incomingData As Byte() = Nothing
                Dim bytesRead As Integer = 0

                Array.Resize(incomingData, 8129)
                ' The bytes are decoded once all are in, so no character is split between two reads.
                Dim incomingReply As New MemoryStream()
                RaiseEvent Status(Me.Key, $"Receiving Data From {Domain} . . .")

                ' Reads until the server closes the connection. The result holds the raw reply,
                ' status line and headers included, with no HTTP parsing.
                Do
                    'Read could return anything from 0 to 8129
                    bytesRead = sslStream.Read(incomingData, 0, incomingData.Length)

                    incomingReply.Write(incomingData, 0, bytesRead)

                Loop While bytesRead <> 0
                strData = Encoding.UTF8.GetString(incomingReply.ToArray())
                sslStream.Close()
                ' Parameters are cleared only on success, so a failed call keeps them in place.
                colParam.Clear()
                colValue.Clear()
                isBusy = False
                RaiseEvent Progress(100)
                RaiseEvent Status(Me.Key, $"Complete")
                ' Complete carries the same text that Execute returns.
                RaiseEvent Complete(Me.Key, strData)

            End Using
        Catch ex As SocketException
            isBusy = False
            ' Socket errors such as connect or timeout failures are rethrown as
            ' RecoverableException with the original message; other errors pass through unchanged.
            Throw New RecoverableException(ex.Message)
        Catch ex As Exception
            ' A failed call frees the instance, so a later Execute runs.
            isBusy = False
            Throw
        End Try
        Return strData
    End Function

    Private Shared Function mimeType(ByVal strFile As String) As String
        Dim mType As String = "application/octet-stream"
        ' The extension is lowercased so lookups match whatever the case of the file name. The
        ' .flv and .avi cases are answered before the registry is read.
        Dim mExt As String = Path.GetExtension(strFile).ToLower
        Select Case mExt
            Case ".flv" : Return "video/flv"
            Case ".avi" : Return "video/avi"
        End Select
        ' Looks up HKEY_CLASSES_ROOT\<ext> for its Content Type value. A missing key or a missing
        ' value yields Nothing, which throws inside the Try, so the result falls back to
        ' application/octet-stream.
        Using mKey As RegistryKey = Registry.ClassesRoot.OpenSubKey(mExt)
            Try
                mType = mKey.GetValue("Content Type").ToString
                Return mType
            Catch ex As Exception

            End Try
        End Using
        Return mType
    End Function

    Public Sub New()
        With Me
            .colParam = New List(Of String)()
            .colValue = New List(Of String)()
        End With
    End Sub
    Private Shared Function GenerateBoundary() As String
        Dim boundary As String = ""
        ' A new Random is made on each call. The boundary is a fixed prefix of dashes followed by
        ' 14 random digits.
        Dim rnd As New Random()
        Dim num As Integer = 0
        Dim s As String = ""
        For x = 0 To 13
            num = rnd.Next(0, 9)
            s = "0123456789".Substring(num, 1)
            boundary += s
        Next
        rnd = Nothing
        Return "---------------------------" & boundary
    End Function
    ''' <summary>
    ''' Passing True for ignoreCase selects a case-insensitive search. The method returns ""
    ''' when strStart is not found. When strEnd is empty or not found, it returns the rest of the
    ''' string after strStart, or from strStart when getMid is False. Otherwise getMid True returns
    ''' the text between the markers, and False returns it with both markers included.
    ''' </summary>
    Friend Shared Function ParseMid(ByVal strData As String, ByVal strStart As String, ByVal strEnd As String, Optional ByVal getMid As Boolean = True, Optional ByVal ignoreCase As Boolean = True) As String
        Dim sPos As Integer = -1
        Dim ePos As Integer = -1
        sPos = strData.IndexOf(strStart, If(ignoreCase, StringComparison.OrdinalIgnoreCase, StringComparison.Ordinal))
        If sPos <= -1 Then
            GoTo NoMatch
        End If
        If strEnd.Length = 0 Then
            ePos = -1
        Else
            ePos = strData.IndexOf(strEnd, sPos + strStart.Length, If(ignoreCase, StringComparison.OrdinalIgnoreCase, StringComparison.Ordinal))
        End If
        If ePos <= -1 Then
            GoTo DoneEnd
        End If
        If getMid Then
            sPos = sPos + strStart.Length
        Else
            ePos = ePos + strEnd.Length
        End If
        Return strData.Substring(sPos, ePos - sPos)
' Reached when there is no end marker. With getMid True it returns the text after the start
' marker; otherwise it returns the text from the marker on.
DoneEnd:
        If getMid Then
            sPos = sPos + strStart.Length
            Return strData.Substring(sPos)
        Else
            Return strData.Substring(sPos)
        End If
NoMatch:
        Return ""
    End Function

End Class
