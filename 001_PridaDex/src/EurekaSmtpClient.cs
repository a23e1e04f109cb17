namespace PridaDex
{
  using System;

  /// <summary>
  /// Provides methods for sending Smtp commands
  /// and for receiving responses from an Smtp server.
  /// </summary>
  /// <seealso href="http://www.ietf.org/rfc/rfc2821.txt">RFC 2821 - Simple Mail Transfer Protocol</seealso>
  public class EurekaSmtpClient : EurekaClientSocket
  {
    /// <summary>
    /// Creates new instance of the <see cref="EurekaSmtpClient"/> class.
    /// </summary>
    /// <param name="host">The name of the server hosting the Smtp service.</param>
    /// <param name="port">The server port to receive Smtp requests on.</param>
    /// <param name="timeout">Socket receive timeout time in millisec</param>
    /// <param name="proxy">Socket used to reach the server, directly or through a proxy</param>
    /// <exception cref="ArgumentNullException">
    /// If <paramref name="host"/> or <paramref name="proxy"/> is <see langword="null"/>.
    /// </exception>
    /// <exception cref="ArgumentException">
    /// If <paramref name="port"/> is less than 1.
    /// </exception>
    public EurekaSmtpClient(string host, int port, int timeout, ProxySocket proxy)
      : base(host, port, true, timeout, proxy) { }

    /// <summary>
    /// Open the socket connection.
    /// </summary>
    public override void Open()
    {
      base.Open();

      // The server greeting must carry code 220. Otherwise the whole log, greeting included, is
      // reported.
      if (!GetText(220)) // 220: service ready
        ProcessError(Log, null);
    }

    /// <summary>
    /// Hanle the last server response.
    /// </summary>
    /// <param name="codes">The expected response codes.</param>
    /// <returns><see langword="true"/> if the response code is one of <paramref name="codes"/>.</returns>
    public bool GetText(params int[] codes)
    {
      string text = ReceiveFullText();
      // Only the first three characters are parsed, so a multi-line reply such as "250-SIZE"
      // yields 250. A reply shorter than three characters or not starting with a digit counts as
      // unexpected.
      if (text.Length >= 3 && char.IsDigit(text[0]))
      {
        int code = int.Parse(text.Substring(0, 3));
        // True when any expected code matches. With no codes given, the result is always false.
        return !Array.TrueForAll(codes, x => (x != code));
      }
      return false;
    }

    /// <summary>
    /// Sends Smtp command to remote server
    /// and handle the server response.
    /// </summary>
    /// <param name="command">The command to send.</param>
    /// <param name="codes">The expected response codes.</param>
    /// <returns><see langword="true"/> if the command was sent and the response was expected.</returns>
    public bool SendCommand(string command, params int[] codes)
    {
      if (command == "") return false;

      // Verify and ready commands
      if (!command.EndsWith("\r\n")) command += "\r\n";

      // One byte per character, so a complete send returns exactly command.Length.
      if (SendText(command) != command.Length)  //Send the command to server
      {
        ProcessError(Log, null);
        return false;
      }

      // The command is added after sending, so the log keeps the dialogue order: reply, command,
      // next reply.
      Log += command;

      if (!GetText(codes)) //If the response to the command wasn't recognized
      {
        ProcessError(Log, null);
        return false;
      }

      return true;
    }

    /// <summary>
    /// Sends STARTTLS command to remote server
    /// for convert the session to the TLS dialog.
    /// </summary>
    public bool SendStartTlsCommand()
    {
      // The handshake starts only after the server answers 220 to STARTTLS.
      if (!SendCommand("STARTTLS", 220)) return false;

      try
      {
        // Now, we are expecting that the remote host will negotiate
        // the terms and condition of the connection. And start TLS handeshake.
        // When the handshake will be complited (success or fail) we set
        // the socket to this internal tunneled object.
        StartTls();
        return true;
      }
      catch (Exception ex)
      {
        // A failed handshake is reported through ProcessError. The method returns false only when
        // errors are quiet.
        Log += string.Format("Error while TSL shandshake: {0}", ex.Message);
        ProcessError(Log, null);
        return false;
      }
    }
  }
}
