using System;

namespace PridaDex
{
	///<summary>
	///</summary>
	public class SocketErrorEventArgs : EventArgs
	{
		/// <summary>
		/// Carries an error text for subscribers. It is fixed at construction.
		/// </summary>
		private readonly string message;
		
		///<summary>
		///</summary>
		///<param name="message"></param>
		public SocketErrorEventArgs(string message)
		{
			this.message = message;
		}

		///<summary>
		///</summary>
		public string Message
		{
			get { return message; }
		}
	}
}
