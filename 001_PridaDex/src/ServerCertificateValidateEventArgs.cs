using System;
using System.Net.Security;
using System.Security.Cryptography.X509Certificates;

namespace PridaDex
{
	///<summary>
	/// Represents event data
	/// published when the ValidateCertificate is called
	/// </summary>
	public class ServerCertificateValidateEventArgs : EventArgs
	{
		private readonly X509Certificate certificate;
		private readonly X509Chain chain;
		private readonly SslPolicyErrors sslPolicyErrors;
		/// <summary>
		/// Starts false, so a handler that never sets IsValid rejects the certificate.
		/// </summary>
		private bool isValid;

		///<summary>
		///Initializes a new instance of the ServerCertificateValidateEventArgs class
		///</summary>
		///<param name="certificate">a server certificate</param>
		///<param name="chain">source of revocation information to be downloaded</param>
		///<param name="sslPolicyErrors">specifies the security level being requested</param>
		internal ServerCertificateValidateEventArgs(X509Certificate certificate, X509Chain chain,
		                                            SslPolicyErrors sslPolicyErrors)
		{
			this.certificate = certificate;
			this.chain = chain;
			this.sslPolicyErrors = sslPolicyErrors;
		}

		///<summary>
		///</summary>
		public X509Certificate Certificate
		{
			get { return certificate; }
		}

		///<summary>
		///</summary>
		public X509Chain Chain
		{
			get { return chain; }
		}

		///<summary>
		///</summary>
		public bool IsValid
		{
			get { return isValid; }
			set { isValid = value; }
		}

		///<summary>
		///</summary>
		public SslPolicyErrors SslPolicyErrors
		{
			get { return sslPolicyErrors; }
		}
	}
}
