using System;
using System.IO;
using System.Net;
using System.Net.Security;
using System.Net.Sockets;
using System.Security.Cryptography.X509Certificates;

namespace PridaDex
{
	/// <summary>
	/// Represents socket interface
	/// for protocols that use proxy socksS
	/// </summary>
	public abstract class ProxySocket : IDisposable
	{
		/// <summary>
		/// Subclasses set this in Connect. All reads and writes go through dataStream, which
		/// becomes an SslStream after CreateSslSession.
		/// </summary>
		private Socket baseSocket;
		private Stream dataStream;

		private string log = "";

		private string remoteHost;
		///<summary>
		///</summary>
		public EventHandler<ServerCertificateValidateEventArgs> ServerCertificateValidate;

		/// <summary>
		/// Protocol log
		/// </summary>
		public string Log
		{
			get { return log; }
			protected set { log = value; }
		}

		/// <summary>
		/// bytes of data for read
		/// </summary>
		public int Available
		{
			get
			{
				if (baseSocket == null)
					return 0;

				return baseSocket.Available;
			}
		}

		/// <summary>
		/// Socket object
		/// </summary>
		protected Socket BaseSocket
		{
			get { return baseSocket; }
			set { baseSocket = value; }
		}
		///<summary>
		///</summary>
		public void Dispose()
		{
			// The NetworkStream was created without owning the socket, so the socket is closed
			// separately here.
			if (dataStream != null)
				dataStream.Close();

			if (baseSocket != null)
				baseSocket.Close();
		}

		#region Public Members

		/// <summary>
		/// Open connection to remoteHost
		/// implementation determinate by direct/proxy connection type
		/// </summary>
		/// <param name="address"></param>
		/// <param name="port"></param>
		public void Open(IPAddress address, int port)
		{
			if (address == null)
				throw new ArgumentNullException("address");

			// Only port 0 is rejected here. Negative or oversized ports reach IPEndPoint, which
			// throws.
			if (port == 0)
				throw new ArgumentException("Invalid port", "port");

			// This IP text is the host name passed to AuthenticateAsClient when CreateSslSession gets
			// none.
			remoteHost = address.ToString();

			Log += String.Format("Connecting to remote host: {0}:{1}\r\n", address, port);

			Connect(address, port);

			log += "Connected to remote host";

			// A stream exists only for stream sockets. Without one, Send and Receive have nothing
			// to write to.
			if (baseSocket.SocketType == SocketType.Stream)
				dataStream = new NetworkStream(baseSocket, false);
		}

		/// <summary>
		/// Convert to encrypted session
		/// </summary>
		public void CreateSslSession(string targetHost = null)
		{
			if (dataStream == null)
				throw new InvalidOperationException("Connection to remote host is not open");

			log += "SSL chanel is opening \r\n";

			// Call this only when the server expects a handshake, such as after STARTTLS. With
			// leaveInnerStreamOpen false, closing the SslStream also closes the NetworkStream.
			dataStream = new SslStream(dataStream, false, ValidateCertificate);

			((SslStream) dataStream).AuthenticateAsClient(targetHost ?? remoteHost);

			log += "SSL chanel is open \r\n";
		}

		/// <summary>
		/// Send <paramref name="count"/> bytes from <paramref name="buffer"/> to remote host
		/// </summary>
		/// <param name="buffer"></param>
		/// <param name="count"></param>
		/// <returns>bytes sent</returns>
		public int Send(byte[] buffer, int count)
		{
			if (buffer == null)
				throw new ArgumentNullException("buffer");

			// count must be from 1 to buffer.Length, and data always starts at offset 0.
			if (count < 1 || count > buffer.Length)
				throw new ArgumentException("Cont should be in range 1 - buffer size", "count");

			if (baseSocket == null)
				throw new InvalidOperationException("Socket is not open yet");

			log += String.Format("Send {0} bytes \r\n", count);

			dataStream.Write(buffer, 0, count);

			return count;
		}

		/// <summary>
		/// Receive <paramref name="count"/> bytes from remote host and put it in <paramref name="buffer"/>
		/// </summary>
		/// <param name="buffer"></param>
		/// <param name="count"></param>
		/// <returns>number of bytes received</returns>
		public int Receive(byte[] buffer, int count)
		{
			if (buffer == null)
				throw new ArgumentNullException("buffer");

			if (count < 1 || count > buffer.Length)
				throw new ArgumentException("Cont should be in range 1 - buffer size", "count");

			if (baseSocket == null)
				throw new InvalidOperationException("Socket is not open yet");

			log += String.Format("Receive {0} bytes \r\n", count);

			// Read may return fewer than count bytes, and returns 0 when the remote side has
			// closed.
			return dataStream.Read(buffer, 0, count);
		}

		#endregion

		#region Protected Members

		/// <summary>
		/// Implementation specified soket connection functionality
		/// </summary>
		/// <param name="address"></param>
		/// <param name="port"></param>
		protected abstract void Connect(IPAddress address, int port);

		/// <summary>
		/// Create soket and connect to remoteHost
		/// </summary>
		/// <param name="address"></param>
		/// <param name="port"></param>
		/// <returns></returns>
		protected Socket CreateSocket(IPAddress address, int port)
		{
			Socket socket = new Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp);

			try
			{
				socket.Connect(new IPEndPoint(address, port));
			}
			catch
			{
				socket.Close();
				throw;
			}

			if (!socket.Connected)
				throw new ProxyException(String.Format("Can not connect to remote host {0}:{1}", address, port));

			return socket;
		}

		/// <summary>
		/// Sends socks command and receives response
		/// </summary>
		/// <param name="socket"></param>
		/// <param name="request">User socks request</param>
		/// <param name="response">User socks response</param>
		/// <returns></returns>
		protected int ExecuteCommand(Socket socket, byte[] request, ref byte[] response)
		{
			// One Send and one Receive only. rc is the number of bytes actually received, but the
			// log shows the whole buffer, including bytes past rc.
			try
			{
				log += String.Format("Send proxy command: {0} \r\n", BitConverter.ToString(request));

				socket.Send(request);
				int rc = socket.Receive(response);

				log += String.Format("Response: {0} \r\n", BitConverter.ToString(response));

				return rc;
			}
			catch (Exception ex)
			{
				throw new ProxyException(
					"Proxy error: socket exception \r\nLog:\r\n" + log, ex);
			}
		}

		#endregion

		/// <summary>
		/// With no handler, the certificate passes only if there are no policy errors. With handlers,
		/// the first one leaving IsValid false rejects it.
		/// </summary>
		private Boolean ValidateCertificate(object sender, X509Certificate certificate, X509Chain chain,
		                                    SslPolicyErrors sslPolicyErrors)
		{
			if (ServerCertificateValidate == null)
			{
				return sslPolicyErrors == SslPolicyErrors.None;
			}
			else
			{
				Delegate[] delegateList = ServerCertificateValidate.GetInvocationList();
				for (int i = 0; i < delegateList.Length; i++)
				{
					EventHandler<ServerCertificateValidateEventArgs> handler;
					handler = (EventHandler<ServerCertificateValidateEventArgs>) delegateList[i];
					ServerCertificateValidateEventArgs args;
					args = new ServerCertificateValidateEventArgs(certificate, chain, sslPolicyErrors);
					handler(this, args);
					if (!args.IsValid)
						return false;
				}
			}

			return true;
		}
	}
}
