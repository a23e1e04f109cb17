Imports System.Net.Sockets

''' <summary>
''' Starts the upload-site stand-in (stubs/upload-site/server.py) on a free port and points the
''' program's SiteUrl at it.
''' </summary>
Public Class SiteFixture
    Implements IDisposable

    Public ReadOnly Root As String
    Public ReadOnly Store As String = Path.Combine(Path.GetTempPath(), "site-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Url As String
    Private ReadOnly mServer As Process

    Public Sub New()
        Root = AppDomain.CurrentDomain.BaseDirectory
        ' Walks up from the test binaries until it finds a folder containing stubs. The trailing
        ' slash is trimmed so that GetDirectoryName drops a whole folder each time.
        While Not Directory.Exists(Path.Combine(Root, "stubs"))
            Root = Path.GetDirectoryName(Root.TrimEnd("/"c))
        End While
        ' Port 0 lets the system choose a free port, which is then released for the server to
        ' bind.
        Dim l As New TcpListener(Net.IPAddress.Loopback, 0)
        l.Start()
        Dim port = CType(l.LocalEndpoint, Net.IPEndPoint).Port
        l.Stop()
        Dim site = Path.Combine(Root, "stubs", "upload-site")
        Directory.CreateDirectory(Path.Combine(Store, "static"))
        ' The ^banned, ^black and ^e999 options match the names banned.bin, black.bin and e999.bin
        ' that the upload tests expect to be refused. With --max-mb 1, huge.bin (1,100,000 bytes)
        ' is refused while remote.bin is not.
        mServer = Process.Start(New ProcessStartInfo("python3",
            String.Format("""{0}/server.py"" --port {1} --store ""{2}"" --cert ""{0}/cert/cert.pem"" --key ""{0}/cert/key.pem"" " &
                          "--version 9.9.9 --rate 400 --ban-name ^banned --blacklist ^black --error999 ^e999 --max-mb 1 --static ""{2}/static""",
                          site, port, Store)) With {.UseShellExecute = False})
        Url = "https://localhost:" & port
        GalraRia.Program.SiteUrl = Url
        ' Waits up to 10 seconds, pumping messages, until the port accepts connections.
        WaitFor(Function() CanConnect(port), 10)
    End Sub

    Private Shared Function CanConnect(ByVal port As Integer) As Boolean
        Try
            Using c As New TcpClient("127.0.0.1", port)
                Return True
            End Using
        Catch ex As SocketException
            Return False
        End Try
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        mServer.Kill()
    End Sub
End Class
