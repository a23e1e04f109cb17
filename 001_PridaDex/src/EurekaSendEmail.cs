namespace PridaDex
{
  using System;
  using System.Collections.Generic;

  // Sends report messages through the mail client (mailto),
  // MAPI or an SMTP server.
  public static class EurekaSendEmail
  {
    // Send message to client email server
    public static bool MailToSendMail(string mailToAddress, string subject, string messageText)
    {
      MailTo sender = new MailTo();
      return sender.SendMail(mailToAddress, subject, messageText);
    }

    // Send email using MAPI
    public static bool MapiSendMail(string mailTo, string subject,
      string body, string[] attachments,
      List<string> customAttachments, bool showSendDialog)
    {
      Mapi mapi = new Mapi();
      return mapi.SendMail(mailTo, subject,
        body, attachments, customAttachments, showSendDialog);
    }

    // Send email to client email server.
    public static bool SmtpSendMail(bool asServer, string loggedUser, string from, string host,
      int port, string userID, string password, string mailTo, string subject,
      string body, string[] attachments, List<string> customAttachments, bool useSsl,
      ref List<Exception> ExceptionQueue, ExceptionData exceptData)
    {
      // Null for the proxy and the sender makes the last overload use a direct NoProxySocket and a
      // new Smtp.
      return SmtpSendMail(asServer, loggedUser, from, host, port, userID, password, mailTo, subject,
        body, attachments, customAttachments, (ProxySocket)null, useSsl, (Smtp)null, exceptData);
    }

    // Send email to client SMTP server. If you can not use port 25 to
    // directly connect to a remote SMTP server, then you will probably
    // need to use a proxy server to relay your email.
    public static bool SmtpSendMail(bool asServer, string loggedUser, string from, string host,
      int port, string userID, string password, string mailTo, string subject,
      string body, string[] attachments, List<string> customAttachments,
      ProxySocket proxy, bool useSsl, ref List<Exception> ExceptionQueue,
      ExceptionData exceptData)
    {
      return SmtpSendMail(asServer, loggedUser, from, host, port, userID, password,
        mailTo, subject, body, attachments, customAttachments, proxy, useSsl,
        (Smtp)null, exceptData);
    }

    public static bool SmtpSendMail(bool asServer, string loggedUser, string from, string host,
      int port, string userID, string password, string mailTo, string subject,
      string body, string[] attachments, List<string> customAttachments,
      ProxySocket proxy, bool useSsl, Smtp sender, ExceptionData exceptData)
    {
      try
      {
        if (sender == null) sender = new Smtp();

        if (proxy == null)
        {
          // The NoProxySocket made here is disposed when SendMail returns. A proxy passed in by
          // the caller is not disposed here.
          using (ProxySocket noProxy = new NoProxySocket())
          {
            return sender.SendMail(asServer, loggedUser, from, host, port, userID, password,
              mailTo, subject, body, attachments, customAttachments, noProxy, useSsl, exceptData);
          }
        }
        else
        {
          return sender.SendMail(asServer, loggedUser, from, host, port, userID, password,
            mailTo, subject, body, attachments, customAttachments, proxy, useSsl, exceptData);
        }
      }
      catch
      {
        // Any exception, including EurekaSocketException from a socket that is not quiet, reaches
        // the caller only as false.
        return false;
      }
    }
  }
}
