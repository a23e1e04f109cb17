/*
 * Drives whole e-mail reports through ExceptionHandler.HandleException and checks what a per-test
 * SMTP server process stored as .eml files in a fresh temp folder. The constructor resets the
 * process-wide options and records failure events. Each test then picks a send mode with Use and
 * raises a report with Report, which runs the handler while a background thread reads and answers
 * every message box. CheckMail unpacks the single stored mail down to the log inside its zip. Two
 * tests call the SMTP client and the MX answer parser directly, and Dispose resets the shared
 * options for whatever test runs next.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text.RegularExpressions;
using System.Threading;
using System.Windows.Forms;
using ICSharpCode.SharpZipLib.Zip;
using PridaDex;
using Xunit;

/// <summary>
/// E-mail reports (P5) through ExceptionHandler.HandleException with the options a host sets, against
/// the SMTP stand-in (stubs/smtp, Debian's python3-aiosmtpd), dnsmasq for MX, and the mail-client
/// stand-in (stubs/mail-client/xdg-open).
/// </summary>
public class EmailTests : IDisposable
{
    /// <summary>
    /// Base directory that the stubs/... paths of the helper scripts and certificates are built
    /// from.
    /// </summary>
    static readonly string Root = StandIns.Root;
    /// <summary>
    /// Each test instance gets its own folder, so the .eml files and the resolv.conf of one test
    /// never mix with another's; Dispose deletes it recursively.
    /// </summary>
    readonly string store = Path.Combine(Path.GetTempPath(), "mails-" + Guid.NewGuid().ToString("N"));
    readonly StandIns standIns = new StandIns();
    /// <summary>
    /// Filled by ExceptionErrorNotify; the failure tests expect exactly one atSendingEmail entry,
    /// and the mailto test expects none.
    /// </summary>
    readonly List<EurekaActionType> failures = new List<EurekaActionType>();
    readonly NorteRen host = new NorteRen();
    /// <summary>
    /// Every access reaches the one process-wide options object, so each setting made here changes
    /// state shared with all other tests.
    /// </summary>
    static NorteRenOptions Options => ExceptionHandler.CurrentNorteRenOptions;

    public EmailTests()
    {
        // Only records the action; retry is never set, so the handler's own default decides
        // whether to resend.
        host.ExceptionErrorNotify += (Exception e, NorteRenOptions o, EurekaActionType a, ref bool retry) => failures.Add(a);
        Directory.CreateDirectory(store);
        // Assigning a default object first wipes whatever an earlier test left behind, before the
        // e-mail settings are laid on top.
        Options.Assign(new NorteRenOptions(""));
        Options.ExceptionDialogType = ExceptionDialogType.edtNone;
        // Zero clears every send flag; WrongPasswordEndsAsAFailedSend turns the success/failure
        // message back on afterwards.
        Options.CommonSendOptions = 0;
        Options.AppendLogs = true;
        Options.SMTPFrom = "app@pridadex.test";
        Options.EMailAddresses = "dev@pridadex.test";
        // %_ExceptMsg% takes the exception message, so Report("disk on fire") yields the subject
        // "Crash: disk on fire" that CheckMail matches.
        Options.EMailSubject = "Crash: %_ExceptMsg%";
        // %_LineBreak% becomes a line break: the SMTP body starts "Module
        // PridaDex.Tests.dll\r\nSteps: none", while the mailto body uses a bare "\n".
        Options.EMailMessage = "Module %_ExceptModuleName%%_LineBreak%Steps: none";
    }

    public void Dispose()
    {
        // Resets the shared options so the next test starts from defaults.
        Options.Assign(new NorteRenOptions(""));
        host.Dispose();
        standIns.Dispose();
        Directory.Delete(store, true);
    }

    [Fact]
    public void SmtpRelayWithAuthLoginDeliversTheReport()
    {
        // With no port given the server is started on a port chosen by Start, and the returned
        // port is the one the client must use; only this user and password are accepted.
        int port = StartSmtp("--user reporter --password s3cret");
        Use(EmailSendMode.esmSMTPClient, "127.0.0.1", port, "reporter", "s3cret");
        var boxes = Report("disk on fire");
        // Any message box here means the send went wrong, and its texts become the assertion
        // message.
        Assert.True(boxes.Count == 0, string.Join("\n", boxes));
        CheckMail("disk on fire");
    }

    [Fact]
    public void SmtpWithStartTlsDeliversTheReport()
    {
        // The same certificate and key files serve the SMTP server's STARTTLS.
        string cert = Root + "/stubs/upload-site/cert/";
        int port = StartSmtp($"--user reporter --password s3cret --cert {cert}cert.pem --key {cert}key.pem");
        // The stand-in takes MAIL only after STARTTLS; the certificate names localhost.
        Use(EmailSendMode.esmSMTPSSLClient, "localhost", port, "reporter", "s3cret");
        var boxes = Report("tls on fire");
        Assert.True(boxes.Count == 0, string.Join("\n", boxes));
        CheckMail("tls on fire");
    }

    [Fact]
    public void DirectDeliveryAsksTheMxOfTheDomainAndDeliversOnPort25()
    {
        // dnsmasq on 127.0.0.1:53 (UDP, and TCP, which tells that it is up) knows MX pridadex.test ->
        // mx.pridadex.test -> 127.0.0.1.
        // An IPv6 server listed first cannot be asked from the IPv4 socket; the next one is.
        string resolv = store + "/resolv.conf";
        File.WriteAllText(resolv, "nameserver ::1\nnameserver 127.0.0.1\n");
        // Port 53 is passed so the resolver answers at the address that the written resolv.conf
        // names second.
        standIns.Start("/usr/sbin/dnsmasq", "-k -C /dev/null --no-resolv --no-hosts -u root --bind-interfaces --listen-address=127.0.0.1 " +
            "--mx-host=pridadex.test,mx.pridadex.test,10 --host-record=mx.pridadex.test,127.0.0.1", 53);
        // Direct delivery connects to the MX host on port 25, so the server must listen there
        // rather than on a free port.
        StartSmtp("", 25);
        // Host, port and credentials fall back to Use's defaults; with an empty host the MX lookup
        // has to find the server.
        Use(EmailSendMode.esmSMTPServer);
        // Written on the worker thread and read only after Join, which orders those writes before
        // the asserts.
        List<string> boxes = null;
        Exception error = null;
        // The report runs on a thread of its own mount namespace, where /etc/resolv.conf (which
        // Mono reads for NetworkInterface's DnsAddresses and glibc for host names) names 127.0.0.1.
        var t = new Thread(() =>
        {
            try
            {
                // unshare acts on the calling thread only, which is why the whole report runs on
                // this new thread; making "/" recursively private keeps the bind mount from
                // reaching the rest of the system.
                if (unshare(0x20000) != 0 || mount("none", "/", null, (IntPtr)0x44000, IntPtr.Zero) != 0 || // CLONE_NEWNS; MS_REC|MS_PRIVATE
                    mount(resolv, "/etc/resolv.conf", null, (IntPtr)0x1000, IntPtr.Zero) != 0)            // MS_BIND
                    throw new InvalidOperationException("mount namespace: errno " + Marshal.GetLastWin32Error());
                // Confirms that the bind mount took effect before the report relies on it.
                Assert.Equal("nameserver ::1\nnameserver 127.0.0.1\n", File.ReadAllText("/etc/resolv.conf"));
                boxes = Report("mx on fire");
            }
            catch (Exception e) { error = e; }
        });
        t.Start();
        // An exception on the thread would not fail the test by itself, so it is carried out
        // through error and checked after Join.
        t.Join();
        Assert.Null(error);
        Assert.True(boxes.Count == 0, string.Join("\n", boxes));
        CheckMail("mx on fire");
    }

    [Fact]
    public void EmailClientModeFallsBackFromMapiToMailto()
    {
        // PATH is saved so the finally block restores it even if the report throws.
        string outbox = store + "/mailto.txt", path = Environment.GetEnvironmentVariable("PATH");
        Environment.SetEnvironmentVariable("MAILTO_OUTBOX", outbox);
        // Prepending puts the xdg-open script of stubs/mail-client ahead of any other, and the URI
        // it is given is read back from MAILTO_OUTBOX.
        Environment.SetEnvironmentVariable("PATH", Root + "/stubs/mail-client:" + path);
        Use(EmailSendMode.esmEmailClient);
        List<string> boxes;
        try { boxes = Report("client on fire"); }
        finally { Environment.SetEnvironmentVariable("PATH", path); }
        // There is no mapi32.dll here: the debug build says why MAPI failed, then mailto: is opened.
        Assert.Contains("mapi32", boxes.Single());
        // Exactly one URI must have been opened.
        string uri = File.ReadAllLines(outbox).Single();
        Assert.StartsWith("mailto:dev@pridadex.test?Subject=", uri);
        // ParseQueryString drops the leading '?' and decodes the percent-encoded Subject and Body
        // values.
        var fields = System.Web.HttpUtility.ParseQueryString(uri.Substring(uri.IndexOf('?')));
        Assert.Equal("Crash: client on fire", fields["Subject"]);
        // Lines in the mailto body end in a bare "\n", unlike the "\r\n" of the SMTP body checked
        // in CheckMail.
        Assert.StartsWith("Module PridaDex.Tests.dll\nSteps: none\n\n", fields["Body"]);
        Assert.Contains("client on fire", fields["Body"]);
        // Falling back from MAPI to mailto: is not reported as a failed send.
        Assert.Empty(failures);
    }

    [Fact]
    public void WrongPasswordEndsAsAFailedSend()
    {
        int port = StartSmtp("--user reporter --password s3cret");
        Use(EmailSendMode.esmSMTPClient, "127.0.0.1", port, "reporter", "wrong");
        // Set after Use so that a failed send also shows the custom failure text, as the second
        // box.
        Options.CommonSendOptions = CommonSendOptions.sndShowSuccessFailureMsg;
        var boxes = Report("auth on fire");
        // The debug build shows the SMTP dialogue up to the refusal, then the failure message.
        Assert.Contains("\r\n535 ", boxes[0]);
        Assert.Equal(Options.GetCustomText(MessageType.mtSend_FailureMsg), boxes[1]);
        Assert.Equal(EurekaActionType.atSendingEmail, failures.Single());
        // No .eml was stored, so the server never accepted the message.
        Assert.Empty(Directory.GetFiles(store));
    }

    [Fact]
    public void RefusedRecipientEndsAsAFailedSend()
    {
        // The server refuses any recipient that matches the pattern ^nobody@.
        int port = StartSmtp("--refuse ^nobody@");
        Use(EmailSendMode.esmSMTPClient, "127.0.0.1", port);
        Options.EMailAddresses = "nobody@pridadex.test";
        var boxes = Report("rcpt on fire");
        // Single: without sndShowSuccessFailureMsg only the box with the dialogue appears.
        Assert.Contains("RCPT TO:<nobody@pridadex.test>\r\n550 ", boxes.Single());
        Assert.Equal(EurekaActionType.atSendingEmail, failures.Single());
        Assert.Empty(Directory.GetFiles(store));
    }

    [Fact]
    public void SmtpClientChecksReplyCodes()
    {
        int port = StartSmtp("");
        // The client is used directly here, outside the report path, with no proxy.
        using (var client = new EurekaSmtpClient("127.0.0.1", port, 5000, new NoProxySocket()))
        {
            client.Open();                                          // 220 greeting
            Assert.True(client.SendCommand("EHLO test", 250));      // multi-line 250- reply
            Assert.True(client.SendCommand("NOOP", 354, 250));      // one of several codes
            // Without QuietErrors a reply code that is not expected throws, and the message
            // carries the dialogue so far.
            var e = Assert.Throws<EurekaSocketException>(() => client.SendCommand("RCPT TO:<a@pridadex.test>", 250));
            Assert.Contains("\r\n503 ", e.Message);                   // no MAIL FROM yet: the log is reported
            // With QuietErrors set, the same kind of mismatch returns false instead of throwing.
            client.QuietErrors = true;
            Assert.False(client.SendCommand("DATA", 354));
            Assert.False(client.SendCommand("", 250));
        }
        // Quiet, with nothing listening: the client stays unconnected and a command fails at once.
        using (var client = new EurekaSmtpClient("127.0.0.1", StandIns.FreePort(), 5000, new NoProxySocket()) { QuietErrors = true })
        {
            // Open does not throw even though no server listens on the port.
            client.Open();
            // Runs on a task so that a hanging send fails the Wait check instead of blocking the
            // test.
            var send = System.Threading.Tasks.Task.Run(() => client.SendCommand("NOOP", 250));
            Assert.True(send.Wait(5000), "the send ends");
            Assert.False(send.Result);
        }
    }

    [Fact]
    public void MxAnswerIsParsedWithCompressionAndSortedByPreference()
    {
        // A DNS answer is built by hand, so the parser meets name compression without a server.
        var answer = new List<byte> { 0x12, 0x34, 0x81, 0x80, 0, 1, 0, 2, 0, 0, 0, 0 };
        answer.AddRange(new byte[] { 8 }.Concat(System.Text.Encoding.ASCII.GetBytes("pridadex")).Concat(new byte[] { 4, (byte)'t', (byte)'e', (byte)'s', (byte)'t', 0, 0, 15, 0, 1 }));
        // pridadex.test MX 20 backup.<pointer to the question> and MX 10 mx.<pointer>
        answer.AddRange(new byte[] { 0xC0, 12, 0, 15, 0, 1, 0, 0, 1, 0, 0, 11, 0, 20, 6, (byte)'b', (byte)'a', (byte)'c', (byte)'k', (byte)'u', (byte)'p', 0xC0, 12 });
        answer.AddRange(new byte[] { 0xC0, 12, 0, 15, 0, 1, 0, 0, 1, 0, 0, 7, 0, 10, 2, (byte)'m', (byte)'x', 0xC0, 12 });
        // GetMXRecords is private, so it is reached through reflection and called on a new
        // instance.
        var parse = typeof(MailServerNameResolver).GetMethod("GetMXRecords", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance);
        // Pads the answer with zeros to 512 bytes, the size the parser is handed.
        byte[] response = answer.Concat(new byte[512 - answer.Count]).ToArray();
        // The order follows the preferences (10 before 20), not the order of the records, and each
        // compressed suffix is expanded into the full name.
        Assert.Equal(new[] { "mx.pridadex.test", "backup.pridadex.test" }, parse.Invoke(new MailServerNameResolver(), new object[] { response }));
        response[answer.Count - 1] = 200;                           // a pointer forward is refused
        // Reflection wraps whatever the method throws, so the real exception is checked as the
        // inner one.
        var e = Assert.Throws<System.Reflection.TargetInvocationException>(() => parse.Invoke(new MailServerNameResolver(), new object[] { response }));
        Assert.IsType<InvalidDataException>(e.InnerException);
    }

    /// <summary>
    /// SetLastError lets Marshal.GetLastWin32Error report errno when unshare or mount returns
    /// nonzero.
    /// </summary>
    [DllImport("libc", SetLastError = true)]
    static extern int unshare(int flags);

    [DllImport("libc", SetLastError = true)]
    static extern int mount(string source, string target, string type, IntPtr flags, IntPtr data);

    // ---- helpers ----

    int StartSmtp(string args, int port = 0) =>
        standIns.Start("/usr/bin/python3", $"\"{Root}/stubs/smtp/server.py\" --port {{0}} --store \"{store}\" {args}", port);

    /// <summary>
    /// Writes one send mode and its SMTP settings into the shared options; the defaults give port
    /// 25 and an empty host and credentials.
    /// </summary>
    static void Use(EmailSendMode mode, string host = "", int port = 25, string user = "", string password = "")
    {
        Options.EMailSendMode = mode;
        Options.SMTPHost = host;
        Options.SMTPPort = (ushort)port;
        Options.SMTPUserID = user;
        Options.SMTPPassword = password;
    }

    /// <summary>Raises a report the way a host does; returns the texts of the message boxes it showed.</summary>
    static List<string> Report(string error)
    {
        // Filled only by the closer thread and returned only after Join.
        var texts = new List<string>();
        // A form is read and answered once, even if it is still open at the next 100 ms poll.
        var answered = new HashSet<Form>();
        // Set in finally, so the closer stops whether HandleException returns or throws.
        bool done = false;
        var closer = new Thread(() =>
        {
            for (; !done; Thread.Sleep(100))
                try
                {
                    // ToArray takes a snapshot of the open forms; a change during it throws
                    // InvalidOperationException, which is caught below and retried on the next
                    // poll.
                    foreach (var f in Application.OpenForms.Cast<Form>().ToArray())
                        if (f.GetType().Name == "MessageBoxForm" && f.IsHandleCreated && answered.Add(f))
                        {
                            // msgbox_text is a private field of the message box form, read through
                            // reflection.
                            texts.Add((string)f.GetType().GetField("msgbox_text", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance).GetValue(f));
                            // DialogResult is set through BeginInvoke, on the form's own UI
                            // thread, which ends the modal box and lets the handler go on.
                            f.BeginInvoke(new Action(() => f.DialogResult = DialogResult.OK));
                        }
                }
                catch (InvalidOperationException) { }   // the form list changed while it was read
        });
        closer.Start();
        // Runs on the calling thread, where each message box the handler shows blocks until the
        // closer answers it.
        try { ExceptionHandler.HandleException(new InvalidOperationException(error)); }
        finally { done = true; closer.Join(); }
        return texts;
    }

    /// <summary>Checks the one stored message: subject and body from the options, the log, the zip.</summary>
    void CheckMail(string error)
    {
        var files = Directory.GetFiles(store, "*.eml");
        Assert.Single(files);
        string mail = File.ReadAllText(files[0]);
        Assert.Matches("(?m)^Subject: Crash: " + error + "\r$", mail);
        Assert.Matches("(?m)^To: <dev@pridadex.test>\r$", mail);
        // Takes the first 7bit part, the plain-text body, up to the next MIME boundary starting
        // with "--=_".
        string body = Regex.Match(mail, "7bit\r\n\r\n(.*?)\r\n--=_", RegexOptions.Singleline).Groups[1].Value;
        Assert.StartsWith("Module PridaDex.Tests.dll\r\nSteps: none\r\n\r\n", body);
        Assert.Contains(error, body);
        // Captures the base64 lines of the BugReport.zip attachment with their line breaks;
        // Convert.FromBase64String skips that white space.
        var b64 = Regex.Match(mail, "filename=\"BugReport.zip\"\r\n\r\n([A-Za-z0-9+/=\r\n]+)").Groups[1].Value;
        using (var zip = new ZipFile(new MemoryStream(Convert.FromBase64String(b64))))
        {
            // The report log is the one entry whose name ends in .el.
            var log = zip.Cast<ZipEntry>().Single(e => e.Name.EndsWith(".el"));
            Assert.Contains(error, new StreamReader(zip.GetInputStream(log)).ReadToEnd());
        }
    }
}
