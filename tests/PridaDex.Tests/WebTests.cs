/*
 * Holds the web report tests and the helpers they share. WebReports puts fresh web settings into
 * the handler's current options, raises an exception through a NorteRen host and records each
 * status text its send dialog shows. StandIns starts helper processes on free ports, waits until
 * they accept connections and kills them on Dispose. Each test starts an upload or FTP server,
 * reports an error and checks that the stored zip holds the error's log.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using System.Windows.Forms;
using System.Xml.Linq;
using ICSharpCode.SharpZipLib.Zip;
using PridaDex;
using PridaDex.Dialogs.Send;
using Xunit;

/// <summary>HTTP, HTTPS and FTP reports (P6) as a host sets them, to stubs/web-report/upload.py and pyftpdlib.</summary>
public class WebTests : IDisposable
{
    readonly StandIns standIns = new StandIns();
    readonly string store = StandIns.NewFolder();

    public void Dispose()
    {
        // Every test shares the options, so sending is turned off again here.
        WebReports.Options.WebSendMode = WebSendMode.wsmNoSend;
        standIns.Dispose();
    }

    [Fact]
    public void HttpUploadPostsTheZipAndTheHostsFields() => Upload("http://127.0.0.1", "", "/reports/v2@team"); // "@" in the path is no user

    [Fact]
    public void HttpsUploadPostsTheZipOverTls() =>
        Upload("https://localhost", $"--cert {StandIns.Root}/stubs/upload-site/cert/cert.pem --key {StandIns.Root}/stubs/upload-site/cert/key.pem");

    void Upload(string site, string args, string path = "/reports/new")
    {
        int port = standIns.Python("upload.py", $"--store {store} {args}");
        // A site starting with https picks HTTPS mode, and the port is passed separately from the
        // URL.
        WebReports.Use(site.StartsWith("https") ? WebSendMode.wsmHTTPS : WebSendMode.wsmHTTP, site + path, port);
        var steps = WebReports.Report("disk on fire");
        var upload = StandIns.State($"{site}:{port}/").Element("upload");
        Assert.Equal(path, upload.Attribute("path").Value);
        Assert.Equal("ACME", upload.Elements("field").Single(f => f.Attribute("name").Value == "Customer").Value);
        // The upload script stores the first upload under folder 1 of the store.
        WebReports.CheckZip(File.ReadAllBytes(Path.Combine(store, "1", "BugReport.zip")), "disk on fire");
        // An HTTP upload shows only the connecting step.
        Assert.Equal(new[] { WebReports.Text(MessageType.mtSendDialog_Connecting) }, steps);
    }

    [Fact]
    public void FtpUploadStoresTheZipInActiveMode()
    {
        // The FTP server's root is the store, so the target folder "incoming" must exist before
        // the upload.
        Directory.CreateDirectory(Path.Combine(store, "incoming"));
        int port = standIns.Start("/usr/bin/python3", $"-m pyftpdlib -i 127.0.0.1 -p {{0}} -d {store} -w -u reporter -P s3cret");
        WebReports.Use(WebSendMode.wsmFTP, "ftp://127.0.0.1/incoming", port, "reporter", "s3cret");
        var steps = WebReports.Report("disk on fire");
        WebReports.CheckZip(File.ReadAllBytes(Path.Combine(store, "incoming", "BugReport.zip")), "disk on fire");
        Assert.Contains(WebReports.Text(MessageType.mtSendDialog_Sending), steps);
    }

    [Fact]
    public void PageScrapingReadsInputsListsAndTextAreas()
    {
        // The page has two inputs named id, the first hidden and empty, and "selected" once inside
        // a quoted title and once as a bare attribute. It also has an option title that starts
        // with an entity, a padded textarea, and an input whose value comes before its name.
        const string html = "<input type=\"hidden\" name=\"id\" value=\"\"><input name=\"id\" value=\"7\" />" +
            "<select name=\"st\"><option value=\"a\" title=\"selected\">A</option><option value=\"b\" selected>B</option></select>" +
            "<select name=\"who\"><option value=\"0\"></option><option value=\"3\">&nbsp;dev</option></select>" +
            "<textarea name=\"t\"> x &amp; y </textarea><input value=\"9\" name=\"v\">";
        Assert.True(WebTools.GetFieldValue(html, "id", out var id));
        Assert.Equal("7", id); // an input with an empty value counts as missing
        Assert.True(WebTools.GetListDefault(html, "st", out var st));
        Assert.Equal("b", st); // "selected" counts outside quotes only
        Assert.True(WebTools.GetListValue(html, "who", "dev", out var who));
        Assert.Equal("3", who); // entities are dropped from option titles
        Assert.True(WebTools.GetTextAreaValue(html, "t", out var t));
        Assert.Equal("x & y", t);
        Assert.True(WebTools.GetFieldValue(html, "v", out var v));
        Assert.Equal("9", v); // the value may come before the name
    }
}

/// <summary>Raises reports as a host does, with web options, and records the send dialog's steps.</summary>
static class WebReports
{
    public static NorteRenOptions Options => ExceptionHandler.CurrentNorteRenOptions;

    public static string Text(MessageType type) => Options.GetCustomText(type);

    /// <summary>Fresh options (with a log of their own) for a web report.</summary>
    public static void Use(WebSendMode mode, string url, int port = 0, string user = "", string password = "")
    {
        // Assign copies a fresh default set into the current options, so nothing an earlier test
        // set carries over.
        Options.Assign(new NorteRenOptions(""));
        Options.OutputPath = StandIns.NewFolder();
        // No exception dialog is shown, but the send dialog is, so its status texts can be
        // recorded.
        Options.ExceptionDialogType = ExceptionDialogType.edtNone;
        Options.CommonSendOptions = CommonSendOptions.sndShowSendDialog;
        Options.WebSendMode = mode;
        Options.WebURL = url;
        Options.WebPort = (ushort)port;
        Options.WebUserID = user;
        Options.WebPassword = password;
    }

    /// <summary>Reports the error, thrown here (one bug ID); returns the texts the send dialog showed.</summary>
    public static List<string> Report(string error)
    {
        var steps = new List<string>();
        var failures = new List<EurekaActionType>();
        SendDialog dialog = null;
        using (var host = new NorteRen())
        {
            // Adds the Customer field that the upload tests look for.
            host.CustomWebFieldsRequest += (e, o, fields) => fields["Customer"] = "ACME";
            // Every error notification is recorded, and any of them fails the report once the host
            // is disposed.
            host.ExceptionErrorNotify += (Exception e, NorteRenOptions o, EurekaActionType a, ref bool retry) => failures.Add(a);
            host.ExceptionActionNotify += (Exception e, NorteRenOptions o, EurekaActionType a, ref bool go) =>
            {
                if (a != EurekaActionType.atSendingWebMessage) return;
                // The dialog's thread lists it in OpenForms once it is shown.
                SpinWait.SpinUntil(() => { try { dialog = Application.OpenForms.OfType<SendDialog>().SingleOrDefault(); } catch (InvalidOperationException) { } return dialog != null; }, 5000);
                var status = dialog.Controls["Status"];
                // The handler is attached through Invoke on the dialog's own thread. From then on,
                // each change to the Status control's text is added to steps.
                dialog.Invoke(new Action(() => status.TextChanged += (s, ev) => steps.Add(status.Text)));
            };
            try { throw new InvalidOperationException(error); }
            catch (Exception e) { ExceptionHandler.HandleException(e); }
        }
        Assert.Empty(failures);
        // The dialog closes on its own thread, so the test waits up to 5 s for it to be disposed.
        Assert.True(SpinWait.SpinUntil(() => dialog.IsDisposed, 5000), "the send dialog closes");
        return steps;
    }

    /// <summary>The bytes are the report's zip, with the error's log.</summary>
    public static void CheckZip(byte[] data, string error)
    {
        using (var zip = new ZipFile(new MemoryStream(data)))
        {
            // The zip must hold exactly one .el entry, the log, and that entry must contain the
            // error message.
            var log = zip.Cast<ZipEntry>().Single(e => e.Name.EndsWith(".el"));
            Assert.Contains(error, new StreamReader(zip.GetInputStream(log)).ReadToEnd());
        }
    }
}

/// <summary>The stand-in processes a test starts, all ended with it.</summary>
sealed class StandIns : IDisposable
{
    public static readonly string Root = FindRoot();
    readonly List<Process> processes = new List<Process>();

    static string FindRoot()
    {
        // This walks up from the base directory until it finds a folder holding stubs. Trimming
        // the trailing slash makes GetDirectoryName go up a level instead of only dropping the
        // slash.
        var dir = AppDomain.CurrentDomain.BaseDirectory;
        while (!Directory.Exists(Path.Combine(dir, "stubs"))) dir = Path.GetDirectoryName(dir.TrimEnd('/'));
        return dir;
    }

    public static string NewFolder() => Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "web-" + Guid.NewGuid().ToString("N"))).FullName;

    public static int FreePort()
    {
        var free = new TcpListener(IPAddress.Loopback, 0);
        free.Start();
        int port = ((IPEndPoint)free.LocalEndpoint).Port;
        // The listener is stopped before the port is returned, so a child process can bind that
        // port.
        free.Stop();
        return port;
    }

    /// <summary>
    /// Starts the program with its arguments ({0}: the port, a free one when none is given) and
    /// waits until the port accepts. Each variable given is set, or removed when its value is null.
    /// </summary>
    public int Start(string file, string args, int port = 0, IDictionary<string, string> environment = null)
    {
        if (port == 0) port = FreePort();
        // The port replaces {0} in args, so any literal braces in args must be doubled; that is
        // why callers write {{0}} in interpolated strings.
        var start = new ProcessStartInfo(file, string.Format(args, port)) { UseShellExecute = false };
        foreach (var variable in environment ?? new Dictionary<string, string>())
            if (variable.Value == null) start.EnvironmentVariables.Remove(variable.Key);
            else start.EnvironmentVariables[variable.Key] = variable.Value;
        processes.Add(Process.Start(start));
        // Tries to connect to the port every 50 ms for up to 10 s. A successful connect returns
        // the port; a timeout throws with the command line.
        for (var sw = Stopwatch.StartNew(); sw.Elapsed.TotalSeconds < 10; Thread.Sleep(50))
            try { new TcpClient("127.0.0.1", port).Close(); return port; } catch (SocketException) { }
        throw new TimeoutException(file + " " + args);
    }

    /// <summary>
    /// Runs a script from stubs/web-report and passes the chosen port as --port.
    /// </summary>
    public int Python(string script, string args) => Start("/usr/bin/python3", $"{Root}/stubs/web-report/{script} --port {{0}} {args}");

    public static XElement State(string url)
    {
        // Each server answers url plus _state with an XML document of what it has stored.
        using (var client = new WebClient()) return XElement.Parse(client.DownloadString(url + "_state"));
    }

    public void Dispose()
    {
        // Kill throws InvalidOperationException for a process that has already exited, and that is
        // ignored. Each process is then waited for, so none outlives the test.
        foreach (var p in processes) { try { p.Kill(); } catch (InvalidOperationException) { } p.WaitForExit(); }
    }
}
