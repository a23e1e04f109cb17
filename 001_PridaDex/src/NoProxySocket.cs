using System.Net;

namespace PridaDex
{
	/// <summary>
	/// Represents implementation of direct socket
	/// </summary>
	class NoProxySocket : ProxySocket
	{
		/// <summary>
		/// Creates direct socket connection
		/// </summary>
		/// <param name="remoteHost"></param>
		/// <param name="remotePort"></param>
		protected override void Connect(IPAddress remoteHost, int remotePort)
		{
			// Connects straight to the target with no proxy handshake.
			BaseSocket = CreateSocket(remoteHost, remotePort);
		}
	}
}
