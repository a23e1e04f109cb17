/*
 * Opens a TCP connection to a remote IPv4 host through a SOCKS5 proxy. Connect creates the proxy
 * socket and then runs the two phases in the order the protocol requires: Authenticate negotiates
 * a method and runs the username/password exchange when the proxy picks it. Only then does the
 * private Connect send the CONNECT request and check the reply. Every failure closes the socket
 * before throwing ProxyException, and all but one message include Log.
 */
namespace PridaDex {
    using System;
    using System.Net;
    using System.Net.Sockets;
    using System.Text;

    public class Socks5ProxySocket : ProxySocket {
        /// <summary>
        /// Texts for reply codes 1 to 8; the index is the code minus 1, so code 5 gives "Connection
        /// refused".
        /// </summary>
        private static readonly string[] errors = new string[] {"General SOCKS server failure", "Connection not allowed by ruleset", "Network unreachable", "Host unreachable", "Connection refused", "TTL expired", "Command not supported", "Address type not supported"};
        private readonly string    password;
        private readonly IPAddress proxyHost;
        private readonly int       proxyPort;
        private readonly string    userName;
        
        /// <summary>
        /// Null credentials become empty strings. Host and port are stored without checks, and port
        /// 0 is not replaced by a default.
        /// </summary>
        public Socks5ProxySocket(IPAddress proxyHost, int proxyPort, string userName, string password) {
            this.proxyHost = proxyHost;
            this.proxyPort = proxyPort;
            this.userName  = userName ?? "";
            this.password  = password ?? "";
        }

        protected override void Connect(IPAddress remoteHost, int remotePort) {
            Log += String.Format("Connecting to proxy: {0}:{1}\r\n", proxyHost, proxyPort);
            BaseSocket = CreateSocket(proxyHost, proxyPort);
            Authenticate(BaseSocket, userName, password);
            Connect(BaseSocket, remoteHost, remotePort);
            Log += "Proxy is passed\r\n";
        }

        private void Authenticate(Socket proxy, string userName, string password) {
            // The greeting offers two methods: 0x00 (no authentication) and 0x02
            // (username/password).
            byte[] authMethodRequest = new byte[4];
            authMethodRequest[0] = 0x05;
            authMethodRequest[1] = 0x02;
            authMethodRequest[2] = 0x00;
            authMethodRequest[3] = 0x02;
            byte[] authMethod = new byte[2];
            ExecuteCommand(proxy, authMethodRequest, ref authMethod);
            // The reply's byte 0 must be version 5 and byte 1 is the chosen method. 0x00 needs
            // nothing more, 0x02 runs the credential exchange, and 0xff means the proxy accepted
            // neither method.
            switch(authMethod[0]) {
                case 0x05: {
                    switch(authMethod[1]) {
                        case 0x00 : {
                            break;
                        }
                        case 0x02: {
                            AuthenticateWithUsernameAndPassword(proxy, userName, password);
                            break;
                        }
                        case 0xff: {
                            proxy.Close();
                            throw new ProxyException("Proxy error: No acceptable authentication method is found\r\nLog:\r\n" + Log);
                        }
                        default :{
                            proxy.Close();
                            throw new ProxyException("Invalid proxy response\r\nLog:\r\n" + Log);
                        }
                    }
                    break;
                }
                // A reply starting with 0x00 is reported as the server lacking SOCKS5, and this
                // message is the one without Log.
                case 0x00: {
                    proxy.Close();
                    throw new ProxyException("SOCKS5 is not supported");
                }
                default  : {
                    proxy.Close();
                    throw new ProxyException("Invalid proxy response\r\nLog:\r\n" + Log);
                }
            }
        }

        private void AuthenticateWithUsernameAndPassword(Socket proxy, string userName, string password) {
            // Layout: subnegotiation version 1, user-name length, user name, password length,
            // password. For example, "ab"/"xyz" gives 3+2+3 = 8 bytes: [1, 2, 'a', 'b', 3, 'x',
            // 'y', 'z'], with the password length at index 2+2 = 4.
            byte       userNameLength = (byte)Encoding.ASCII.GetByteCount(userName);
            byte       passwordLength = (byte)Encoding.ASCII.GetByteCount(password);
            byte[]     authRequest    = new byte[3 + userNameLength + passwordLength];
            authRequest[0] = 0x01;
            authRequest[1] = userNameLength;
            Encoding.ASCII.GetBytes(userName).CopyTo(authRequest, 2);
            authRequest[2 + userNameLength] = passwordLength;
            Encoding.ASCII.GetBytes(password).CopyTo(authRequest, 3 + userNameLength);
            byte[]     authResponse   = new byte[2];
            ExecuteCommand(proxy, authRequest, ref authResponse);
            // Only the status byte is checked; any value other than 0 is reported as bad
            // credentials.
            if(authResponse[1] != 0x00) {
                proxy.Close();
                throw new ProxyException("Proxy authentication error: invalid username or password\r\nLog:\r\n" + Log);
            }
        }

        private void Connect(Socket proxy, IPAddress remoteHost, int remotePort) {
            // Request layout: version 5, command 1 (CONNECT), reserved 0, address type 1 (IPv4),
            // address bytes at 4–7, and big-endian port at 8–9. For example, port 443 (0x01BB)
            // gives 0x01 and 0xBB.
            byte[] request = new byte[10];
            request[0] = 0x05;
            request[1] = 0x01;
            request[2] = 0x00;
            request[3] = 0x01;
            remoteHost.GetAddressBytes().CopyTo(request, 4);
            request[8] = (byte)(remotePort >> 8);
            request[9] = (byte)remotePort;
            byte[] response = new byte[10];
            ExecuteCommand(proxy, request, ref response);
            // The reply is checked in order: the version must be 5, the status must be 0 (codes
            // 1–8 get a named message, higher codes an unknown one), and the bound-address type
            // must be 1.
            if(response[0] != 0x05) {
                proxy.Close();
                throw new ProxyException("Invalid proxy response\r\nLog:\r\n" + Log);
            } if(response[1] != 0x00) {
                proxy.Close();
                if(response[1] < 0x09) {
                    throw new ProxyException("Proxy error: " + errors[response[1] - 1] +"\r\nLog:\r\n" + Log);
                }
                throw new ProxyException("Unknown proxy error\r\nLog:\r\n" + Log);
            } if(response[3] != 0x01) {
                proxy.Close();
                throw new ProxyException("Unexpected address type\r\nLog:\r\n" + Log);
            }
        }
    }
}
