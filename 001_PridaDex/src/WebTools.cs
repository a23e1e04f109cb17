using System;
using System.Collections;
using System.Collections.Generic;
using System.Text;

using System.Net;
using System.IO;
using System.Net.NetworkInformation;
using System.Text.RegularExpressions;

namespace PridaDex {
	/// <summary>
/// Web connection tool.
/// </summary>
public class WebTools
{
    #region Constants
    /// <summary>
    /// shared identification for bug sender
    /// </summary>
    const string Sender = "NorteRen";

    /// <summary>
    /// max services of bug in failed occurrences
    /// </summary>
    public const int MaxBugOccurrences = 9999;

    #endregion Constants
    #region Variables


    /// <summary>
    /// request proxy generator
    /// </summary>
    static IWebProxy proxy = WebRequest.DefaultWebProxy;

    /// <summary>
    /// ftp: passive mode
    /// </summary>
    static bool passiveMode = false;

    /// <summary>
    /// values via web fields
    /// </summary>
    static readonly string[] htmlDelimiters = new string[] { " ", @">", @"/>" };
    /// <summary>
    /// random for boundary generation
    /// </summary>
    static readonly Random rng = new Random();

    #endregion Variables
    #region Class methods

    /// <summary>
    /// Set whether FTP uploads use passive mode.
    /// </summary>
    public static void SetFtpPassiveMode(bool passiveMode)
    {
        WebTools.passiveMode = passiveMode;
    }
    /// <summary>
    /// Set network proxy.
    /// </summary>
    public static void SetProxyServer(string server, int port)
    {
        // Credentials are carried over so changing the server does not drop a login set earlier
        // with SetProxyAuthenticationData.
        ICredentials cred = proxy.Credentials;
        proxy = new WebProxy(server, port);
        proxy.Credentials = cred;
    }

    /// <summary>
    /// Assign user name and password to be sent on request for proxy authentication.
    /// </summary>
    public static void SetProxyAuthenticationData(string userID, string password)
    {
        proxy.Credentials = new System.Net.NetworkCredential(userID, password);
    }

    /// <summary>
    /// Split url in: protocol, userID, password, address, pagePath and port elements.
    /// </summary>
    /// <param name="url">total url string</param>
    /// <param name="protocol">short name for internet protocol identification</param>
    /// <param name="userID">user name for online authentication</param>
    /// <param name="password">user password for online authentication</param>
    /// <param name="host">target addres</param>
    /// <param name="path">listing path</param>
    /// <param name="port">port number</param>
    public static bool ElaborateUrl(string url,
            ref string protocol,
            ref string userID,
            ref string password,
            ref string host,
            ref string path,
            ref int port
        )
    {
        if (url == null)
            return false;
        url = url.Trim();
        // A trailing slash guarantees the host is followed by "/", so the host search below always
        // finds an end.
        if (!url.EndsWith("/")) url += "/";
        // The protocol is the text before "://"; with no scheme, null is returned and "http" is
        // assumed.
        SearchWord("://", ref url, ref protocol);
        if (protocol == null)
        {
            protocol = "http";
        }
        else if (protocol.Length == 0 || Regex.IsMatch(protocol, "[^0-9a-zA-Z\\+\\-\\.]"))
        {
            return false;
        }

        string userInfo = null;
        // User data is the text before an "@" that comes before the first "/", split on ":" into
        // user and password; with no ":" the whole part is the user.
        if (url.IndexOf('@') < url.IndexOf('/')) SearchWord("@", ref url, ref userInfo);
        if (userInfo != null)
        {
            SearchWord(":", ref userInfo, ref userID);
            if (userID == null) userID = userInfo;
            else password = userInfo;
        }
        // The host runs up to the first "/" after the user part, for example "host:8080" from
        // "user@host:8080/path/".
        SearchWord("/", ref url, ref host);

        // assigns port and split it from path
        port = SearchPort(ref host);

        // The host may hold only letters, digits, dots and hyphens, must not start with a hyphen
        // and must not contain ".-".
        if (host == null || host.Length == 0 ||
            Regex.IsMatch(host, "[^0-9a-zA-Z\\-\\.]") ||
            host.StartsWith("-") ||
            Regex.IsMatch(host, @"(\.\-)")
        )
            return false;

        // The trailing slash added above is removed again, so "a/b/" gives path "a/b" and a bare
        // host gives "".
        path = url == "" ? "" : url.Substring(0, url.Length - 1);

        return true;
    }

    /// <summary>
    /// Insert user authentication and port indicator in an HTTP url.
    /// </summary>
    /// <param name="url">source original url</param>
    /// <param name="userID">authentication user name</param>
    /// <param name="password">authentication user password</param>
    /// <param name="port">http port number</param>
    /// <exception cref="System.ArgumentException"/>
    /// <exception cref="System.ArgumentException"/>
    public static void AddAuthenticationToUrl(ref string url, string userID, string password, int port)
    {
        if (port < 0)
            throw new ArgumentException("port should be positive value", "port");

        // A missing scheme is added only for parsing; the rebuilt url is left without one, as it
        // came in.
        bool hasProtocol = url.IndexOf("://") != -1;
        if (!hasProtocol)
            url = "http://" + url;

        string protocol = null;
        string parsedUserID = null;
        string parsedPassword = null;
        string parsedHost = null;
        string parsedPath = null;
        int parsedPort = 0;

        if (!ElaborateUrl(url, ref protocol, ref parsedUserID, ref parsedPassword, ref parsedHost, ref parsedPath, ref parsedPort))
            throw new ArgumentException("Invalid URL format", "url");

        // Example: "host/dir" with user "u", password "p" and port 8080 becomes
        // "u:p@host:8080/dir". Port 0 omits the port, and a null password gives "u@".
        url =
            (hasProtocol ? protocol + "://" : "") +
            (userID == null ? "" : (password == null ? (userID + "@") : (userID + ":" + password + "@"))) +
            parsedHost +
            (port == 0 ? "" : ":" + port) +
            (parsedPath == "" ? "" : "/" + parsedPath);
    }

    /// <summary>
    /// Check if a connection is available.
    /// </summary>
    public static bool CheckInternetConnection()
    {
        using (Ping pingSender = new Ping())
        {
            try
            {
                // Reachability is judged by one ping with a one second timeout; networks that
                // block ping report no connection.
                PingReply result = pingSender.Send("google.com", 1000);
                return result.Status == IPStatus.Success;
            }
            catch
            {
                return false;
            }
        }
    }

    /// <summary>
    /// Send local files to server as attachments.
    /// </summary>
    public static HttpStatusCode HttpUploadFiles(
        string host,
        string path,
        string userID,
        string password,
        int port,
        bool useHttps,
        List<string> localFiles,
        List<string> remoteFiles,
        Dictionary<string, string> webFields,
        InternetProgressFunction progressProc,
        ref string resultMsg
    )
    {
        try
        {
            //Create a boundary
            string boundary = GenerateMultipartBoundary();
            //Create the request_---
            Queue streamToSend = GenerateRequestBody(localFiles, remoteFiles, webFields, boundary);

            //Calculate the length of the body
            long length = 0;
            // The body is built fully in memory first so its exact length can be set as
            // ContentLength before writing.
            foreach (byte[] bytesToSend in streamToSend)
            {
                length += bytesToSend.Length;
            }

            if (progressProc != null)
                progressProc(ConnectionType.Connection, length, 0);

            //Create uri
            Uri baseUri = new Uri(string.Format("http{0}://{1}{2}", useHttps ? "s" : "", host, port == 0 ? "" : (":" + port)));
            Uri requestUri = new Uri(baseUri, path);
            // Create the request and set parameters
            HttpWebRequest request = (HttpWebRequest)HttpWebRequest.Create(requestUri);
            request.Method = "POST";
            request.UserAgent = WebTools.Sender;
            request.ContentLength = length;
            request.ContentType = "multipart/form-data; boundary=" + boundary;
            //Check if userID and password are not null
            if (userID != null &&
                password != null)
            {
                request.Credentials = new NetworkCredential(userID, password);
            }
            else
            {
                // Without both user and password, the current Windows account's credentials are
                // sent.
                request.Credentials = CredentialCache.DefaultCredentials;
            }

            // Write the stream
            if (length > 0)
            {
                using (Stream requestStream = request.GetRequestStream())
                //Write the body of the request
                foreach (byte[] buffer in streamToSend)
                {
                    requestStream.Write(buffer, 0, buffer.Length);
                }
            }

            // Process the reply
            string result = "";
            using (HttpWebResponse response = (HttpWebResponse)request.GetResponse())
            {
                // Any status other than 200 is returned with its description, even when the upload
                // itself succeeded.
                if (response.StatusCode != HttpStatusCode.OK)
                {
                    resultMsg = response.StatusDescription;
                    return response.StatusCode;
                }

                result = response.ResponseUri.ToString();

                using (System.IO.Stream stream = response.GetResponseStream())
                {
                    using (System.IO.StreamReader reader = new System.IO.StreamReader(stream))
                    {
                        System.IO.File.WriteAllText(Path.Combine(Path.GetTempPath(), "result.txt"), reader.ReadToEnd());
                    }
                }
            }

            Console.WriteLine(result);

            return HttpStatusCode.OK;
        }
        catch (Exception exc)
        {
            resultMsg = exc.Message;
            // Every exception, including network and file errors, is reported as NotImplemented
            // with the exception message.
            return HttpStatusCode.NotImplemented;
        }
    }

	#region FTP Methods

    /// <summary>
    /// Send local files to server as file attachments. Destination server should use FTP protocol.
    /// </summary>
    public static FtpStatusCode FtpUploadFiles(
        string host,
        string path,
        string userID,
        string password,
        int port,
        bool useHttps,
        List<string> localFiles,
        List<string> remoteFiles,
        Dictionary<string, string> webFields,
        InternetProgressFunction progressProc,
        ref string resultMsg
    )
    {
        try
        {
            // first, check files size to setup a global progress bar
            long length = 0;
            // Missing or empty local paths are left out of the total, but the upload loop below
            // still opens them and then throws.
            for (int k = 0; k < localFiles.Count; ++k)
                if (localFiles[k] != "" && File.Exists(localFiles[k]))
                    length += new FileInfo(localFiles[k]).Length;

            if (progressProc != null)
                progressProc(ConnectionType.Connection, length, 0);

            Uri baseUri = new Uri(string.Format(@"ftp://{0}{1}", host, port > 0 ? (":" + port) : ""));
            // A trailing slash is needed so the file name is appended to the folder instead of
            // replacing its last part.
            Uri requestUri = new Uri(baseUri, path.EndsWith("/") ? path : path + "/");
            long uploadedData = 0;
            for (int k = 0; k < localFiles.Count; ++k)
            {
                // remoteFiles must have at least as many entries as localFiles, or the index
                // throws.
                Uri uri = new Uri(requestUri, Path.GetFileName(remoteFiles[k]));

                FtpWebRequest request = (FtpWebRequest)FtpWebRequest.Create(uri);
                request.Method = WebRequestMethods.Ftp.UploadFile;
                request.UseBinary = true;
                // The mode comes from SetFtpPassiveMode and is shared by all callers.
                request.UsePassive = passiveMode;
                // "guest request"
                if (userID != null && password != null)
                    request.Credentials = new NetworkCredential(userID, password);

                // flux reading
                request.ContentLength = new FileInfo(localFiles[k]).Length;
                byte[] buffer = new byte[1024];
                int bytesRead;
                using (Stream requestStream = request.GetRequestStream())
                {
                    if (progressProc != null)
                        progressProc(ConnectionType.Connected, length, 0);

                    using (Stream fileStream = new FileStream(localFiles[k], FileMode.Open, FileAccess.Read))
                    {
                        while ((bytesRead = fileStream.Read(buffer, 0, 1024)) > 0)
                        {
                            requestStream.Write(buffer, 0, bytesRead);
                            // uploadedData counts across all files, so progress runs against the
                            // grand total of all files.
                            uploadedData += bytesRead;

                            if (progressProc != null)
                                progressProc(ConnectionType.Sending, length, uploadedData);
                        }
                    }
                }

                using (FtpWebResponse response = (FtpWebResponse)request.GetResponse())
                {
                    // Both codes mean the file was stored; anything else stops the loop, leaving
                    // the remaining files unsent.
                    if (response.StatusCode != FtpStatusCode.ClosingData &&
                        response.StatusCode != FtpStatusCode.FileActionOK
                    )
                    {
                        resultMsg = response.StatusDescription;
                        return response.StatusCode;
                    }
                }
            }
            // CommandOK means every file was sent.
            return FtpStatusCode.CommandOK;
        }
        catch (Exception exc)
        {
            resultMsg = exc.Message;
            return FtpStatusCode.Undefined;
        }
    }
	#endregion FTP Methods


    /// <summary>
    /// Retrieves the contents of a web page.
    /// </summary>
    /// <param name="url">url to need</param>
    /// <param name="html">html to return value</param>
    /// <returns></returns>
    public static bool GetHtmlPage(string url, ref string html)
    {
        if (url == null)
            throw new ArgumentNullException("url");

        if (url.Trim().Length == 0)
            throw new ArgumentException("url should be nonempty string", "url");

        try
        {
            HttpWebRequest request = (HttpWebRequest)HttpWebRequest.Create(url);
            request.Method = "GET";
            request.UserAgent = WebTools.Sender;
            // The shared proxy set by SetProxyServer is used for every page fetch.
            request.Proxy = WebTools.proxy;
            using (System.Net.HttpWebResponse response = (HttpWebResponse)request.GetResponse())
            {
                using (Stream s = response.GetResponseStream())
                {
                    using (System.IO.StreamReader sr = new System.IO.StreamReader(s))
                    {
                        html = sr.ReadToEnd();
                    }
                }
            }
            return true;
        }
        catch
        {
            return false;
        }
    }


    #endregion Class methods
    #region Private
    #region WebTracker send methods
    /// <summary>
    /// Base method for sending reports, directly by HTTP protocol, to a repository using a specific tracker
    /// </summary>
    public static SendResult SendWebTrakerReport<T>(
        HttpSendReport<T> bugSender,
        string version,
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
        ExceptionData exceptData
        ) where T : HttpConnectionBase
    {
        return bugSender.PostBug(version, bugType, bugText, bugID, baseUrl, proxyUrl, userName, password,
            projectName, category, assignTo, attachedFile, customFields, ref response, exceptData);

    }

    #endregion WebTracker send methods


    #region HTTP functions

    /// <summary>
    /// Create a text word to generate a boundary.
    /// </summary>
    static string GenerateMultipartBoundary()
    {
        return string.Format("{0}{1:x4}{2:x4}{3:x4}",
            // There exists undocumented constant about the length of the
            // separator. The length of the separator string is restricted to 75,
            // or else the server fails to detect the end of a form properly.
            new string('-', 27),
            rng.Next(65535),
            rng.Next(65535),
            rng.Next(65535));
    }

    /// <summary>
    /// Generate the request body.
    /// </summary>
    /// <param name="localFiles">absolute path of files to upload</param>
    /// <param name="remoteFiles">list of file names associated to source files</param>
    /// <param name="webFields">name-value field pairs for web fields</param>
    /// <param name="boundary">boundary for multidata on local file</param>
    static Queue GenerateRequestBody(
        List<string> localFiles,
        List<string> remoteFiles,
        Dictionary<string, string> webFields,
        string boundary
    )
    {
        // Prepare name-value pairs
        ASCIIEncoding asciiEncoding = new ASCIIEncoding();
        UTF8Encoding utfEncoding = new UTF8Encoding();

        // To store the request infomation
        Queue ToSend = new Queue();
        //Prepare form-data
        if (webFields != null)
        {
            foreach (string name in webFields.Keys)
            {
                // Field names are ASCII encoded, while values are UTF-8 so non-ASCII text
                // survives.
                ToSend.Enqueue(asciiEncoding.GetBytes(string.Format("--{0}\r\nContent-Disposition: form-data; name=\"{1}\";\r\n\r\n",
                    boundary, name)));
                ToSend.Enqueue(utfEncoding.GetBytes(webFields[name]));
                ToSend.Enqueue(asciiEncoding.GetBytes("\r\n"));
            }
        }
        //Prepare file attachment-type
        if (localFiles != null && remoteFiles != null && localFiles.Count <= remoteFiles.Count)
        {
            for (int k = 0; k < localFiles.Count; ++k)
            {
                // Missing files are skipped silently, so a part number can be absent from the
                // sequence.
                if (localFiles[k] != "" && File.Exists(localFiles[k]))
                {
                    ToSend.Enqueue(asciiEncoding.GetBytes(
                        string.Format("--{0}\r\nContent-Disposition: form-data; name=\"el_upload_file_{1}\"; filename=\"",
                        boundary, k)
                    ));
                    ToSend.Enqueue(utfEncoding.GetBytes(Path.GetFileName(remoteFiles[k])));
                    ToSend.Enqueue(asciiEncoding.GetBytes("\";\r\nContent-Type: application/octet-stream\r\n\r\n"));
                    ToSend.Enqueue(File.ReadAllBytes(localFiles[k]));
                    ToSend.Enqueue(asciiEncoding.GetBytes("\r\n"));
                }
            }
        }
        // The closing boundary is always written, so an empty request still has a valid body.
        ToSend.Enqueue(asciiEncoding.GetBytes(string.Format("--{0}--\r\n", boundary)));

        return ToSend;
    }

    /// <summary>
    /// Search a key word and return consequently substring.
    /// </summary>
    /// <param name="word">key word</param>
    /// <param name="url">string to search</param>
    /// <param name="value">return value</param>
    private static void SearchWord(string word, ref string url, ref string value)
    {
        value = null;
        // Only the first occurrence splits; the text before it becomes value and is cut from url
        // together with the word.
        int start = url.IndexOf(word);
        if (start != -1)
        {
            value = url.Substring(0, start);
            url = url.Substring(start + word.Length);
        }
    }

    /// <summary>
    /// Search HTTP port section on HTTP URL.
    /// </summary>
    /// <param name="url">string to search</param>
    private static int SearchPort(ref string url)
    {
        string port = "";
        if (url != null)
        {
            // The port must be digits after the last colon at the end, for example "host:8080"
            // gives host "host" and port 8080.
            string[] splits = Regex.Split(url, @"(:\d+$)");
            if (splits.Length > 1)
            {
                url = splits[0];
                port = splits[1].Substring(1);
            }
        }

        if (port.Trim() == "")
            return 0;

        try
        {
            // Digits too large for an int cause a parse failure, and 0 is returned.
            return int.Parse(port);
        }
        catch
        {
            return 0;
        }
    }

    /// <summary>
    /// looking for delimiters of tags
    /// </summary>
    static bool IsEnd(string s, int position, string[] tagsEnd)
    {
        for (int i = 0; i < tagsEnd.Length; ++i)
        {
            // Delimiters that would run past the end are skipped, so no substring reaches out of
            // range.
            if (position + tagsEnd[i].Length > s.Length) continue;
            string value = s.Substring(position, tagsEnd[i].Length);
            if (tagsEnd[i] == value)
                return true;
        }

        return false;
    }

    /// <summary>
    /// convert all special characters in data. This is necessary
    /// to implement a client for HTML.
    /// </summary>
    /// <param name="html">html text</param>
    /// <returns>html string with special character converted</returns>
    private static string ConvertSpecialHtmlChars(string html)
    {
        return System.Web.HttpUtility.HtmlDecode(html);
    }

    /// <summary>
    /// return true if tagIn contained selected word
    /// </summary>
    static bool FindSelected(string tagIn)
    {
        tagIn = tagIn.ToLower();
        bool openDoubleQuot = false;
        bool openSingleQuot = false;
        // The loop stops 8 characters from the end so Substring never runs out of range.
        for (int i = 0; i + 7 < tagIn.Length; ++i)
        {
            if (!openSingleQuot)
            {
                if (tagIn[i] == '"')
                    openDoubleQuot = !openDoubleQuot;
            }

            if (!openDoubleQuot)
            {
                if (tagIn[i] == '\'')
                    openSingleQuot = !openSingleQuot;
            }

            // "selected" counts only outside quotes, so a quoted value or title containing that
            // word is ignored.
            if (!openDoubleQuot && !openSingleQuot)
                if (tagIn.Substring(i, 8) == "selected")
                    return true;
        }

        return false;
    }


    /// <summary>
    /// Retrieves the value of a specific tag within an html page
    /// </summary>
    /// <param name="data">html code source page</param>
    /// <param name="tagStart">text the value follows, matched ignoring case</param>
    /// <param name="tagsEnd">delimiters, any of which ends the value</param>
    /// <param name="index">where the search starts; moved to where the value ends when tagStart is found</param>
    internal static string GetTagValue(string data, string tagStart, string[] tagsEnd, ref int index)
    {
        System.Text.StringBuilder tagData = new System.Text.StringBuilder();
        bool insideTag = true;

        // The start tag is matched without regard to case; index is moved past it so repeated
        // calls walk through the page.
        int sectionStart = data.IndexOf(tagStart, index, StringComparison.CurrentCultureIgnoreCase);
        if (sectionStart == -1)
            return tagData.ToString();
        index = sectionStart + tagStart.Length;
        sectionStart = index;
        while (index < data.Length && !IsEnd(data, index, tagsEnd))
        {
            if (insideTag)
            {
                switch (data[index])
                {
                    case '"':
                        // Quoted text is skipped as a whole, so a delimiter inside quotes does not
                        // end the tag; an unclosed quote runs to the end.
                        if (index < data.Length)
                        {
                            int pos = data.IndexOf('"', index + 1);
                            index = (pos == -1) ? data.Length - 1 : pos;
                        }
                        break;
                    case '\'':
                        if (index < data.Length)
                        {
                            int pos = data.IndexOf('\'', index + 1);
                            index = (pos == -1) ? data.Length - 1 : pos;
                        }
                        break;
                    // After ">" the scan is outside the tag, and a delimiter there still ends the
                    // value, for example the inner text of an option.
                    case '>':
                        insideTag = false;
                        break;
                }

            }
            else
            {
                if (data[index] == '<')
                    insideTag = true;
            }
            index++;
        }

        tagData.Append(data.Substring(sectionStart, index - sectionStart));
        string temp = tagData.ToString();
        // Spaces around "=" are removed so later searches for "name=" and "value=" match "name =
        // x" too.
        temp = Regex.Replace(temp, "\\s*=\\s*", "=");

        // HTML entities are decoded, so the returned value holds the plain characters.
        return ConvertSpecialHtmlChars(temp);
    }

    /// <summary>
    /// remove apices
    /// </summary>
    /// <param name="s">string</param>
    /// <returns>string without apice</returns>
    internal static string PurgeQuotes(string s)
    {
        // At most one quote is removed from each end; a lone quote is removed once and gives "".
        int pstart = s.StartsWith("'") || s.StartsWith("\"") ? 1 : 0;
        int pend = s.Length > pstart && (s.EndsWith("'") || s.EndsWith("\"")) ? 1 : 0;
        return s.Substring(pstart, s.Length - pstart - pend);
    }


    /// <summary>
    /// Search a target value of a bug structure.
    /// </summary>
    /// <param name="html">source html</param>
    /// <param name="fieldName">field name</param>
    /// <param name="defaultValue">return default value found</param>
    ///<returns>true if search is succesfull</returns>
    internal static bool GetFieldValue(string html, string fieldName, out string value)
    {
        value = "";
        int index = 0;
        string tag;

        do
        {
            tag = GetTagValue(html, "<input ", new string[] { @">", @"/>" }, ref index);
            if (tag != "")
            {
                int valueIndex = 0;
                string name = PurgeQuotes(GetTagValue(tag, "name=", htmlDelimiters, ref valueIndex));
                valueIndex = 0;
                string defVal = PurgeQuotes(GetTagValue(tag, "value=", htmlDelimiters, ref valueIndex));

                // A field whose value is empty counts as not found, and the search goes on to the
                // next input.
                if (name == fieldName && defVal != "")
                {
                    value = defVal;
                    return true;
                }
            }
        }
        while (tag != "");

        return false;
    }

    /// <summary>
    /// Search a target value of a bug structure.
    /// </summary>
    /// <param name="html">source html</param>
    /// <param name="webField">field name</param>
    /// <param name="defaultValue">return default value found</param>
    ///<returns>true if search is succesfull</returns>
    internal static bool GetTextAreaValue(string html, string fieldName, out string value)
    {
        value = "";
        int index = 0;
        string tag;

        do
        {
            tag = GetTagValue(html, "<textarea ", new string[] { @"</textarea>", @"/>" }, ref index);
            if (tag != "")
            {
                int valueIndex = 0;
                string name = PurgeQuotes(GetTagValue(tag, "name=", htmlDelimiters, ref valueIndex));

                if (name == fieldName)
                {
                    valueIndex = tag.IndexOf('>');
                    if (valueIndex > 0)
                    {
                        // The text after the opening tag's ">" is the content, trimmed; the
                        // closing tag is not part of it.
                        value = tag.Substring(valueIndex + 1).Trim();
                        return true;
                    }
                }
            }
        }
        while (tag != "");

        return false;
    }

    /// <summary>
    /// Search default value of a list.
    /// </summary>
    /// <param name="html">source html</param>
    /// <param name="listName">combobox name to search</param>
    /// <param name="defaultValue">type of list value</param>
    ///<returns>true if search is succesfull</returns>
    internal static bool GetListDefault(string html, string listName, out string value)
    {
        value = "";
        int index = 0;
        string comboBoxValues;

        do
        {
            comboBoxValues = GetTagValue(html, "<select ", new string[] { @"/>", @"</select>" }, ref index);

            if (comboBoxValues != "")
            {
                int valueIndex = 0;

                string name = PurgeQuotes(GetTagValue(comboBoxValues, "name=", htmlDelimiters, ref valueIndex));
                if (name == listName)
                {
                    // Everything after the name is kept, so the option search starts inside the
                    // list.
                    comboBoxValues = comboBoxValues.Substring(valueIndex + 1);

                    // Returns true once the list is found, even when no option is selected and the
                    // value is "".
                    value = GetOptionsDefault(comboBoxValues);
                    return true;
                }
            }
        }
        while (comboBoxValues != "");

        return false;
    }

    /// <summary>
    /// Search list value of the target.
    /// </summary>
    /// <param name="html">source html</param>
    /// <param name="listName">combobox name to search</param>
    /// <param name="fieldTitle">title of the list options</param>
    /// <param name="value"></param>
    ///<returns>true if search is succesfull</returns>
    internal static bool GetListValue(string html, string listName, string fieldTitle, out string value)
    {
        value = "";
        int index = 0;
        string comboBoxValues;

        do
        {
            comboBoxValues = GetTagValue(html, "<select ", new string[] { @"/>", @"</select>" }, ref index);

            if (comboBoxValues != "")
            {
                int valueIndex = 0;

                string name = PurgeQuotes(GetTagValue(comboBoxValues, "name=", htmlDelimiters, ref valueIndex));
                if (name == listName)
                {
                    comboBoxValues = comboBoxValues.Substring(valueIndex + 1);

                    value = GetOptionsValue(comboBoxValues, fieldTitle);
                    return true;
                }
            }
        }
        while (comboBoxValues != "");

        return false;
    }

    /// <summary>
    /// Search 'value="
    /// return "" if not found
    /// </summary>
    internal static string GetOptionsDefault(string html)
    {
        //<option selected="selected" value="10">low</option>

        int index = 0;
        string option;

        do
        {
            option = GetTagValue(html, "<option ", new string[] { @"</option>" }, ref index);

            if (option != "")
            {
                if (FindSelected(option))
                {
                    int valueIndex = 0;
                    return PurgeQuotes(GetTagValue(option, "value=", htmlDelimiters, ref valueIndex));
                }
            }
        }
        while (option != "");

        return "";
    }

    /// <summary>
    /// Search 'value=" that correspond with tHtmlTarget.
    /// return "" if not found
    /// </summary>
    internal static string GetOptionsValue(string html, string fieldTitle)
    {
        int index = 0;
        string option;

        do
        {
            option = GetTagValue(html, "<option ", new string[] { @"/>", @"</option>" }, ref index);

            if (option != "")
            {
                int valueIndex = 0;

                string currOption;
                string value = PurgeQuotes(GetTagValue(option, "value=", htmlDelimiters, ref valueIndex));

                // A tag ending in ">" has no text after it and is skipped.
                if (!option.EndsWith(">"))
                {
                    valueIndex = option.IndexOf('>');

                    currOption = option.Substring(valueIndex + 1);
                    // trick for Mantis 1.2.x
                    currOption = Regex.Replace(currOption, @"&\S*", "").Trim();
                    if (currOption == fieldTitle)
                        return value;
                }
            }
        }
        while (option != "");

        return "";
    }


    /// <summary>
    /// Split a web page in directory, page and parameters.
    /// </summary>
    /// <param name="webPage">web page (or part of web page) to split</param>
    /// <param name="path">return value of path</param>
    /// <param name="page">return only web page name</param>
    /// <param name="parameters">return web parameters associate to page</param>
    internal static void ElaborateWebPage(string webPage, ref string path, ref string page, ref string parameters)
    {
        path = "";
        page = webPage;
        parameters = "";

        int pos;

        // search parameter limiter: '?'
        pos = page.IndexOf('?');
        // Parameters keep their leading "?", for example "dir/page.php?id=1" gives "dir/",
        // "page.php" and "?id=1".
        if (pos != -1)
        {
            // retrieve instructions
            parameters = page.Substring(pos);
            // remove instructions
            page = page.Substring(0, pos);
        }


        // search path
        pos = page.LastIndexOf('/');
        if (pos != -1)
        {
            path = page.Substring(0, pos + 1);
            page = page.Substring(pos + 1);
        }
    }

    /// <summary>
    /// Encode data to send with url.
    /// </summary>
    internal static string UrlEncode(string data)
    {
        return System.Web.HttpUtility.UrlEncode(data);
    }

    /// <summary>
    /// purge html from CR, LF, and tab chars.
    /// </summary>
    internal static void PurgeHtmlCode(ref string html)
    {
        // All control characters, including CR, LF and tab, become spaces, so the page length
        // stays the same.
        html = Regex.Replace(html, "[\x00-\x1f]", " ");
    }

    /// <summary>
    /// Create a backup copy to debug a software problem.
    /// </summary>
    internal static void SendToDebug(string s, string title)
    {
        File.WriteAllText(Path.Combine(Path.GetTempPath(), title + ".html"), s);
    }

    /// <summary>
    /// Search first occorrence of tag on html.
    /// </summary>
    /// <param name="html">source html</param>
    /// <param name="tag">tag to search</param>
    internal static string ParserHtml(string html, string tag, int num)
    {
        // Both texts are lowered, so the search ignores case and the returned value is in lower
        // case.
        tag = tag.ToLower();
        html = html.ToLower();

        int found = 0;
        int current = 0;

        while (found < num)
        {
            // num picks which occurrence is used; 1 means the first.
            found++;

            current = html.IndexOf(tag, current);
            if (current == -1)
            {
                break;
            }
            current += tag.Length;
        };

        // When the tag is missing current is -1 and "" is returned.
        if (current > -1)
        {
            html = html.Substring(current);
            // The value ends at the first space, quote, bracket, backslash or ampersand, for
            // example "0000975" from "bug_id=0000975\"".
            int result = html.IndexOfAny(new char[] { ' ', '\"', '\'', '<', '>', '\\', '&' });
            return result == -1 ? html : html.Substring(0, result);
        }
        return "";
    }
    #endregion Internal methods
    #endregion Private
}
}
