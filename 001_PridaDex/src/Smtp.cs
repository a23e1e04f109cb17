using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Mail;
using System.Text;
using System.Windows.Forms;

namespace PridaDex
{
	///<summary>
	/// Represents the EMail SMTP provider
	///</summary>
	public class Smtp
	{
		private ExceptionData ExceptData;
		private static readonly Utility Utility = new Utility();
		///<summary>
		/// Provides data for the DataSent event
		///</summary>
		public EventHandler<ProgressBarEventArgs> DataSent;
		///<summary>
		/// Provides data for the EmailServerProcessed event
		///</summary>
		public EventHandler<ProgressBarEventArgs> EmailServerProcessed;
		///<summary>
		/// Provides data for the RecipientProcessed event
		///</summary>
		public EventHandler<ProgressBarEventArgs> RecipientProcessed;
		///<summary>
		/// Provides data for the StatusChanged event
		///</summary>
		public EventHandler<StatusChangedEventArgs> StatusChanged;
		///<summary>
		///</summary>
		///<param name="asServer"></param>
		///<param name="loggedUser"></param>
		///<param name="from"></param>
		///<param name="host"></param>
		///<param name="port"></param>
		///<param name="userID"></param>
		///<param name="password"></param>
		///<param name="mailTo"></param>
		///<param name="subject"></param>
		///<param name="body"></param>
		///<param name="attachments"></param>
		///<param name="customAttachments"></param>
		///<param name="proxy"></param>
		///<param name="useSsl"></param>
		///<param name="exceptData"></param>
		///<returns></returns>
		public bool SendMail(bool asServer, string loggedUser, string from, string host, int port, string userID,
		                     string password, string mailTo, string subject, string body, string[] attachments,
		                     List<string> customAttachments, ProxySocket proxy, bool useSsl, ExceptionData exceptData)
		{
			// Must be stored first, because every ChangeStatus call reads its text from
			// ExceptData.
			ExceptData = exceptData;

			if (subject == null)
				throw new ArgumentNullException("subject");

			ChangeStatus(SmtpStatus.Init, null, null);

			bool result = false;

			subject = Utility.ExpandEnvVars(subject);
			// SMTP lines end in CRLF; under Mono the log and NewLine give a bare LF.
			body = Utility.ExpandEnvVars(body).Replace("\r\n", "\n").Replace("\n", "\r\n");

			List<string> emails = new List<string>();
			// Addresses are split on commas and semicolons, and each one gets its own separate
			// message.
			Utility.ExtractList(mailTo, ref emails, new[] {',', ';'}, false, false);

			string[] hosts;
			try
			{
				// Recipient progress starts at 0 of N and rises by one after each recipient.
				RaiseNewRecipientEvent(0, emails.Count);

				for (int index = 0; index < emails.Count; index++)
				{
					if (asServer)
					{
						ChangeStatus(SmtpStatus.MxRecordResolving, null, emails[index]);

						hosts = new MailServerNameResolver().GetMXServersFromEmail(emails[index], 30000);
						userID = password = "";
					}
					else
					{
						hosts = new string[1];
						hosts[0] = host;
					}

					// The result is true if any recipient was accepted, and later failures do not
					// clear it.
					result |= SendSingleAddressEmail(loggedUser, from, hosts, port, userID, password, emails[index], subject,
					                                 body, attachments, customAttachments, proxy, useSsl);

					RaiseNewRecipientEvent(index + 1, emails.Count);
				}

				return result;
			}
			catch (Exception ex)
			{
				result = false;
				throw ex;
			}
			finally
			{
				// Completed is reported even when an exception escapes.
				ChangeStatus(SmtpStatus.Completed, null, null);
			}
		}

		private bool SendSingleAddressEmail(string loggedUser, string from, string[] hosts, int port, string userID,
		                                    string password, string mailTo, string subject, string body, string[] attachments,
		                                    List<string> customAttachments, ProxySocket proxy, bool useSsl)
		{
			int count = 0;
			// Server progress is 0 of n before the first host, then one more after each failure.
			// Three failing hosts give 0, 1, 2, 3 of 3.
			RaiseNewEmailServerAttemptEvent(count++, hosts.Length);

			foreach (string host in hosts)
			{
				// par·s eiti per visus rastus serverius                
				if (TrySendSingleAddressEmail(loggedUser, from, host, port, userID, password, mailTo, subject, body, attachments,
				                              customAttachments, proxy, useSsl))
					return true;

				RaiseNewEmailServerAttemptEvent(count++, hosts.Length);
			}


			return false;
		}

		private bool TrySendSingleAddressEmail(string loggedUser, string from, string host, int port, string userID,
		                                       string password, string mailTo, string subject, string body, string[] attachments,
		                                       List<string> customAttachments, ProxySocket proxy, bool useSsl)
		{
			// Must equal the boundary in GetAttachmentFile, or the attachment parts fall outside
			// the multipart body.
			string boundary = "=_xcjvnxkbhvfkxzhfdbvzldjhfv";
			bool result = true;
			using (EurekaSmtpClient client = new EurekaSmtpClient(host, port, 30000, proxy))
			{
				try
				{
					// bandoma prisijungti                  
					// socketas atidaromas
					ChangeStatus(SmtpStatus.Connecting, host, mailTo);

					MailAddress mfrom = new MailAddress(from);
					if (string.IsNullOrEmpty(mfrom.DisplayName))
						mfrom = new MailAddress(from, loggedUser);

					from = mfrom.ToString();

					string contentType = String.Format
						("Content-Type: {0}; boundary=\"{1}\";\r\nMIME-Version: 1.0",

						 "multipart/mixed", boundary);

					// Attachments are read and encoded before Open, so a file read error throws
					// before any traffic.
					string message = String.Format
						("This is a multi-part message in MIME format\r\n\r\n" +

						 "--{0}\r\nContent-Type: text/plain\r\nContent-Transfer-Encoding: 7bit\r\n\r\n" +

						 "{1}\r\n" +

						 "{2}" + "--{0}--\r\n",

						 boundary, body, GetAttachmentFiles(attachments, customAttachments));
					// TCP soketo sujungimas atidaromas
					client.Open();

					ChangeStatus(SmtpStatus.Connected, host, mailTo);

					// If EHLO is refused, HELO is used instead and STARTTLS and authentication are
					// skipped, even when requested.
					if (!client.SendCommand("EHLO " + Dns.GetHostName(), 250))
					{
						result = client.SendCommand("HELO " + Dns.GetHostName(), 250) && client.SendCommand("RSET", 250);
					}
					else
					{
						// jei normalus SMTP serveris
						if (useSsl)
						{
							ChangeStatus(SmtpStatus.StartTls, host, mailTo);
							// EHLO is repeated after STARTTLS because the server drops the session
							// state from before the handshake.
							if (!client.SendStartTlsCommand() || !client.SendCommand("EHLO " + Dns.GetHostName(), 250))
								return false;
						}

						// AUTENTIFIKACIJA
						// jei nenurodytas vartotojo login ir password, 
						// autentifikacija nedaroma (nes jei serveris gali daryti autentifikacija
						// o klientas nenurodo prisijungimo vardo, serveris gali praleisti pasta)
						if (!client.SendCommand("RSET", 250))
							return false;

						// Either value empty means no AUTH is sent.
						if (userID != "" && password != "")
						{
							ChangeStatus(SmtpStatus.Authentication, host, mailTo);

							// AUTH LOGIN sends the user and the password as base64 of their ASCII
							// bytes; "ab" becomes "YWI=". 334 asks for the next value and 235
							// accepts.
							result = client.SendCommand("AUTH LOGIN", 334, 500, 502)
							         &&
							         client.SendCommand(Convert.ToBase64String(Encoding.ASCII.GetBytes(userID)), 334, 500, 502)
							         && client.SendCommand(Convert.ToBase64String(Encoding.ASCII.GetBytes(password)),
							                               235, 500, 502);
						}
						else
							result = true;
					}

					if (!result) // arba blogas prisijungimo vardas ir slaptazodis
						return false;

					// gavus patvirtinimƒÖ tikrinama ar nenurodytas, nenulinis siuntejo paðtas
					// The envelope takes the bare address; the display name goes in the From header.
					if (!client.SendCommand("MAIL FROM:<" + mfrom.Address + ">", 250))
						return false;

					// The body ends with the closing boundary and CRLF, followed by ".", the SMTP
					// end-of-data line.
					string data =
						String.Format
							("Date: {0:r}\r\n" +
							 "From: {1}\r\n" +
							 "Subject: {2}\r\n" +
							 "To: <{3}>\r\n" +
							 "{4}\r\n" +
							 "Message-ID: <{5}@localhost.com>\r\n\r\n" +
							 "{6}."
							 ,
							 (DateTime.UtcNow),
							 from,
							 Utility.OneString(subject),
							 Utility.OneString(mailTo),
							 contentType,
							 Environment.TickCount,
							 // A line starting with "." gets a second one, which the server removes.
							 message.Replace("\r\n.", "\r\n..")
								);

					// 251 means the server accepts the recipient and will forward it, so it also
					// counts as success.
					if (!client.SendCommand("RCPT TO:<" + mailTo + ">", 250, 251)
					    || !client.SendCommand("DATA", 354))
						return false;


					ChangeStatus(SmtpStatus.Sending, host, mailTo);

					// Kaip atsakymas gaunam paruoðiamuoju atsakymu 354, o paruoðus pateikiam
					// raidÏ™

					// iðtestavus raidÏ™, baigus duomenu submissiona, gaunam 250 atsakmyá

					// captures total of bytes sent
					client.DataSent += OnDataSent;

					if (!client.SendCommand(data, 250))
						return false;

					client.DataSent -= OnDataSent;
					return true;
				}
				catch (Exception ex)
				{
#if DEBUG
					MessageBox.Show("This information is showed only if the project is compiled on Debug mode\r\n\r\n" + ex.Message);
#endif
					throw ex;
				}
			}
		}

		/// <summary>
		/// Return list of attached files type of mime and base64 file content.
		/// </summary>
		/// <param name="attachments">Attached file list</param>
		/// <param name="customAttachments">Attached file list</param>
		/// <returns>files in mime/base64 type</returns>
		private string GetAttachmentFiles(string[] attachments, List<string> customAttachments)
		{
			string result = "";
			List<string> attFiles = new List<string>();

			// Custom attachments come first. Files that do not exist are left out without error.
			if (customAttachments != null && customAttachments.Count > 0)
			{
				string[] strFiles = new string[customAttachments.Count];

				customAttachments.CopyTo(strFiles, 0);
				attFiles.AddRange(strFiles);
			}

			if (attachments != null)
				attFiles.AddRange(attachments);

			foreach (string fileName in attFiles)
				result += GetAttachmentFile(fileName);

			return result;
		}

		private string GetAttachmentFile(string fileName)
		{
			string boundary = "=_xcjvnxkbhvfkxzhfdbvzldjhfv";

			// jei failo neegzistuoja, nefomruojame jo siuntimo info
			if (!File.Exists(fileName))
				return "";

			string name = Path.GetFileName(fileName);
			string type = "application/octet-stream";

			// Only .png gets its own type, matched case-insensitively through ToUpper. Everything
			// else is sent as application/octet-stream.
			if (Path.GetExtension(fileName).ToUpper() == ".PNG")
				type = "image/png";

			// The whole file is read into memory and encoded as base64 in lines of 76 characters, since
			// SMTP allows no line over 1000.
			return String.Format
				("\r\n--{0}\r\nContent-Type: {1};\r\n        name=\"{2}\"\r\nContent-Transfer-Encoding: base64\r\nContent-Disposition: attachment;\r\n        filename=\"{2}\"\r\n\r\n{3}\r\n",

				 boundary, type, name, Convert.ToBase64String(File.ReadAllBytes(fileName), Base64FormattingOptions.InsertLineBreaks));
		}

		/// <summary>
		/// Some statuses share texts: Init and Authentication show the Connected text, and StartTls
		/// shows the Resolving text.
		/// </summary>
		private string SmtpStatusToString(SmtpStatus newStatus)
		{
			switch (newStatus)
			{
				case SmtpStatus.Authentication:
					return ExceptData.InData.Options.GetCustomText(MessageType.mtSendDialog_Connected);
				case SmtpStatus.Completed:
					return ExceptData.InData.Options.GetCustomText(MessageType.mtSendDialog_Sent);
				case SmtpStatus.Connected:
					return ExceptData.InData.Options.GetCustomText(MessageType.mtSendDialog_Connected);
				case SmtpStatus.Connecting:
					return ExceptData.InData.Options.GetCustomText(MessageType.mtSendDialog_Connecting);
				case SmtpStatus.Init:
					return ExceptData.InData.Options.GetCustomText(MessageType.mtSendDialog_Connected);
				case SmtpStatus.MxRecordResolving:
					return ExceptData.InData.Options.GetCustomText(MessageType.mtSendDialog_Resolving);
				case SmtpStatus.Sending:
					return ExceptData.InData.Options.GetCustomText(MessageType.mtSendDialog_Sending);
				case SmtpStatus.StartTls:
					return ExceptData.InData.Options.GetCustomText(MessageType.mtSendDialog_Resolving);
				default:
					return newStatus.ToString();
			}
		}
		private void ChangeStatus(SmtpStatus newStatus, string server, string recipient)
		{
			// The handler is copied to a local so an unsubscribe between the check and the call
			// cannot leave a null.
			EventHandler<StatusChangedEventArgs> notifyStatusChanged = StatusChanged;
				if (notifyStatusChanged != null)
					notifyStatusChanged(this, new StatusChangedEventArgs(SmtpStatusToString(newStatus)));
		}

		private void OnDataSent(object sender, ProgressBarEventArgs e)
		{
			EventHandler<ProgressBarEventArgs> notifyDataSent = DataSent;
			if (notifyDataSent != null)
				notifyDataSent(this, e);
		}
		private void RaiseNewEmailServerAttemptEvent(int current, int total)
		{
			EventHandler<ProgressBarEventArgs> notifyEmailServerProcessed = EmailServerProcessed;
			if (notifyEmailServerProcessed != null)
				notifyEmailServerProcessed(this, new ProgressBarEventArgs(current, total));
		}
		private void RaiseNewRecipientEvent(int current, int total)
		{
			EventHandler<ProgressBarEventArgs> notifyRecipientProcessed = RecipientProcessed;
			if (notifyRecipientProcessed != null)
				notifyRecipientProcessed(this, new ProgressBarEventArgs(current, total));
		}
	}
}
