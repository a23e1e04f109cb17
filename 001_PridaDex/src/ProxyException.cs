using System;
using System.Runtime.Serialization;

namespace PridaDex
{
	/// <summary>
	/// Represents proxy protocol exception
	/// </summary>
	[Serializable]
	public class ProxyException : Exception
	{
		/// <summary>
		/// Create ProxyException object
		/// </summary>
		public ProxyException()
		{
		}

		/// <summary>
		/// Create ProxyException object
		/// </summary>
		/// <param name="message"></param>
		public ProxyException(string message) : base(message)
		{
		}

		/// <summary>
		/// Create ProxyException object
		/// </summary>
		/// <param name="message"></param>
		/// <param name="cause"></param>
		public ProxyException(string message, Exception cause) : base(message, cause)
		{
		}

		/// <summary>
		/// Initializes a new instance of the ProxyException class with serialized data
		/// </summary>
		/// <param name="info"></param>
		/// <param name="context"></param>
		protected ProxyException(SerializationInfo info, StreamingContext context) : base(info, context)
		{
		}
	}
}
