/*
 * Files bug reports with the library's tracker senders against Python tracker scripts, and reads
 * each script's stored bugs back as XML through StandIns.State. FileThenCount runs a full report
 * twice through WebReports. It checks the filed summary, comment and zip, then checks that the
 * second, identical error only raises the count. The other tests call PostBug directly to check a
 * closed bug and rejected logins.
 */
using System;
using System.IO;
using System.Linq;
using PridaDex;
using Xunit;

/// <summary>Tracker reports (P6) to the stand-ins of stubs/web-report, one through tinyproxy.</summary>
public class TrackerTests : IDisposable
{
    /// <summary>
    /// Two tracker users and two projects; the Demo project has the categories General and UI,
    /// which the reports below pick.
    /// </summary>
    const string Accounts = "--user dev:s3cret --user qa:pw --project Other:Core --project Demo:General,UI";
    readonly StandIns standIns = new StandIns();
    /// <summary>
    /// The handler's shared current options. Dispose turns sending off again so that a later test's
    /// exceptions are not posted.
    /// </summary>
    static NorteRenOptions Options => WebReports.Options;

    public void Dispose()
    {
        Options.WebSendMode = WebSendMode.wsmNoSend;
        standIns.Dispose();
    }

    string Tracker(string script) => $"http://127.0.0.1:{standIns.Python(script, Accounts)}/tracker/";

    /// <summary>Two identical errors: the first files the bug with the zip, the second counts it.</summary>
    void FileThenCount(WebSendMode mode, string url, string stateUrl, string proxy = "", int proxyPort = 0)
    {
        WebReports.Use(mode, url);
        Options.TrakerUserID = "dev";
        Options.TrakerPassword = "s3cret";
        Options.TrakerProject = "Demo";
        Options.TrakerCategory = "UI";
        Options.ProxyURL = proxy;
        Options.ProxyPort = (ushort)proxyPort;
        var first = WebReports.Report("disk on fire");
        var bug = StandIns.State(stateUrl).Elements("bug").Single();
        // The first summary holds the version, count 1, the exception type and its eight-hex-digit
        // ID. The second report rewrites the summary with a zero-padded count, 0002.
        Assert.Matches(@"^\[v[\d.]* - 1\]: System.InvalidOperationException \([0-9A-F]{8}\)$", bug.Attribute("summary").Value);
        Assert.Contains("disk on fire", bug.Element("comment").Value);
        Assert.Equal("BugReport.zip", bug.Element("attachment").Attribute("name").Value);
        WebReports.CheckZip(Convert.FromBase64String(bug.Element("attachment").Value), "disk on fire");
        var second = WebReports.Report("disk on fire");
        Assert.Contains(" - 0002]: ", StandIns.State(stateUrl).Elements("bug").Single().Attribute("summary").Value);
        // The first report shows the login, searching and sent steps. The second finds the same
        // bug and shows the modifying step.
        foreach (var step in new[] { MessageType.mtSendDialog_Login, MessageType.mtSendDialog_Searching, MessageType.mtSendDialog_Sent })
            Assert.Contains(WebReports.Text(step), first);
        Assert.Contains(WebReports.Text(MessageType.mtSendDialog_Modifying), second);
    }

    [Fact]
    public void BugzillaFilesTheBugThenCountsIt()
    {
        string url = Tracker("bugzilla.py");
        FileThenCount(WebSendMode.wsmBugZilla, url, url);
    }

    [Fact]
    public void FogBugzFilesTheCaseThenCountsIt()
    {
        string url = Tracker("fogbugz.py");
        FileThenCount(WebSendMode.wsmFogBugz, url, url);
    }

    [Fact]
    public void MantisThroughAProxyFilesTheIssueThenCountsIt()
    {
        int port = standIns.Python("mantis.py", Accounts);
        int proxy = standIns.Start("sh", $"{StandIns.Root}/stubs/web-report/proxy.sh {{0}} px pxpass");
        // Only the proxy knows tracker.test (see proxy.sh), so the report arrives through it.
        FileThenCount(WebSendMode.wsmMantis, $"http://tracker.test:{port}/mantis/", $"http://127.0.0.1:{port}/", "px:pxpass@127.0.0.1", proxy);
    }

    static SendResult Post(HttpSendReport<HttpConnection> sender, string url, string password, string project = "Demo")
    {
        var response = new HttpResponse();
        // PostBug gets the path of a new, empty temporary file as its zip.
        string zip = Path.GetTempFileName();
        return sender.PostBug("1.2.3", "System.IO.IOException", "disk on fire", "0BADF00D", url, null, "dev", password,
            project, "UI", "", zip, null, ref response, null);
    }

    [Fact]
    public void ClosedBugIsReportedAsClosed()
    {
        string url = Tracker("bugzilla.py");
        var sender = new HttpBugzillaSendReport<HttpConnection>();
        Assert.Equal(SendResult.OK, Post(sender, url, "s3cret"));
        using (var cn = new HttpConnection(url, null, null)) // closed with the tracker's own pages
        {
            var r = new HttpResponse();
            cn.SetRequest("enter_bug.cgi", RequestMethod.Post);
            cn.AddField("Bugzilla_login", "dev");
            cn.AddField("Bugzilla_password", "s3cret");
            // Both posts use the same connection: the first logs in and the second sets bug 1 to
            // RESOLVED.
            Assert.True(cn.SendRequest(ref r));
            cn.SetRequest("process_bug.cgi", RequestMethod.Post);
            cn.AddField("id", "1");
            cn.AddField("bug_status", "RESOLVED");
            Assert.True(cn.SendRequest(ref r));
        }
        // Reporting the same error again now gives BugClosed, and the summary keeps count 1, so a
        // closed bug is not counted.
        Assert.Equal(SendResult.BugClosed, Post(sender, url, "s3cret"));
        Assert.Equal("[v1.2.3 - 1]: System.IO.IOException (0BADF00D)", StandIns.State(url).Element("bug").Attribute("summary").Value);
    }

    [Fact]
    public void WrongPasswordOrProjectStopsTheReport()
    {
        string url = Tracker("mantis.py");
        Assert.Equal(SendResult.InvalidLogin, Post(new HttpMantisSendReport<HttpConnection>(), url, "wrong"));
        Assert.Equal(SendResult.InvalidSelection, Post(new HttpMantisSendReport<HttpConnection>(), url, "s3cret", "Nope"));
        // Neither the failed login nor the unknown project stored a bug.
        Assert.Empty(StandIns.State(url).Elements("bug"));
    }
}
