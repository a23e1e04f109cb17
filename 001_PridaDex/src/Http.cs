/*
 * Posts bug reports to a web bug tracker by filling in its HTML forms over HttpWebRequest.
 * HttpConnectionBase holds one session: its constructor parses the server and proxy URLs and
 * probes the server. Each request then starts with SetRequest, and the Add* helpers fill its
 * fields, often with values copied from the page that the previous SendRequest stored in the
 * shared response field. SendRequest encodes the fields as a query string, a url-encoded body or a
 * multipart body, follows redirects itself with one cookie container, and reports progress through
 * the abstract SetSendState. HttpConnection turns those states into dialog text and events. The
 * generic report sender runs login, search, and then either a new-bug or an edit-bug submission on
 * one connection.
 */
using System;
using System.Collections.Generic;
using System.Collections;
using System.IO;
using System.Net;
using System.Text;

namespace PridaDex
{
	/// <summary>
	/// Base for one stateful session with one server; every request goes through SetRequest, the
	/// Add* helpers and then SendRequest, in that order.
	/// </summary>
	public abstract class HttpConnectionBase : IDisposable
	{
		/// <summary>
		/// Number of trailing entries of a custom-field dictionary that AddCustomFields does not
		/// post.
		/// </summary>
		private const int INI_CUSTOM_FIELDS_COUNT = 4;

		private readonly CookieContainer cookies = new CookieContainer();
		/// <summary>
		/// Set only by the constructor through ElaborateUrl; with useHttps and port it forms the
		/// root URI that every request path is resolved against.
		/// </summary>
		private readonly string host = "";
		/// <summary>
		/// Prefix joined to every page name in SetRequest and on redirects; the constructor makes
		/// it end with '/' when it is not empty, and SendRequest may replace it.
		/// </summary>
		private string basePath;
		/// <summary>
		/// Form fields for the next request; SetRequest clears them, and SendRequest clears them
		/// after a redirect.
		/// </summary>
		private Dictionary<string, string> fields = new Dictionary<string, string>();
		/// <summary>
		/// Maps a multipart field name to a local file path; only BinaryPost requests send these
		/// entries.
		/// </summary>
		private Dictionary<string, string> files = new Dictionary<string, string>();
		private string password;
		private int port;
		/// <summary>
		/// Page relative to the server root, possibly with a query part; SendRequest rewrites it
		/// for GET requests and for redirects.
		/// </summary>
		private string path = "";
		private RequestMethod requestMethod = RequestMethod.Post;
		private ProxyRecord proxySettings;
		/// <summary>
		/// The Add* helpers, IsSuccessfulSend, GetBugCountField and OpenResponseHtmlPage all read
		/// it; SendRequest refreshes it in its finally block, so it also holds the last failed
		/// reply.
		/// </summary>
		private HttpResponse response; // The html data from last request
		private bool useHttps;
		private bool useProxy;
		private string userName;

		#region 'Properties'

		public int Port
		{
			get { return port; }
			set
			{
				// Zero and negative ports are rejected here; the constructor puts in a scheme
				// default instead when the URL gives no port.
				if (value <= 0)
					throw new ArgumentException(
						"Value should be positive integer", "value");
				port = value;
			}
		}

		public string Path
		{
			get { return path; }
			set
			{
				if (value == null)
					throw new ArgumentNullException("value");
				// A whitespace-only path is rejected as well, so a redirect whose Location
				// resolves to blank fails inside SendRequest.
				if (value.Trim().Length == 0)
					throw new ArgumentException(
						"Value can not be empty string", "value");
				path = value;
			}
		}

		/// <summary> Returns true if connections
		/// use Http over Ssl. </summary>
		public bool UseHttps
		{
			get { return useHttps; }
			set { useHttps = value; }
		}

		public string UserName
		{
			get { return userName; }
			set { userName = value; }
		}

		public string Password
		{
			get { return password; }
			set { password = value; }
		}

		public RequestMethod RequestMethod
		{
			get { return requestMethod; }
			set
			{
				// Enum.IsDefined also rejects integers cast to RequestMethod that match no
				// declared member.
				if (Enum.IsDefined(typeof (RequestMethod), value) == false)
					throw new ArgumentException(
						"Invalid enumeration value", "value");
				requestMethod = value;
			}
		}

		public Dictionary<string, string> Files
		{
			get { return files; }
			set
			{
				// Only the values (file paths) are checked for null; a null dictionary is accepted
				// as it stands.
				if (value != null && value.Count > 0)
				{
					foreach (string filename in value.Values)
						if (filename == null)
							throw new ArgumentNullException
								("All element should have not null key and value");
				}
				files = value;
			}
		}

		public Dictionary<string, string> Fields
		{
			get { return fields; }
			set { fields = value; }
		}

		public bool UseProxy
		{
			get { return useProxy; }
			set { useProxy = value; }
		}

		public ProxyRecord ProxySettings
		{
			get { return proxySettings; }
			set
			{
				string s = "";
				// IsValid returns its reason in s, and that reason becomes the exception message.
				if (value.IsValid(out s) == false)
					throw new ArgumentException(s, "value");
				proxySettings = value;
			}
		}

		#endregion

		#region 'public methods'

		/// <summary>
		/// Starts a fresh request: for example basePath "bugs/" and webPage "default.asp" give path
		/// "bugs/default.asp". Fields and files from the previous request are dropped, so call this
		/// before the Add* helpers.
		/// </summary>
		public void SetRequest(string webPage, RequestMethod requestMethod)
		{
			if (webPage == null)
				throw new ArgumentNullException("webPage");
			if (Enum.IsDefined(typeof(RequestMethod), requestMethod) == false)
				throw new ArgumentException("Invalid enum value", "requestMethod");

			path = basePath+webPage;
			this.requestMethod = requestMethod;
			fields.Clear();
			files.Clear();
		}

		/// <summary>
		/// Empty values are allowed and are sent as empty fields; only null is refused.
		/// </summary>
		public void AddField(string fieldName, string fieldValue)
		{
			if (fieldName == null) 
				throw new ArgumentNullException("fieldName");
			if (fieldValue == null) 
				throw new ArgumentNullException("fieldValue");

			// A field that an edit page holds twice, or that is added again, keeps the last value.
			Fields[fieldName] = fieldValue;
		}

		/// <summary>
		/// Copies the value of the named input from the page the last SendRequest returned; if
		/// WebTools finds no such field, nothing is added.
		/// </summary>
		public void AddFieldValue(string fieldName)
		{
			if (fieldName == null) 
				throw new ArgumentNullException("fieldName");

			string val = "";
			if (WebTools.GetFieldValue(response.Html, fieldName, out val))
				AddField(fieldName, val);
		}

		/// <summary>
		/// Same as AddFieldValue, but reads the content of a textarea with that name from the last
		/// page.
		/// </summary>
		public void AddFieldByTextArea(string fieldName)
		{
			if (fieldName == null)
				throw new ArgumentNullException("fieldName");

			string textVal = "";
			if (WebTools.GetTextAreaValue(response.Html, fieldName, out textVal))
				AddField(fieldName, textVal);
		}

		/// <summary>
		/// Posts whichever option the named list on the last page has as its default; nothing is
		/// added when none is found.
		/// </summary>
		public void AddFieldByDefaultList(string listName)
		{
			if (listName == null)
				throw new ArgumentNullException("listName");

			string itemVal;
			if (WebTools.GetListDefault(response.Html, listName, out itemVal))
				AddField(listName, itemVal);
		}

		/// <summary>
		/// Looks for the option whose title is fieldTitle and falls back to the list default. It
		/// adds with Fields.Add, which, unlike AddField, throws ArgumentException when listName is
		/// already present.
		/// </summary>
		public void AddFieldByListTitle(string listName, string fieldTitle)
		{
			if (listName == null)
				throw new ArgumentNullException("listName");

			if (fieldTitle == null)
				throw new ArgumentNullException("fieldTitle");

			string listValue, defaultValue;
			if (WebTools.GetListValue(response.Html, listName, fieldTitle, out listValue) == false)
			{
				if (WebTools.GetListDefault(response.Html, listName, out defaultValue))
					Fields.Add(listName, defaultValue);
			}
			else
				Fields.Add(listName, listValue);
		}

		/// <summary>
		/// Adds only the leading entries in enumeration order. With 6 entries, maxCount is 6 - 4 =
		/// 2, so the first two are posted and the last four are skipped. With 4 or fewer entries
		/// maxCount is zero or negative and nothing is added.
		/// </summary>
		public void AddCustomFields(Dictionary<string, string> customFields)
		{
			if (customFields == null) 
				return;

			int i = 0;
			int maxCount = customFields.Count - INI_CUSTOM_FIELDS_COUNT;
			foreach (string key in customFields.Keys)
			{
				if (i++ < maxCount)
					AddField(key, customFields[key]);
				else
				  break;
			}
		}

		/// <summary>
		/// Appends the custom text under a separator when the key exists. For example source "Stack
		/// trace" with value "Steps" gives "Stack trace", a blank line, "---", a blank line, then
		/// "Steps". Without the key, source comes back unchanged.
		/// </summary>
		public string AddOptionalField(Dictionary<string, string> customFields, string source, string key)
		{
			return customFields.ContainsKey(key)? 
            string.Format("{0}\r\n\r\n---\r\n\r\n{1}", source, customFields[key]): source;
		}

		/// <summary>
		/// An empty argument skips that check. The include and exclude texts are compared
		/// case-insensitively against the last page. For example ("default.asp", "", "incorrect
		/// password") passes when the reply page is default.asp and the HTML lacks that phrase in
		/// any case.
		/// </summary>
		public bool IsSuccessfulSend(string replyPage, string htmlIncludeCode, string htmlExcludeCode)
		{
			return (replyPage == "" || response.ReplyPage == replyPage)
			       && (htmlIncludeCode == "" || response.Html.ToLower().IndexOf(htmlIncludeCode.ToLower()) != -1)
			       && (htmlExcludeCode == "" || response.Html.ToLower().IndexOf(htmlExcludeCode.ToLower()) == -1);
		}

		/// <summary>
		/// Returns true when a final, non-redirect reply was read. On failure it returns false with
		/// ErrorCode and ErrorMessage set instead of throwing. With updateStatus, upload progress
		/// fills 0–50 percent and download fills 50–100.
		/// </summary>
		public bool SendRequest(ref HttpResponse requestResponse, bool updateStatus = false)
		{
			try
			{
				string query = "", method = "", contentType = "", postString = "", boundary;
				bool findRedirect;
				Queue bytes = null;

				// Clearing first keeps values from an earlier call from surviving into a failed
				// one.
				requestResponse.Clear();
				
				// Splits path into the reply page name and query through the ref arguments, and
				// may update basePath; the query seeds the GET branch below.
				WebTools.ElaborateWebPage(path, ref basePath, ref requestResponse.ReplyPage, ref query);

				// Each pass sends one request; a redirect reply sets findRedirect and the loop
				// sends a GET to the new location.
				do
				{
					// Generate request
					switch (RequestMethod)
					{
						case RequestMethod.Get:
							method = "GET";
							contentType = "";
							postString = "";

							if (Fields != null)
							{
								foreach (string key in Fields.Keys)
								{
									// Fields extend the query that ElaborateWebPage produced, with
									// names and values both url-encoded; starting empty,
									// pre=preSearch and pg=pgList give "?pre=preSearch&pg=pgList".
									query += query == "" ? "?" : "&";
									query += string.Format("{0}={1}",
									            WebTools.UrlEncode(key),
									            WebTools.UrlEncode(Fields[key])
									        );
								}
							}
							// Any existing query is cut off Path and the built one appended, so
							// "default.asp" becomes "default.asp?pre=preSearch&pg=pgList".
							Path = (Path.Contains("?")? Path.Substring(0,Path.IndexOf('?')): Path) + query;

							break;

						// Url-encoded form body: values are encoded, names are written as they
						// are, and pairs are joined by '&'.
						case RequestMethod.Post:
							method = "POST";
							postString = "";
							contentType = "application/x-www-form-urlencoded";

							if (Fields != null)
							{
								foreach (string key in Fields.Keys)
								{
									if (postString != "") postString += "&";
									postString += string.Format("{0}={1}",
									                            key,
																WebTools.UrlEncode(Fields[key])
										);
								}
							}
							
							break;
						
						// Multipart body: GenerateRequestBody returns an empty postString and puts
						// the real payload into the bytes queue.
						case RequestMethod.BinaryPost:
							method = "POST";
							boundary = GenerateMultipartBoundary();
							contentType = "multipart/form-data; boundary=" + boundary;
							postString = GenerateRequestBody(
									Files,
									Fields,
									boundary,
									out bytes);

							break;
					}
					
					// Create url
					var baseUri = new Uri(
						string.Format("http{0}://{1}:{2}", 
								(useHttps ? "s" : ""),
								host,
								port));
					// Path is relative, so it is resolved against the scheme, host and port root.
					var uri = new Uri(baseUri, Path);

					// Create http request object
					var webReq = (HttpWebRequest)WebRequest.Create(uri);
					// The shared container keeps session cookies, such as those set at login,
					// across every request of this connection and across redirects.
					webReq.CookieContainer = cookies;
					webReq.Method = method;
					// Reload skips any cached copy so every form page is fetched fresh.
					webReq.CachePolicy = new System.Net.Cache.RequestCachePolicy( System.Net.Cache.RequestCacheLevel.Reload );
					// Redirects are handled by the loop so that cookies, basePath and the reply
					// page name are updated for each hop.
					webReq.AllowAutoRedirect = false;
					webReq.KeepAlive = true;
					if (contentType != "") 
						webReq.ContentType = contentType;

					if (userName != null && password != null)
						webReq.Credentials = new NetworkCredential(userName, password);

					if (UseProxy)
						webReq.Proxy = ProxySettings.GetWebProxy();

					// The logged body replaces the encoded value of any field whose name contains
					// "password" with "***"; the sent body is unchanged.
					string debugBody = postString;
					if (Fields != null)
						foreach (string key in Fields.Keys)
							if (key.ToLower().Contains("password") && !string.IsNullOrEmpty(Fields[key]))
								debugBody = debugBody.Replace(WebTools.UrlEncode(Fields[key]), "***");
					WebTools.SendToDebug(debugBody, "RequestBody");

					//convert to byte array for sending
					byte[] bytesReq = System.Text.Encoding.ASCII.GetBytes(postString);

					// Get Content length
					long contentLength = RequestMethod == RequestMethod.BinaryPost ? 
						bytes.Count :
						bytesReq.Length;

					// Send request
					if (contentLength > 0)
					{
						// Chunks are written in queue order without setting ContentLength, so the
						// request stream decides the framing and no upload progress is reported.
						if (RequestMethod == RequestMethod.BinaryPost)
						{
						    using (Stream reqStream = webReq.GetRequestStream())
							foreach (byte[] item in bytes)
							{
								reqStream.Write(item, 0, item.Length);
							}
						}
						else
						{
							// Writes in 1 KB blocks to report progress: with a 2048-byte body, the
							// first block reports 50*1024/2048 = 25 percent and the second reports
							// 50.
							webReq.ContentLength = contentLength;
							using (var newStream = webReq.GetRequestStream())
							{
								//send the data
								const int bufferLength = 1024;
								var buffer = new byte[bufferLength];
								long i = 0;
								int count;

								using (var data = new MemoryStream(bytesReq))
								{
									while ((count = data.Read(buffer, 0, bufferLength)) > 0)
									{
										newStream.Write(buffer, 0, count);
										i += count;
										if (updateStatus)
											SetSendState(SendState.Sending,
												(int) (50*i/contentLength));
									}
								}
							}
						}
					}
					else
					{
						// With no body, progress jumps straight to the halfway mark.
						if (updateStatus)
							SetSendState(SendState.Sending, 50);
					}

					// Get response
					using (var webResp = (HttpWebResponse)webReq.GetResponse())
					{
						// read response header
						requestResponse.StatusCode = (int) webResp.StatusCode;
						requestResponse.StatusText = webResp.StatusDescription;
						requestResponse.Header = Encoding.ASCII.GetString(webResp.Headers.ToByteArray());

						// ContentLength is -1 when the server sends no length; 0 becomes 1 so the
						// percentage below never divides by zero.
						long responseLength = webResp.ContentLength;
						if (responseLength == 0)
							responseLength = 1;

						using (var respStream = webResp.GetResponseStream())
						{
							//send the data
							const int bufferLength = 1024;
							var buffer = new byte[bufferLength];
							long i = 0;
							int count;

							using (var data = new MemoryStream())
							{
								while ((count = respStream.Read(buffer, 0, bufferLength)) > 0)
								{
									data.Write(buffer, 0, count);
									i += count;

									// Download fills the upper half: with 4000 bytes expected,
									// after 1000 bytes it reports 50 + 50*1000/4000 = 62.
									if (updateStatus && responseLength != -1)
										SetSendState(SendState.Sending,
										             (int) (50 + 50*i/responseLength));
								}

								// The body is always decoded as UTF-8, whatever charset the
								// headers name.
								requestResponse.Html = Encoding.UTF8.GetString(data.ToArray());
							}
						}

						// When the length was unknown, progress is only set once, to 100, after
						// the whole body is read.
						if (updateStatus && responseLength == -1)
							SetSendState(SendState.Sending, 100);


						string redirectBasePath = "";
						// Covers 301, 302 (HttpStatusCode.Moved and Redirect are both 302), 303
						// and 307.
						findRedirect = webResp.StatusCode == HttpStatusCode.MovedPermanently
										|| webResp.StatusCode == HttpStatusCode.Moved
										|| webResp.StatusCode == HttpStatusCode.Redirect
										|| webResp.StatusCode == HttpStatusCode.RedirectMethod
										|| webResp.StatusCode == HttpStatusCode.TemporaryRedirect;

						if (findRedirect)
						{
							// The Location header is joined to basePath, and ElaborateWebPage then
							// takes the new reply page name and query from it.
							Path = basePath + webResp.Headers["Location"];
							WebTools.ElaborateWebPage(path, ref redirectBasePath, ref requestResponse.ReplyPage, ref query);

							if (redirectBasePath != "")
								basePath = redirectBasePath;

							// The follow-up is always a GET with no fields or files, so the form
							// body is not sent again; RequestMethod stays GET after the call
							// returns.
							RequestMethod = RequestMethod.Get;
							Fields.Clear();
							Files.Clear();
						}
					}
				}
				while (findRedirect);

				if (updateStatus)
					SetSendState(SendState.Sent, 0);

				// Runs only on the final, non-redirect page.
				WebTools.PurgeHtmlCode(ref requestResponse.Html);
			}
			catch (WebException exc)
			{
				// HttpWebRequest throws for 4xx and 5xx replies; their status and headers are
				// taken from exc.Response and the status is also stored as the error.
				if (exc.Status == WebExceptionStatus.ProtocolError)
				{
					var httpWebResponse = (HttpWebResponse) exc.Response;
					requestResponse.StatusCode = (int) httpWebResponse.StatusCode;
					requestResponse.StatusText = httpWebResponse.StatusDescription;
					requestResponse.Header = Encoding.UTF8.GetString(httpWebResponse.Headers.ToByteArray());
					requestResponse.ErrorCode = (int) httpWebResponse.StatusCode;
					requestResponse.ErrorMessage = httpWebResponse.StatusDescription;
					httpWebResponse.Close();
				}
				else
				{
					// For transport failures the error code is the numeric WebExceptionStatus, for
					// example a name-resolution or timeout status.
					requestResponse.ErrorCode = (int) exc.Status;
					requestResponse.ErrorMessage = exc.Message;
				}
				return false;
			}
			catch (Exception exc)
			{
				// Any other failure, such as an invalid Path or URI, is reported as -1 with the
				// exception message.
				requestResponse.ErrorCode = -1;
				requestResponse.ErrorMessage = exc.Message;
				return false;
			}
			finally
			{
				// Runs on success and on every failure, so the Add* helpers and IsSuccessfulSend
				// always see the latest reply.
				response.Assign(requestResponse);
			}

			WebTools.SendToDebug(response.Html, "ResponseHTML");

			return true;
		}

		/// <summary>
		/// Builds the search text "exceptionType (bugID)", for example "NullReferenceException
		/// (A1B2)".
		/// </summary>
		public void AddSearchText(string fieldName, string version, string exceptionType, string bugID)
		{
			AddField(fieldName, string.Format("{0} ({1})", exceptionType, bugID));
		}

		/// <summary>
		/// The title always starts with an occurrence count of 1, for example "[v2.0 - 1]:
		/// NullReferenceException (A1B2)"; GetBugCountField later finds that count after " - " and
		/// increases it.
		/// </summary>
		public void AddBugSummary(string fieldName, string version, string exceptionType, string bugID)
		{
			AddField(fieldName, string.Format("[v{0} - 1]: {1} ({2})", 
				version, exceptionType, bugID));
		}

		/// <summary>
		/// Increments the occurrence count in a field of the last page. "[v2.0 - 3]: X (A1)" has
		/// the digits between " - " and ']', so "3" becomes 4, padded by CompleteNumber, and the
		/// field is re-added. It returns false when there is no separator, the number does not
		/// parse, or it has reached MaxBugOccurrences.
		/// </summary>
		public bool GetBugCountField(string fieldName)
		{
			string fieldValue = null;
			WebTools.GetFieldValue(response.Html, fieldName, out fieldValue);

			const string separator = " - ";
			int separatorIndex = fieldValue.IndexOf(separator);
			if (separatorIndex == -1)
				return false;

			int separatorLength = separator.Length;
			// Without a closing ']' the number runs to the end of the value.
			int end = fieldValue.IndexOf(']', separatorIndex);
			if (end == -1)
				end = fieldValue.Length;

			try
			{
				int num = int.Parse(fieldValue.Substring(separatorIndex + separatorLength, end - separatorIndex - separatorLength));
				if (num < WebTools.MaxBugOccurrences)
				{
					num++;
					fieldValue = fieldValue.Substring(0, separatorIndex + separatorLength) +
										CompleteNumber(num) +
									fieldValue.Substring(end);
				}
				else
					return false;

				AddField(fieldName, fieldValue);
				return true;
			}
			catch
			{
				return false;
			}
		}

		/// <summary>
		/// Hook for subclasses to attach UI or settings after construction; the base does nothing.
		/// </summary>
		public virtual void Customize(object data)
		{
			//This method is only for specific custom settings
		}
		#endregion

		#region 'protected methods'

		//Virtual
		protected virtual void Open()
		{
			// Probes the server root with a GET so the constructor fails early when the host is
			// unreachable.
			SetSendState(SendState.Connecting, 0);

			try
			{
				string url = string.Format("http{0}://{1}:{2}",
					(useHttps ? "s" : ""),
					host,
					port);
				var request = (HttpWebRequest) WebRequest.Create(url);
				// The proxy is applied whenever GetWebProxy returns one, whether or not UseProxy
				// is set.
				WebProxy proxy = ProxySettings.GetWebProxy();
				if (proxy != null)
					request.Proxy = proxy;
				request.Method = "GET";
				if (userName != null && password != null)
					request.Credentials = new NetworkCredential(userName, password);

				using (var w = (HttpWebResponse) request.GetResponse())
				{
					SetSendState(SendState.Connected, 0);
				}
			}
			catch (Exception exc)
			{
				// Every failure, including HTTP error replies, is rethrown as a WebException that
				// names the host and wraps the cause.
				throw new WebException("Can not connect to " + host, exc);
			}
		}

		//Virtual
		protected virtual bool Close()
		{
			// No network call is made; it only reports the two disconnect states to listeners.
			SetSendState(SendState.Disconnecting, 0);
			SetSendState(SendState.Disconnected, 0);
			return true;
		}

		#endregion

		#region 'private methods'

		/// <summary>
		/// 27 dashes followed by three random values of at least four hex digits each, for example
		/// 27 dashes then "00a3" "1f00" "beef".
		/// </summary>
		private string GenerateMultipartBoundary()
		{
			return string.Format("{0}{1:x4}{2:x4}{3:x4}",
						new string('-', 27),
						rng.Next(65535),
						rng.Next(65535),
						rng.Next(65535));
		}

		/// <summary>
		/// Builds the multipart payload as a queue of byte arrays in send order: each field part,
		/// then each file part, then the closing boundary. Headers are ASCII; names, values and
		/// file names are UTF-8.
		/// </summary>
		private string GenerateRequestBody(
				Dictionary<string, string> files,
				Dictionary<string, string> fields,
				string boundary,
				out Queue bytes)
		{
			var asciiEncoding = new ASCIIEncoding();
			var utfEncoding = new UTF8Encoding();

			bytes = new Queue();

			if (fields != null)
			{
				foreach (string key in fields.Keys)
				{
					bytes.Enqueue(asciiEncoding.GetBytes(string.Format("--{0}\r\nContent-Disposition: form-data; name=\"{1}\";\r\n\r\n", 
						boundary, 
						key)));

					bytes.Enqueue(utfEncoding.GetBytes(fields[key]));
				
					bytes.Enqueue(asciiEncoding.GetBytes("\r\n"));
				}
			}

			if (files != null)
			{
				foreach (string key in files.Keys)
				{
					
					bytes.Enqueue(asciiEncoding.GetBytes(string.Format("--{0}\r\nContent-Disposition: form-data; name=\"", boundary)));

					bytes.Enqueue(utfEncoding.GetBytes(key));

					bytes.Enqueue(asciiEncoding.GetBytes("\"; filename=\""));

					// Only the file name, without its directory, goes into the filename attribute.
					bytes.Enqueue(utfEncoding.GetBytes(System.IO.Path.GetFileName(files[key])));
				
					bytes.Enqueue(asciiEncoding.GetBytes("\";\r\nContent-Type: application/octet-stream\r\n\r\n"));

					// An empty or nonexistent path still produces a part, with an empty body.
					if (files[key] != "" && File.Exists(files[key]))
						bytes.Enqueue(File.ReadAllBytes(files[key]));

					bytes.Enqueue(asciiEncoding.GetBytes("\r\n"));
				}
			}

			// The trailing "--" marks the end of the multipart body.
			bytes.Enqueue(asciiEncoding.GetBytes(string.Format("--{0}--\r\n", boundary)));

			return "";
		}

		/// <summary>
		/// Saves the last reply as ResultPage.html in the temp folder and asks the OS shell to open
		/// it; PostBug calls this after any non-OK result.
		/// </summary>
		internal void OpenResponseHtmlPage()
		{
			string page = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "ResultPage.html");
			File.WriteAllText(page, response.Html);
			// Without a program for .html files (Mono with no xdg-open) the page stays in the temp folder.
			try { System.Diagnostics.Process.Start(page); } catch (System.ComponentModel.Win32Exception) { }
		}

		/// <summary>
		/// Pads to the digit count of MaxBugOccurrences: if it were 1000, 4 would be formatted
		/// "{0:d4}" and become "0004".
		/// </summary>
		private string CompleteNumber(int number)
		{
			return string.Format("{0:d" + WebTools.MaxBugOccurrences.ToString().Length + "}",
								 number);
		}

		#endregion

		#region 'IDisposable Implementation'

		/// <summary>
		/// Disposing only runs Close, which reports the disconnect states.
		/// </summary>
		public virtual void Dispose()
		{
			Close();
		}

		#endregion

		#region 'Abstract'

		/// <summary>
		/// Subclasses decide how state changes and progress percentages reach the user;
		/// SendRequest, Open and Close call it.
		/// </summary>
		public abstract void SetSendState(SendState sendState, int percent = 0);
		#endregion

		#region 'Constructor'

		/// <summary>
		/// Parses url into scheme, credentials, host, base path and port, sets up the proxy, and
		/// then calls Open, which runs the subclass's SetSendState before the subclass constructor
		/// body has run.
		/// </summary>
		public HttpConnectionBase(string url, string proxy)
		{
			var httpsValue = "";
			var proxyPath = "";

			WebTools.ElaborateUrl(url, ref httpsValue, ref userName, ref password, ref host, ref basePath, ref port);
			// The trailing '/' lets SetRequest join basePath and a page name directly.
			if (basePath != "" && !basePath.EndsWith("/"))
				basePath += "/";
			useHttps = httpsValue.ToLower() == "https";

			// Port 0 means the URL gave none, so the scheme default is used: 443 for https, 80
			// otherwise.
			if (port == 0)
				port = useHttps ? 443 : 80;

			// A null or empty proxy string, or one starting with ':', leaves the proxy off.
			if (proxy != null && proxy != "" && proxy[0] != ':')
			{
				WebTools.ElaborateUrl(proxy, ref httpsValue, ref proxySettings.UserName, ref proxySettings.Password, ref proxySettings.Server, ref proxyPath, ref proxySettings.Port);
				// A proxy URL without a port gets 8080.
				if (proxySettings.Port == 0)
					proxySettings.Port = 8080;

				useProxy = true;
			}
			else
				useProxy = false;

			// Failure here aborts construction with the WebException from Open.
			Open(); //can generate WebException
		}

		#endregion

		#region 'Variables'

		/// <summary>
		/// One generator is shared by all instances for boundary values.
		/// </summary>
		private static readonly Random rng = new Random();

		#endregion
	}

	/// <summary> Class for implementing the HTTP protocol. Url parser version. </summary>
	/// <remarks>
	///  This is the main connection class that will handle
	///  outgoing client connections via a HTTP session.
	/// </remarks>
	public class HttpConnection : HttpConnectionBase
	{
		/// <summary>
		/// Source of the configured dialog texts used by SendStateToString.
		/// </summary>
		private readonly ExceptionData ExceptData;

		/// <summary>
		/// Maps each state to its configured dialog text; a state with no case here shows its enum
		/// name.
		/// </summary>
		private string SendStateToString(SendState sendState)
		{
			switch (sendState)
			{
				case SendState.Connected:
					return ExceptData.InData.Options.GetCustomText(MessageType.mtSendDialog_Connected);
				case SendState.Connecting:
					return ExceptData.InData.Options.GetCustomText(MessageType.mtSendDialog_Connecting);
				case SendState.Disconnected:
					return ExceptData.InData.Options.GetCustomText(MessageType.mtSendDialog_Disconnected);
				case SendState.Disconnecting:
					return ExceptData.InData.Options.GetCustomText(MessageType.mtSendDialog_Disconnecting);
				case SendState.Login:
					return ExceptData.InData.Options.GetCustomText(MessageType.mtSendDialog_Login);
				case SendState.Modifying:
					return ExceptData.InData.Options.GetCustomText(MessageType.mtSendDialog_Modifying);
				case SendState.Searching:
					return ExceptData.InData.Options.GetCustomText(MessageType.mtSendDialog_Searching);
				case SendState.SelectProject:
					return ExceptData.InData.Options.GetCustomText(MessageType.mtSendDialog_SelectProject);
				case SendState.Sending:
					return ExceptData.InData.Options.GetCustomText(MessageType.mtSendDialog_Sending);
				case SendState.Sent:
					return ExceptData.InData.Options.GetCustomText(MessageType.mtSendDialog_Sent);
				default:
					return sendState.ToString();
			}
		}

		#region 'Constructor'

		/// <summary> Initializes a new Connection object. </summary>
		/// <param name="url">     
		///  The parameter URL format: [http|https://[username:password@]]hostname[:port][/webPage]
		/// </param>
		public HttpConnection(string url, string proxy, ExceptionData exceptData)
			: base(url, proxy)
		{
			ExceptData = exceptData;
		}

		#endregion

		#region 'state event'

		/// <summary>
		/// Both events stay empty until Customize subscribes a send dialog, so SetSendState can
		/// then be called safely with no listener.
		/// </summary>
		private event EventHandler<StatusChangedEventArgs> StatusChanged;
		private event EventHandler<ProgressBarEventArgs> DataSent;

		/// <summary> This method will raise the StatusChanged and DataSent events. </summary>
		public override void SetSendState(SendState sendState, int percent)
		{
			// Raises the status text event and then the progress event, each only if it has
			// subscribers.
			if (null != StatusChanged)
				StatusChanged(this, new StatusChangedEventArgs(SendStateToString(sendState)));
			if (null != DataSent)
				DataSent(this, new ProgressBarEventArgs(percent));
		}

		/// <summary>
		/// A null argument means no dialog, so nothing is subscribed; any object that is not a
		/// SendDialog throws InvalidCastException in the cast.
		/// </summary>
		public override void Customize(object data)
		{
			var dialog = (Dialogs.Send.SendDialog) data;
			if (dialog == null) // no send dialog is shown
				return;
			StatusChanged += dialog.onStatusChanged;
			DataSent += dialog.onDataSent;
		}

		#endregion
	}

	/// <summary>
	/// Sends one report through a tracker's web forms on a connection of type T.
	/// </summary>
	public class HttpFogBugzSendReport<T> : HttpSendReport<T> where T: HttpConnectionBase
	{
		public HttpFogBugzSendReport()
		{
		}
		public HttpFogBugzSendReport(object connectionData)
			: base(connectionData)
		{}

		/// <summary>
		/// Returns OK when the tracker accepted a new or updated case, InvalidLogin, InvalidSearch,
		/// InvalidInsert, InvalidModify or BugClosed at the step that failed, and UnknownError on
		/// any exception.
		/// </summary>
		public override SendResult PostBug(string version,
			string bugType,
			string bugText,
			string bugID,
			string baseUrl,
			string proxyUrl,
			string userName,
			string password,
			string projectName,
			string category,
			string assignTo,
			string attachedFile,
			Dictionary<string, string> customFields,
			ref HttpResponse response,
			ExceptionData exceptData)
		{
			// A null dictionary becomes empty so the ContainsKey checks below need no null checks.
			if (customFields == null)
				customFields = new Dictionary<string, string>();

			base.PostBug(version, bugType, bugText, bugID, baseUrl, proxyUrl, userName, password,
									projectName, category, assignTo, attachedFile, customFields, ref response, exceptData);

			// Disposing the connection at the end of the block runs Close.
			using (HttpConnectionBase http = CreateConnection(baseUrl, proxyUrl, exceptData))
			{
				SendResult sendResult;
				try
				{
					#region 'Login'

					http.SetSendState(SendState.Login, 0);

					http.SetRequest("default.asp", RequestMethod.Post);
					http.AddField("pre", "preLogon");
					http.AddField("sPerson", userName);
					http.AddField("sPassword", password);
					http.AddField("fRememberPassword", "0");

					// The trial ID is posted only when it is present and not empty.
					if (customFields.ContainsKey("FogBugzTrialID") && customFields["FogBugzTrialID"] != "")
						http.AddField("ID", customFields["FogBugzTrialID"]);

					// Login counts as successful when the reply page is default.asp and the page
					// lacks the wrong-credentials message.
					if (http.SendRequest(ref response, false)
						&& http.IsSuccessfulSend("default.asp", "", "incorrect password or username"))
					{
                        #endregion

                        #region 'Search'

                        http.SetSendState(SendState.Searching, 0);
                        http.SetRequest("default.asp", RequestMethod.Get);
                        http.AddField("pre", "preSearch");
                        http.AddField("pg", "pgList");
                        http.AddField("pgBack", "pgSearch");
                        http.AddField("search", "1");
                        http.AddField("bAlsoSearchClosedBugs", "ON");
                        // The search text is "bugType (bugID)", the same text that AddBugSummary
                        // puts into a new title, so later reports of the same error find the
                        // existing case.
                        http.AddSearchText("searchFor", version, bugType, bugID);

                        // The search succeeded when the reply is default.asp and still contains a
                        // "searchFor=" link.
                        if (http.SendRequest(ref response, false)
                            && http.IsSuccessfulSend("default.asp", "searchFor=", ""))
                        {
                            // With neither edit-case link on the results page no match exists, so
                            // a new case is created; otherwise the first match is modified.
                            if (http.IsSuccessfulSend("", "", "default.asp?pg=pgeditbug")
                                && http.IsSuccessfulSend("", "", "default.asp?pgx=EV&amp;ixBug="))
                            {
                                #region 'Add new bug'

                                string actionToken;

                                http.SetSendState(SendState.SelectProject, 0);

                                http.SetRequest("default.asp", RequestMethod.Get);
                                http.AddField("command", "new");
                                http.AddField("pg", "pgEditBug");

                                // This GET fetches the empty new-case form, whose hidden inputs
                                // and lists the Add* calls below copy.
                                if (http.SendRequest(ref response, false) && response.ReplyPage == "default.asp")
                                {
                                    int pos = 0;
                                    // The action token comes from the form page; without one the
                                    // submit URL omits it.
                                    actionToken = WebTools.GetTagValue(response.Html, "sActionToken=", new[]{"\""}, ref pos);
                                    if (actionToken != "")
                                        http.SetRequest("default.asp?pre=preSubmitBug&sActionToken=" + actionToken, RequestMethod.BinaryPost);
                                    else
                                        http.SetRequest("default.asp?pre=preSubmitBug", RequestMethod.BinaryPost);

                                    http.AddFieldValue("command");
                                    http.AddFieldValue("dtTimeStamp");
                                    http.AddFieldValue("ixBug");
                                    http.AddFieldValue("ixBugEventLatest");
                                    http.AddFieldValue("ixPersonLastOwner");
                                    http.AddFieldValue("ixDiscussTopic");
                                    http.AddFieldValue("ixScreenshot");
                                    http.AddFieldValue("sOriginalTitle");

                                    // The new title carries the occurrence count 1 that later
                                    // duplicates increase.
                                    http.AddBugSummary("sTitle", version, bugType, bugID);

                                    // Text from the EL_ReproduceText custom field, when present,
                                    // is appended to the report text under a separator.
                                    http.AddField("sEvent", http.AddOptionalField(customFields, bugText, "EL_ReproduceText"));
                                    http.AddFieldByListTitle("ixProject", projectName);
                                    // The area option title is expected in the form "project:
                                    // category".
                                    http.AddFieldByListTitle("ixArea", projectName + ": " + category);
                                    // With no assignee given, the list's default person is kept.
                                    if (assignTo == "")
                                        http.AddFieldByDefaultList("ixPersonAssignedTo");
                                    else
                                        http.AddFieldByListTitle("ixPersonAssignedTo", assignTo);
                                    http.AddFieldByDefaultList("ixCategory");
                                    http.AddFieldByDefaultList("ixFixFor");
                                    http.AddField("ixPriority", "1");
                                    http.AddFieldValue("sDueDate");
                                    http.AddFieldValue("sDueTime");
                                    http.AddField("hrsCurrEstNew", ""); // NO Data in this field, otherwise the bug is not created
                                    http.AddFieldValue("hrsElapsedNew");
                                    http.AddFieldValue("omitAtt");
                                    http.AddFieldValue("fIEFileBrowse");
                                    http.AddField("sVersion", version);
                                    http.AddFieldValue("sComputer");
                                    http.AddFieldValue("dblTimeStamp");
                                    // Runs after the form values so a custom field with the same
                                    // name overrides them.
                                    http.AddCustomFields(customFields);

                                    // The tracker expects nFileCount to match the number of
                                    // attached file parts, here one or zero.
                                    if (attachedFile != "")
                                    {
                                        http.Fields.Add("nFileCount", "1");
                                        http.Files.Add("File1", attachedFile);
                                    }
                                    else
                                        http.Fields.Add("nFileCount", "0");

                                    // Uploads with progress shown; the new case page is recognized
                                    // by its "command=resolve" link.
                                    if (http.SendRequest(ref response, true)
                                        && http.IsSuccessfulSend("default.asp", "command=resolve", ""))
                                        sendResult = SendResult.OK;
                                    else
                                        sendResult = SendResult.InvalidInsert;
                                }
                                else
                                    sendResult = SendResult.InvalidInsert;

                                #endregion
                            }
                            else
                            {
                                #region 'Modify bug'

                                string actionToken, caseTitle, caseID;

                                http.SetSendState(SendState.Modifying, 0);

                                caseTitle = WebTools.ParserHtml(response.Html, "<td style=\"white-space: nowrap\">", 5);
                                // The case number is taken with ParserHtml at the "ixBug=" marker
                                // on the search results page.
                                caseID = WebTools.ParserHtml(response.Html, "ixBug=", 1);

                                http.SetRequest("default.asp", RequestMethod.Get);
                                http.AddField("pg", "pgEditBug");
                                http.AddField("command", "edit");
                                http.AddField("ixBug", caseID);

                                // The edit page is accepted only when it has the OK button.
                                if (http.SendRequest(ref response, false)
                                    && http.IsSuccessfulSend("default.asp", "name=\"OK\"", ""))
                                {
                                    int pos = 0;
                                    actionToken = WebTools.GetTagValue(response.Html, "sActionToken=", new[] { "\"" }, ref pos);
                                    if (actionToken != "")
                                        http.SetRequest("default.asp?pre=preSubmitBug&sActionToken=" + actionToken, RequestMethod.BinaryPost);
                                    else
                                        http.SetRequest("default.asp?pre=preSubmitBug", RequestMethod.BinaryPost);

                                    // False means the title has no count or the count is already
                                    // at its maximum; the result is then OK and nothing is
                                    // submitted.
                                    if (http.GetBugCountField("sTitle"))
                                    {
                                        // A release-notes link on the edit page is taken to mean
                                        // the case is closed, so no update is sent.
                                        if (response.Html.ToLower().IndexOf("default.asp?pg=pgEditReleaseNotes".ToLower()) !=
                                            -1)
                                            sendResult = SendResult.BugClosed;
                                        else
                                        {
                                            // Repeated field names below are harmless because
                                            // AddField keeps only the last value.
                                            http.AddFieldValue("command");
                                            http.AddFieldValue("dtTimeStamp");
                                            http.AddField("ixBug", caseID);
                                            http.AddFieldValue("ixBugEventLatest");
                                            http.AddFieldValue("ixPersonLastOwner");
                                            http.AddFieldValue("ixDiscussTopic");
                                            http.AddFieldValue("ixScreenshot");
                                            http.AddFieldValue("sOriginalTitle");
                                            http.AddFieldValue("sEvent");
                                            http.AddFieldByDefaultList("ixProject");
                                            http.AddFieldByDefaultList("ixArea");
                                            http.AddFieldByDefaultList("ixPersonAssignedTo");
                                            http.AddFieldByDefaultList("ixCategory");
                                            http.AddFieldByDefaultList("ixFixFor");
                                            http.AddFieldByDefaultList("ixPriority");
                                            http.AddFieldValue("sDueDate");
                                            http.AddFieldValue("sDueTime");
                                            http.AddFieldValue("hrsCurrEstNew");
                                            http.AddFieldValue("hrsElapsedNew");
                                            http.AddFieldValue("dblTimeStamp");
                                            http.AddFieldValue("fIEFileBrowse");
                                            http.AddFieldValue("hrsCurrEstNew");
                                            http.AddFieldValue("idSubscriptionState");
                                            http.AddFieldValue("ixDiscussTopic");
                                            http.AddFieldValue("ixPersonLastOwner");
                                            http.AddFieldValue("nFileCount");
                                            http.AddFieldValue("omitAtt");
                                            http.AddFieldValue("sComputer");
                                            http.AddFieldByTextArea("sEvent");
                                            http.AddFieldValue("sOriginalTitle");
                                            http.AddField("sVersion", version);
                                            http.AddCustomFields(customFields);

                                            // Same success test as for a new case: the reply page
                                            // must contain "command=resolve".
                                            if (http.SendRequest(ref response, true)
                                                && http.IsSuccessfulSend("default.asp", "command=resolve", ""))
                                                sendResult = SendResult.OK;
                                            else
                                                sendResult = SendResult.InvalidModify;
                                        }
                                    }
                                    else
                                        sendResult = SendResult.OK;
                                }
                                else
                                    sendResult = SendResult.InvalidModify;

                                #endregion
                            }
                        }
                        else
                            sendResult = SendResult.InvalidSearch;
                    }
					else
						sendResult = SendResult.InvalidLogin;
				}
				catch
				{
					// Any exception in the steps above, including a failed cast or a duplicate
					// Fields.Add, ends as UnknownError.
					sendResult = SendResult.UnknownError;
				}

				// On any non-OK result the last server page is saved and opened, so the user can
				// see it.
				if (sendResult != SendResult.OK)
					http.OpenResponseHtmlPage();
				return sendResult;
	 		}
		}
	}

	#endregion
}
