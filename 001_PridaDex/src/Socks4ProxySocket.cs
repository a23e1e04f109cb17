/*
 * Opens a TCP connection to a remote IPv4 host through a SOCKS4 proxy. Connect creates the socket
 * to the proxy and sends one CONNECT request carrying the user ID; the socket is kept as
 * BaseSocket. Progress lines are appended to Log, and Log is quoted in the exception text on
 * failure.
 */
namespace PridaDex {
    using System;
    using System.Net;
    using System.Net.Sockets;
    using System.Text;

    public class Socks4ProxySocket : ProxySocket {
        /// <summary>
        /// Messages for reply codes 0x5b to 0x5d, in that order; the index is the code minus 0x5b.
        /// </summary>
        private static readonly string[] errors = new string[] {"Request rejected or failed", "Request rejected becasue SOCKS server cannot connect to identd on the client", "Request rejected because the client program and identd report different user-ids"};
        private readonly IPAddress proxyHost;
        private readonly int      proxyPort;
        private readonly string   proxyUserName;
        
        public Socks4ProxySocket(IPAddress proxyHost, int proxyPort, string proxyUserName) {
            if(proxyHost == null) {
                throw new ArgumentNullException("proxyHost");
            }
            // A port of 0 is replaced by the usual SOCKS port 1080, and a null user name becomes
            // empty.
            if(proxyPort == 0) {
                proxyPort = 1080;
            }
            if(proxyUserName == null) {
                proxyUserName = "";
            }

            this.proxyHost     = proxyHost;
            this.proxyPort     = proxyPort;
            this.proxyUserName = proxyUserName;
        }

        protected override void Connect(IPAddress remoteHost, int remotePort) {
            Log += String.Format("Connecting to proxy: {0}:{1}\r\n", proxyHost, proxyPort);
            BaseSocket = CreateSocket(proxyHost, proxyPort);
            Connect(BaseSocket, remoteHost, remotePort, proxyUserName);
            Log += "Proxy is passed\r\n";
        }

        private void Connect(Socket proxy, IPAddress remoteHost, int remotePort, string proxyUserName) {
            // Request layout: version 4, command 1 (CONNECT), big-endian port in bytes 2–3, the
            // four IPv4 address bytes at 4–7, the ASCII user ID, then a zero terminator. For
            // example, port 8080 (0x1F90) gives bytes 0x1F and 0x90, and user "bob" makes the
            // request 8+3+1 = 12 bytes long.
            byte[] request = new byte[8 + Encoding.ASCII.GetByteCount(proxyUserName) + 1];
            request[0] = 0x04;
            request[1] = 0x01;
            request[2] = (byte)(remotePort >> 8);
            request[3] = (byte)remotePort;
            remoteHost.GetAddressBytes().CopyTo(request, 4);
            Encoding.ASCII.GetBytes(proxyUserName).CopyTo(request, 8);
            request[request.Length - 1] = 0x00;
            byte[] response = new byte[8];
            ExecuteCommand(proxy, request, ref response);
            // Byte 1 of the 8-byte reply must be 0x5a (granted). Any other value closes the socket
            // first; for example, 0x5c maps to errors[1], and values outside 0x5b–0x5d are
            // reported as unknown.
            if(response[1] != 0x5a) {
                proxy.Close();
                if(response[1] > 0x5a && response[1] < 0x5e) {
                    throw new ProxyException(String.Format("Proxy error {0}: {1}\r\nLog:\r\n{2}", BitConverter.ToString(response), errors[response[1] - 0x5b], Log));
                }
                throw new ProxyException(String.Format("Proxy error {0}: unknown\r\nLog:\r\n{1}", BitConverter.ToString(response), Log));
            }
        }
    }
}
