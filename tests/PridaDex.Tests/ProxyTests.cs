/*
 * Runs an echo server on a loopback port and sends four bytes to it through the library's SOCKS 4
 * and SOCKS 5 proxy sockets, via proxy processes that StandIns starts. The failure test checks
 * that a proxy's refusal or a failed login comes back as a ProxyException with a readable message.
 */
using System;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading.Tasks;
using PridaDex;
using Xunit;

/// <summary>Proxy sockets (P7) through dante-server (SOCKS 4) and microsocks (SOCKS 5) to an echo listener.</summary>
public class ProxyTests : IDisposable
{
    readonly StandIns standIns = new StandIns();
    /// <summary>
    /// Port 0 lets the system choose a free port, which is read back after Start.
    /// </summary>
    readonly TcpListener echo = new TcpListener(IPAddress.Loopback, 0);
    readonly int echoPort;

    public ProxyTests()
    {
        echo.Start();
        echoPort = ((IPEndPoint)echo.LocalEndpoint).Port;
        Task.Run(async () =>
        {
            while (true)
            {
                var c = await echo.AcceptTcpClientAsync();
                // Each client gets its own task, which copies whatever it reads back into the same
                // stream until the client closes.
                _ = Task.Run(() => { using (c) c.GetStream().CopyTo(c.GetStream()); });
            }
        });
    }

    public void Dispose()
    {
        echo.Stop();
        standIns.Dispose();
    }

    static string Echo(ProxySocket socket, int port)
    {
        using (socket)
        {
            socket.Open(IPAddress.Loopback, port);
            socket.Send(Encoding.ASCII.GetBytes("ping"), 4);
            var reply = new byte[4];
            // Receive returns the number of bytes read, which may be fewer than 4, and only those
            // bytes are decoded.
            return Encoding.ASCII.GetString(reply, 0, socket.Receive(reply, 4));
        }
    }

    // Nothing listens on port 9, and dante refuses it.
    int Dante() => standIns.Start("sh", $"{StandIns.Root}/stubs/socks/dante.sh {{0}} 9");

    int Microsocks(string auth = "") => standIns.Start("microsocks", "-i 127.0.0.1 -p {0} " + auth);

    [Fact]
    public void Socks4ReachesTheTargetThroughDante() =>
        Assert.Equal("ping", Echo(new Socks4ProxySocket(IPAddress.Loopback, Dante(), "app"), echoPort));

    [Fact]
    public void Socks5WithoutAuthenticationReachesTheTarget() =>
        Assert.Equal("ping", Echo(new Socks5ProxySocket(IPAddress.Loopback, Microsocks(), null, null), echoPort));

    [Fact]
    public void Socks5WithUserAndPasswordReachesTheTarget() =>
        Assert.Equal("ping", Echo(new Socks5ProxySocket(IPAddress.Loopback, Microsocks("-u app -P s3cret"), "app", "s3cret"), echoPort));

    [Fact]
    public void ProxyRefusalsBecomeProxyExceptions()
    {
        var e = Assert.Throws<ProxyException>(() => Echo(new Socks4ProxySocket(IPAddress.Loopback, Dante(), "app"), 9));
        // The SOCKS 4 reply is shown as hex bytes. Status 5B is the protocol's "request rejected
        // or failed" code, returned here because the target port is closed.
        Assert.StartsWith("Proxy error 00-5B-", e.Message);
        Assert.Contains("Request rejected or failed", e.Message);
        // One proxy that requires a user and password serves both checks: a wrong password fails
        // the login, and the right one gets through to a closed port.
        int port = Microsocks("-u app -P s3cret");
        e = Assert.Throws<ProxyException>(() => Echo(new Socks5ProxySocket(IPAddress.Loopback, port, "app", "wrong"), echoPort));
        Assert.StartsWith("Proxy authentication error: invalid username or password", e.Message);
        e = Assert.Throws<ProxyException>(() => Echo(new Socks5ProxySocket(IPAddress.Loopback, port, "app", "s3cret"), 9));
        Assert.StartsWith("Proxy error: Connection refused", e.Message);
    }
}
