namespace PridaDex
{
  using System;
  using System.Diagnostics;
  using System.Net.Mail;
  using System.Web;

  /// <summary>
  /// Support the email messages sending through email clients:
  /// Outlook Express, Mozilla Thunderbird, The Bat, etc.
  /// </summary>
  internal class MailTo
  {
    private static readonly Utility Utility = new Utility();

    /// <summary>
    /// Send email via MailTo command.
    /// </summary>
    /// <param name="mailToAddress">The address to whom the letter is sent.</param>
    /// <param name="subject">Letter subject.</param>
    /// <param name="messageText">Message text of e-mail body.</param>
    /// <returns>
    /// <see langword="true"/> if the letter was successfully sent;
    /// otherwise, <see langword="false"/>.
    /// </returns>
    public bool SendMail(string mailToAddress, string subject, string messageText)
    {
      if (mailToAddress == null) throw new ArgumentNullException("mailToAddress");

      try
      {
        MailAddress mailAddress = new MailAddress(mailToAddress);
        // The address is rebuilt as user@host. A display name, when present, is URL-encoded and
        // put before the address in angle brackets.
        if (string.IsNullOrEmpty(mailAddress.DisplayName))
          mailToAddress = string.Format("{0}@{1}", mailAddress.User, mailAddress.Host);
        else
          mailToAddress = string.Format("{0}<{1}@{2}>", HttpUtility.UrlEncode(mailAddress.DisplayName.Trim()), mailAddress.User, mailAddress.Host);
      }
      catch (Exception ex)
      {
        throw new ArgumentException("Invalid email address", ex);
      }

      // Environment variables in the subject and the body are expanded and then URL-encoded. The
      // address part is not encoded again.
      string sendData = string.Format(
        "mailto:{0}?Subject={1}&Body={2}",
        mailToAddress,
        HttpUtility.UrlEncode(Utility.ExpandEnvVars(subject)),
        HttpUtility.UrlEncode(Utility.ExpandEnvVars(messageText)));

      using (Process eMailProcess = new Process())
      {
        eMailProcess.StartInfo.WindowStyle = ProcessWindowStyle.Maximized;
        // The mailto URI is given as the file to start, so the shell opens it with the registered
        // mail client.
        eMailProcess.StartInfo.FileName = sendData;
        // Debian's Mono opens no URI itself (it fails with "file not found"); xdg-open passes it to
        // the desktop's mail client.
        if (Environment.OSVersion.Platform == PlatformID.Unix)
        {
          eMailProcess.StartInfo.FileName = "xdg-open";
          eMailProcess.StartInfo.Arguments = "\"" + sendData + "\"";
        }

        try
        {
          eMailProcess.Start();
        }
        catch
        {
          // Any failure to start the mail client is reported only as false.
          return false;
        }

        try
        {
          // This blocks until the started mail client exits.
          eMailProcess.WaitForExit();
          return true;
        }
        catch (Exception ex)
        {
          // InvalidOperationException arises when no process is tied to the start, as when an
          // already running client takes the message, and it counts as success.
          return (ex is InvalidOperationException);
        }
      }
    }
  }
}
