using System;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using System.ComponentModel;
using System.Threading;
using System.IO;
using System.Collections.Generic;

namespace PridaDex
{
	/// <summary>
	/// MAPI is the an API used in WIN 32 systems to send email (mailto) messages
	/// using the Microsoft Outlook client.
	/// This class serves as a wrapper for the MAPI32.DLL.
	/// </summary>
internal class Mapi {
	/// <summary>
	/// Logon and SendMail are imported with CharSet.Auto, but the structure classes declare no
	/// CharSet, so their string fields are marshalled as ANSI either way.
	/// </summary>
	[DllImport("mapi32.dll", EntryPoint="MAPILogon", CharSet=CharSet.Auto, SetLastError=true)]
	static extern uint  Logon(IntPtr ulUIParam, string lpszProfileName, string lpszPassword, uint flFlags, uint ulReserved, ref IntPtr  lplhSession);
			
	[DllImport("MAPI32.DLL", EntryPoint="MAPIResolveName", CharSet=CharSet.Ansi, SetLastError=true)]
	static extern uint  ResolveName(IntPtr lhSession, IntPtr ulUIParam, string lpszName, uint flFlags, uint ulReserved, out IntPtr lppRecips); 
			
	[DllImport("mapi32.dll", EntryPoint="MAPISendMail", CharSet=CharSet.Auto, SetLastError=true)]
	static extern uint  SendMail(IntPtr lhSession, IntPtr  ulUIParam, MapiMessage lpMessage, uint flFlags, uint ulReserved);
			
	[DllImport("mapi32.dll", EntryPoint="MAPILogoff", CharSet=CharSet.Ansi, SetLastError=true)]
	static extern uint  Logoff(IntPtr lhSession, IntPtr ulUIParam, uint flFlags, uint ulReserved);
			
	[DllImport("mapi32.dll", EntryPoint="MAPIFreeBuffer", CharSet=CharSet.Ansi, SetLastError=true)]
	static extern uint  FreeBuffer(IntPtr data);
		   
	private  static readonly Utility Utility = new Utility();
			
	#region API calling return codes 
	/// <summary>
	/// This region mixes logon and send flags, a recipient class and two result codes.
	/// MAPI_LOGON_UI and MAPI_TO both equal 1 but go into different fields.
	/// </summary>
	private const uint MAPI_LOGON_UI= 0x00000001;
	private const uint MAPI_NEW_SESSION= 0x00000002;
	private const uint MAPI_DIALOG = 0x00000008;
	private const uint MAPI_TO    = 0x00000001;
	private const uint SUCCESS    = 0;
	private const uint USER_ABORT = 1;
	#endregion

	/// <summary>
	/// This function opens an E-mail client and sets a new message with recipients.
	/// It returns true if the message is sucessfully delivered to the mail transport
	/// ie Microsoft mail. It returns false if the User aborts the send operation.
	/// </summary>
	public bool SendMail( string mailTo, string subject, string body, String[] attachments,
		List<String> customAttachments,bool showSendDialog )
	{
		// Any exception while building or running the sender ends up as false, the same result as
		// a failed send.
		try
			{
				EmailSender emailSender = 
					new EmailSender(mailTo, subject, body, attachments,customAttachments,showSendDialog);
				return emailSender.Send();
			}
			catch
			{
				return false;
			}
	}
 
	/// <summary>
	/// Runs the whole MAPI sequence on its own thread and blocks the caller until it ends. Each
	/// instance serves one send.
	/// </summary>
	private class EmailSender
	{
		private readonly String[] attachments;
		private readonly String body;
		private readonly List<String> customAttachments;
		private readonly ManualResetEvent manualResetEvent = new ManualResetEvent(false);
		private readonly String mailTo;
		private readonly bool showSendDialog;
		private readonly String subject;
		private String log = "";
		private bool success;

		public EmailSender(string mailTo, string subject, string body, String[] attachments,
			List<String> customAttachments, bool showSendDialog)
		{
			  manualResetEvent = new ManualResetEvent(false);
			  this.mailTo = mailTo;
			  this.subject = subject;
			  this.body = body;
			  this.attachments = attachments;
			  this.customAttachments = customAttachments;
			  this.showSendDialog = showSendDialog;
		}

		public bool Send()
		{
			// The apartment state must be set before Start, because it cannot change once the
			// thread runs. As a background thread it does not keep the process alive.
			Thread oSendMailThread = new Thread(DoSend);
			oSendMailThread.IsBackground = true;
			oSendMailThread.SetApartmentState(ApartmentState.STA);
			oSendMailThread.Start();
			// Returns only after DoSend's finally sets the event, so success is read after the
			// worker has written it.
			manualResetEvent.WaitOne();
			manualResetEvent.Reset();
			return success;
		}

		private void DoSend()
		{
			try
			{
				MapiFileDesc[] documents = new MapiFileDesc[32];

				IntPtr session = IntPtr.Zero;

				//log the user on
				log += "MAPI Logon method is called.\r\n";

              	// MAPI_LOGON_UI lets MAPI prompt for a profile, and MAPI_NEW_SESSION keeps this
              	// session apart from any shared one.
              	UInt32 logonResult = Logon(IntPtr.Zero, null, null, MAPI_LOGON_UI | MAPI_NEW_SESSION, 0, ref session);
				log += string.Format("Result = 0x{0:x}\r\n",logonResult);
				if (logonResult == SUCCESS)
				{
					// Attach file names

					List<String> attFiles = new List<String>();

					// Standard attachments come first, then custom ones. Smtp.GetAttachmentFiles
					// uses the opposite order.
					if (attachments != null)
						attFiles.AddRange(attachments);

					if (customAttachments != null && customAttachments.Count > 0)
					{
						String[] strFiles = new String[customAttachments.Count];

						customAttachments.CopyTo(strFiles, 0);

						attFiles.AddRange(strFiles);
					}

					UInt32 i = 0;
					for (Int32 index = 0; index < attFiles.Count && (i < documents.Length); index++)
					{
						// Null entries and paths that do not exist are skipped without error, and
						// i counts only accepted files.
						if (attFiles[index] != null)
						{
							if (File.Exists(attFiles[index]))
							{
								documents[i] = new MapiFileDesc
								{
									lpszFileName = Path.GetFileName(attFiles[index]),
									lpszPathName = Path.GetFullPath(attFiles[index])
								};

								i++;
							}
						}
					}

					// With 5 paths of which 3 exist, the array shrinks from 32 to 3. If none exist
					// it becomes empty and Allocate returns IntPtr.Zero.
					Array.Resize(ref documents, (Int32) i);

					List<String> emails = new List<String>();
					Utility.ExtractList(mailTo, ref emails, new[] {',', ';'}, false, false);
					MapiRecipDesc[] recipients = new MapiRecipDesc[emails.Count];

					for (Int32 index = 0; index < emails.Count; index++)
					{
						log += string.Format("MAPI ResolveName method for {0} is called.\r\n",emails[index]);

						// Each address is used as the display name and, with an "SMTP:" prefix, as
						// the address.
						recipients[index] = new MapiRecipDesc
						{
							lpszName = emails[index],
							lpszAddress = "SMTP:" + emails[index],
							ulRecipClass = MAPI_TO
						};
					}

					MapiMessage message = new MapiMessage
					{
						lpszSubject = Utility.SimpleOneString(subject),
						lpszNoteText = body
					};
					// Each array is copied into one unmanaged block and its count is set. An empty
					// array gives a null pointer and leaves the count at 0.
					message.lpRecips = Allocate(recipients, ref message.nRecipCount);
					message.lpFiles = Allocate(documents, ref message.nFileCount);

					log += "MAPI SendMail method is called.\r\n";

					//send the mail
					UInt32 result = SendMail(session, IntPtr.Zero, message,
								MAPI_LOGON_UI | (showSendDialog ? MAPI_DIALOG : 0),
								0);

					// USER_ABORT counts as success, so cancelling the client's send dialog returns
					// true.
					success = (result == SUCCESS) || (result == USER_ABORT);
					log += string.Format("Result = 0x{0:x}\r\n",result);
					// Win32Exception takes its text from the last Win32 error, not from the MAPI
					// result, which appears only in the log.
					if (!success)
					{
						// The buffers and the session are released before the failure is reported.
						Win32Exception error = new Win32Exception();
						Cleanup(ref message);
						Logoff(session, IntPtr.Zero, 0, 0);
						throw error;
					}

					// Buffers are freed only after SendMail returns, because MAPI reads them
					// during the call.
					Cleanup(ref message);

					log += "MAPI Logoff method is called.\r\n";
					//log off
					result = Logoff(session, IntPtr.Zero, 0, 0);
					log += string.Format("Result = 0x{0:x}\r\n",result);
					if (result!= SUCCESS)
						throw new Win32Exception();
				}
				else
					throw new Win32Exception();
			}
			catch (Exception ex)
			{
				success = false;
#if DEBUG
				MessageBox.Show("This information is showed only if the project is compiled on Debug mode\r\n\r\n" + log
					 + ex.Message);
#endif
			}
			finally
			{
				// Set in finally so Send never waits forever, even when DoSend throws.
				manualResetEvent.Set();
			}
		}

		/// <summary>
		/// This method ALLOCATES UNMANAGED MEMORY for the array passed in.
		/// The recipient and file count are assigned to the appropriate arguments passed
		/// through the ref directive.
		/// </summary>
		/// <param name="data">array to allocate memory for</param>
		/// <param name="count">gets assigned the length of the array</param>
		/// <returns>pointer to the allocaed memory</returns>
		private IntPtr Allocate<T>(T[] data, ref uint count)
		{
			// Elements are written back to back, size bytes apart. Three MapiRecipDesc entries
			// take 3 * SizeOf bytes. The block must be released through Cleanup.
			log += String.Concat("Memory allocating for ", typeof (T), " array ...\r\n");
			
			if (data.Length == 0)
				return IntPtr.Zero;

			Int32 size = Marshal.SizeOf(typeof(T));
			IntPtr ptr = Marshal.AllocHGlobal(data.Length * size);

			Int64 ptrIterator = (Int64)ptr;
			foreach (T t in data)
			{
				// fDeleteOld is false because freshly allocated memory holds no earlier structures
				// to free.
				Marshal.StructureToPtr(t, (IntPtr)ptrIterator, false);
				ptrIterator += size;
			}

			count = (uint)data.Length;
			return ptr;
		}

		/// <summary>
		/// This method FREES PREVIOUSLY ALLOCATED MEMORY.  This method assumes that the only previously allocated
		/// memory is for the string array.
		/// </summary>
		/// <param name="msg"></param>
		private void Cleanup(ref MapiMessage msg)
		{
			// DestroyStructure frees the strings that StructureToPtr allocated for each element
			// before the block itself is freed. The counts must match what Allocate wrote.
			log += "Memory disposing ...\r\n";

			Int64 ptr;
			if (msg.lpRecips != IntPtr.Zero)
			{
				Int32 size = Marshal.SizeOf(typeof (MapiRecipDesc));
				ptr = (Int64)msg.lpRecips;
				for (Int32 i = 0; i < msg.nRecipCount; i++)
				{
					Marshal.DestroyStructure((IntPtr)ptr, typeof (MapiRecipDesc));
					ptr += size;
				}
				Marshal.FreeHGlobal(msg.lpRecips);
			}

			if (msg.lpFiles != IntPtr.Zero)
			{
				Int32 size = Marshal.SizeOf(typeof (MapiFileDesc));

				ptr = (Int64)msg.lpFiles;
				for (Int32 i = 0; i < msg.nFileCount; i++)
				{
					Marshal.DestroyStructure((IntPtr)ptr, typeof (MapiFileDesc));
					ptr += size;
				}

				Marshal.FreeHGlobal(msg.lpFiles);
			}
		}
	} 

	#region Nested type: MapiFileDesc

	/// <summary>
	/// These classes are marshalled to native MAPI structures, so field order defines the layout;
	/// reordering fields breaks it. Being classes, they are passed by pointer.
	/// </summary>
	[StructLayout(LayoutKind.Sequential)]
	class MapiFileDesc
	{
		public UInt32 ulReserved;
		public UInt32 flFlags;
		/// <summary>
		/// All bits set tells MAPI not to place the attachment inside the body text.
		/// </summary>
		public UInt32 nPosition = 0xFFFFFFFF;
		public String lpszPathName = String.Empty;
		public String lpszFileName = String.Empty;
		public IntPtr lpFileType = IntPtr.Zero;
	}

	#endregion

	#region Nested type: MapiMessage

	[StructLayout(LayoutKind.Sequential)]
	class MapiMessage
	{
		public UInt32 ulReserved = 0;
		public String lpszSubject;
		public String lpszNoteText;
		public String lpszMessageType;
		public String lpszDateReceived = DateTime.Now.ToString("yyyy/MM/dd HH:mm");
		public String lpszConversationID;
		public UInt32 flFlags;
		public IntPtr lpOriginator = IntPtr.Zero;
		public UInt32 nRecipCount;
		public IntPtr lpRecips = IntPtr.Zero;
		public UInt32 nFileCount;
		public IntPtr lpFiles = IntPtr.Zero;
	}

	#endregion

	#region Nested type: MapiRecipDesc

	[StructLayout(LayoutKind.Sequential)]
	class MapiRecipDesc
	{
		public UInt32 ulReserved;
		public UInt32 ulRecipClass = MAPI_TO;
		public String lpszName;
		public String lpszAddress;
		public UInt32 ulEIDSize;
		public IntPtr lpEntryID;
	}

	#endregion
}
}
