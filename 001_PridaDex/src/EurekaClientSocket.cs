namespace PridaDex
{
  using System;
  using System.Net;
  using System.Net.Sockets;
  using System.Text;
  using System.Threading;

  /// <summary>
  /// Provides plain socket access
  /// </summary>
  public class EurekaClientSocket : IDisposable
  {
    private readonly string host;
    private readonly int port = 0;
    private readonly int timeout;
    private IPAddress address;
    private bool connected = false;
                private string log = "";
    private bool quietErrors = false;

    /// <summary>
    /// Creates new instance with connection parameters setting.
    /// </summary>
    /// <param name="host">Remote host name</param>
    /// <param name="port">Remote host port</param>
    /// <param name="isTcp">Connect via TCP, otherwise - UDP protocol will be used</param>
    /// <param name="timeout">Socket receive timeout</param>
    /// <param name="proxy">Socket used to reach the remote host, directly or through a proxy</param>
    /// <exception cref="ArgumentNullException">
    /// If <paramref name="host"/> or <paramref name="proxy"/> is <see langword="null"/>.
    /// </exception>
    /// <exception cref="ArgumentException">
    /// If <paramref name="port"/> is less than 1.
    /// <para>or</para>
    /// If <paramref name="isTcp"/> is <see langword="false"/> and a proxy is used.
    /// </exception>
    public EurekaClientSocket(string host, int port, bool isTcp,
      int timeout, ProxySocket proxy)
    {
      // Both the socket and the host are required, and UDP is accepted only with a direct
      // NoProxySocket.
      if (proxy == null) throw new ArgumentNullException("proxy");
      if (host == null) throw new ArgumentNullException("host");
      if (!(proxy is NoProxySocket) && !isTcp)
        throw new ArgumentException("UDP proxy is not supported now");
      if (port <= 0) throw new ArgumentException("Invalid port value", "port");

      this.host = host;
      this.port = port;
      protocolType = isTcp ? ProtocolType.Tcp : ProtocolType.Udp;
      this.timeout = timeout;
      this.socket = proxy;
    }

    #region Adding support socket connection and errors events

    private ProxySocket socket;
    private ProtocolType protocolType = ProtocolType.Tcp;

    /// <summary>
    /// Occurs when an error occurred while socket communication.
    /// </summary>
    public EventHandler<SocketErrorEventArgs> ErrorHappened;

    /// <summary>
    /// Occurs when data transferring
    /// via socket and about the sending of data
    /// </summary>
    public EventHandler<ProgressBarEventArgs> DataSent;

    #endregion

    public bool QuietErrors
    {
      get { return quietErrors; }
      set { quietErrors = value; }
    }

                /// <summary>
                /// Log of the socket action for server error diagnostics.
                /// </summary>
                public string Log
                {
                    get { return log; }
                    protected set { log = value; }
                }

                /// <summary>
    /// Closes the socket if it was not closed yet, also after a failed Open.
    /// </summary>
    /// <filterpriority>2</filterpriority>
    public void Dispose()
    {
      if (socket != null) Close();
    }

    /// <summary>
    /// Open the socket connection.
    /// </summary>
    public virtual void Open()
    {
      // Calling Open again while connected changes nothing, so the current session and its log are
      // kept.
      if (connected) return;

      try
      {           
        address = LookupName(host);
        socket.Open(address, port);
      }
      catch (SocketException ex)
      {
        // ProcessError throws EurekaSocketException unless QuietErrors is set. In quiet mode the
        // instance stays unconnected.
        ProcessError("Connection error: \"{0}\"", ex.Message);
        return;
      }
      catch (ProxyException ex)
      {
        ProcessError("{0}", ex.Message);
        return;
      }

      connected = true;
                    // Each open starts the log again. Received text, and SMTP commands from
                    // EurekaSmtpClient, are added to it afterwards.
                    log = string.Format("Connected to {0} port {1}\r\n", address, port);
    }

    /// <summary>
    /// Closes the socket.
    /// </summary>
    public virtual void Close()
    {
      try
      {
        // Close the Socket connection and release all associated resources.
        socket.Dispose();
      }
      catch (SocketException ex)
      {
        ProcessError("Cannot close the socket: \"{0}\"", ex.Message);
      }
      // The ProxySocket is disposed here, so this instance no longer holds a socket after Close.
      socket = null;

      connected = false;
    }
    
    #region Sending of socket commands
    /// <summary>
    /// Send string to client.
    /// </summary>
    /// <param name="text">String data to write.</param>
    /// <returns>Number of sent bytes</returns>
    public int SendText(string text)
    {
      if (text == null) text = "";

      int offset = 0;
      int countSent = 0;
      // Progress is reported with zero first and then after each chunk. A 2500-character text that
      // goes out in full reports 0, 1024, 2048 and 2500.
      RaiseDataSentEvent(countSent, text.Length);
      //send data by 1K
      int chunkLength;
      do
      {
        chunkLength = Math.Min(text.Length - offset, 1024);
        if (chunkLength > 0)
        {
          // ASCII gives one byte per character, so the byte count equals the character count;
          // SendCommand compares the result with command.Length. Non-ASCII characters become '?'.
          byte[] buffer = Encoding.ASCII.GetBytes(text.Substring(offset, chunkLength));
          int sent = SendBuf(buffer, chunkLength);
          countSent += sent;
          // The offset moves on by the bytes actually sent, so whatever a partial send leaves goes
          // out on the next pass.
          offset += sent;
          RaiseDataSentEvent(countSent, text.Length);
          // Nothing sent (not connected, or a quiet send error): the rest cannot go out.
          if (sent == 0) break;
        }
      }
      while (chunkLength > 0);

      return countSent;
    }

    /// <summary>
    /// Reads all uncompleted command of server socket.
    /// </summary>
    /// <returns>The recieved text.</returns>
    public string GetFullText()
    {
      string text = "";
      // The timeout is in milliseconds. Polling every 1 ms stops at the first non-empty text, and
      // an empty string means the timeout ran out.
      long start = Environment.TickCount;
      do
      {
        text = ReceiveText();
        if (text == "") Thread.Sleep(1);
      }
      while (text == "" && Environment.TickCount - start < timeout);

      return text;
    }

    #endregion

    /// <summary>
    /// Reads all uncompleted command of server socket,
    /// Throws timeout exception on a timeout.
    /// </summary>
    /// <returns>The recieved text.</returns>
    public string ReceiveFullText()
    {
      string text = GetFullText();
      // Empty text means nothing arrived within the timeout.
      if (text == "") ProcessError("Socket timeout", null);
      return text;
    }

    /// <summary>
    /// Receives text from the socket.
    /// </summary>
    /// <returns>Readed data into <see cref="string"/>.</returns>
    public string ReceiveText()
    {
      int count;
      string text = "";
      do
      {
                      // A count of -1 only asks how many bytes are buffered and reads nothing.
                      count = ReceiveBuf(null, -1);
        if (count > 0)
        {
          byte[] buffer = new byte[count];
                          ReceiveBuf(buffer, count);
          string textpack = Encoding.ASCII.GetString(buffer);
          // Trailing NUL characters are trimmed before the text is added to the result and the
          // log.
          text += (textpack.TrimEnd('\x00'));
                          log += (textpack.TrimEnd('\x00'));

          // if there is something remained, read it for a few millisec
          long start = Environment.TickCount;
          // After each chunk this waits up to 1000 ms for more data, so a reply split across
          // packets comes back as one text. The outer loop ends only after a full second with
          // nothing available.
          do
          {
                          count = ReceiveBuf(null, -1);
            Thread.Sleep(1);
          }
          while (count == 0 && Environment.TickCount - start < 1000);
        }
      }
      while (count != 0);
      return text;
    }

    #region Class support

    /// <summary>
    /// Gets the ip-address of the specified remote host.
    /// </summary>
    /// <param name="name">The name of the remote host.
    /// This may be a string representing a DNS name
    /// or an IP address in dotted quad notation.</param>
    /// <returns>An <see cref="IPAddress"/> of the remote host.</returns>
    private IPAddress LookupName(string name)
    {
      // An IP literal is returned as it is. When a name has several addresses, only the first is
      // used.
      IPAddress[] addrList = Dns.GetHostAddresses(name);

      // return the first IPAddress
      if (addrList != null && addrList.Length > 0) return addrList[0];
      else return null;
    }

    /// <summary>
    /// Send data to remote host.
    /// </summary>
    /// <param name="buffer">Data to write.</param>
    /// <param name="count">Number of bytes to send.</param>
    /// <returns>Number of sent bytes, or 0 if not connected or sending failed.</returns>
    /// <exception cref="EurekaSocketException">
    /// if an error occurs when sending and errors are not quiet.
    /// </exception>
    protected int SendBuf(byte[] buffer, int count)
    {
      if (!connected) return 0;

      try
      {
        return socket.Send(buffer, count);
      }
      catch (SocketException ex)
      {
        // The connection is closed before the error is reported, so later sends and receives
        // return 0.
        Close();
        ProcessError("Error into \"send\": \"{0}\"", ex.Message);
      }
      return 0;
    }

    /// <summary>
    /// Processes the socket error.
    /// </summary>
    /// <param name="format">The string represented socket error. Can have replaceble string.</param>
    /// <param name="data">The server responsed data for replace in message.</param>
    /// <exception cref="EurekaSocketException">If this object is not set to
    /// quite errors mode.</exception>
    protected void ProcessError(string format, string data)
    {
                    string error = string.Format(format, data);
      // EurekaSmtpClient passes Log itself as the message, so the log is appended only when the
      // message does not already contain it.
      if (log.IndexOf(error) == -1) error += "\r\nSocket log:\r\n" + log;

      EventHandler<SocketErrorEventArgs> handler = ErrorHappened;
      // Handlers run before any throw, so they see the error in both quiet and non-quiet mode.
      if (handler != null) handler(this, new SocketErrorEventArgs(error));

      if (!quietErrors) throw new EurekaSocketException(error);
    }

    /// <summary>
    /// Receive buffer of data from server.
    /// </summary>
    /// <param name="buffer">Data to readed.</param>
    /// <param name="count">Size of the data, or -1 to get the number of available bytes.</param>
    /// <returns>Number of read bytes, or the number of available bytes if <paramref name="count"/> is -1.</returns>
    protected int ReceiveBuf(byte[] buffer, int count)
    {
      if (!connected) return 0;

      if (count == -1) return socket.Available;

      try
      {
        return socket.Receive(buffer, count);
      }
      catch (SocketException ex)
      {
        Close();
        ProcessError("Error into \"recv\": \"{0}\"", ex.Message);
      }          
      return 0;
    }

    /// <summary>
    /// Convert TCP connection into TLS.
    /// </summary>   
    protected void StartTls()
    {
      // The certificate is checked against the host name asked for, not its IP address.
      socket.CreateSslSession(host);
    }

    #endregion

    /// <summary>
    /// Raises the <see cref="DataSent" /> override.
    /// </summary>
    /// <param name="current">Current task progress value.</param>
    /// <param name="total">Limit total of task progress value.</param>
    /// <remarks>The raising of the event will
    /// invoke the event handler(s).</remarks>
    private void RaiseDataSentEvent(int current, int total)
    {
      EventHandler<ProgressBarEventArgs> handler = DataSent;
      // The handler is copied to a local, so an unsubscribe between the check and the call cannot
      // lead to a call on null.
      if (handler != null)
        handler(this, new ProgressBarEventArgs(current, total));
    }
  }
}
