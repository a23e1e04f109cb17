/*
 * Tests the handler's reporting paths apart from e-mail: an exception on the UI thread, a veto
 * from ExceptionNotify, the bug report zip, a retried web post, an error forwarded by
 * BackgroundWorker2, and a compiled host program run in its own process. Report.Fresh resets the
 * process-wide options and gives each test a new output folder, so the log a test reads is its
 * own. Most tests subscribe to events of a NorteRen inside a using block and then trigger the
 * handler, reading results only after the block ends.
 */
using System;
using System.CodeDom.Compiler;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Windows.Forms;
using Microsoft.CSharp;
using PridaDex.Log;
using Xunit;

namespace PridaDex.Tests
{
	/// <summary>Resets the handler's shared options for one test: no dialog, log in a new temp folder.</summary>
	internal static class Report
	{
		public static NorteRenOptions Fresh()
		{
			NorteRenOptions o = ExceptionHandler.CurrentNorteRenOptions;
			// Assigning a default object wipes every setting left by an earlier test before the
			// test defaults are applied.
			o.Assign(new NorteRenOptions(""));
			o.ExceptionDialogType = ExceptionDialogType.edtNone;
			o.CommonSendOptions = 0;
			// A new folder for each test means LogFileName names a file that no earlier test
			// wrote, which the veto test relies on when it checks that none exists.
			o.OutputPath = Path.Combine(Path.GetTempPath(), "pridadex-" + Guid.NewGuid().ToString("N"));
			return o;
		}

		public static Exception Thrown(string message)
		{
			// Throwing and catching gives the exception a stack trace, which a merely constructed
			// exception lacks.
			try { throw new InvalidOperationException(message); }
			catch (Exception e) { return e; }
		}

		/// <summary>
		/// Opens the log under the current options' file name, so Fresh must have run earlier in
		/// the same test.
		/// </summary>
		public static LogFile Log() { return new LogFile(ExceptionHandler.CurrentNorteRenOptions.LogFileName()); }
	}

	public class HandlerTests
	{
		/// <summary>
		/// Makes sure Activate is called at most once per process, however often this test runs.
		/// </summary>
		private static bool _activated;

		[Fact]
		public void UiThreadException_IsReported_WithCustomData()
		{
			if (!_activated) { ExceptionHandler.Activate(); _activated = true; }
			Report.Fresh();
			var seen = new List<Exception>();
			using (var comp = new NorteRen())
			{
				comp.ExceptionNotify += (Exception e, NorteRenOptions o, ref bool handled) => seen.Add(e);
				// The custom field is written to the log as item 8.1, which is read back below.
				comp.CustomDataRequest += (e, o, fields) => fields.Add("Basket", "3 apples");
				// Paint runs inside the form's window procedure, as a click handler does.
				var form = new Form();
				bool thrown = false;
				// thrown ignores later Paint calls; Close is queued before the throw, so the
				// message loop ends once the handler has reported and Application.Run returns.
				form.Paint += (s, e) => { if (thrown) return; thrown = true; form.BeginInvoke((Action)form.Close); throw new InvalidOperationException("ui failed"); };
				Application.Run(form);
			}
			Assert.Contains(seen, e => e.Message == "ui failed");
			LogFile log = Report.Log();
			// The entry at log.Count - 1 is the one this test wrote.
			Assert.Equal("ui failed", log.GetItemValue("2.6", log.Count - 1));
			Assert.Equal("3 apples", log.GetItemValue("8.1", log.Count - 1));
		}

		[Fact]
		public void ExceptionNotify_Veto_WritesNoReport()
		{
			Report.Fresh();
			var actions = new List<EurekaActionType>();
			using (var comp = new NorteRen())
			{
				// Setting handled to false vetoes the report: no action event fires and no log
				// file is written.
				comp.ExceptionNotify += (Exception e, NorteRenOptions o, ref bool handled) => handled = false;
				comp.ExceptionActionNotify += (Exception e, NorteRenOptions o, EurekaActionType a, ref bool run) => actions.Add(a);
				ExceptionHandler.HandleException(Report.Thrown("vetoed"));
			}
			Assert.Empty(actions);
			Assert.False(File.Exists(ExceptionHandler.CurrentNorteRenOptions.LogFileName()));
		}

		[Fact]
		public void BugReportZip_HoldsLogCopyScreenshotXmlAndAttachedFiles()
		{
			NorteRenOptions opt = Report.Fresh();
			opt.ExceptionDialogType = ExceptionDialogType.edtMSClassic;
			opt.AutoCloseDialogSecs = 2;
			// With esmSMTPServer, sending an e-mail is part of the run, so atSendingEmail fires
			// while the zip exists.
			opt.EMailSendMode = EmailSendMode.esmSMTPServer;
			opt.CommonSendOptions = CommonSendOptions.sndSendScreenshot | CommonSendOptions.sndSendXMLLogCopy;
			Directory.CreateDirectory(opt.OutputPath);
			string fromOptions = Path.Combine(opt.OutputPath, "settings.ini"), fromEvent = Path.Combine(opt.OutputPath, "data.txt");
			File.WriteAllText(fromOptions, "a=1");
			File.WriteAllText(fromEvent, "data");
			opt.AttachedFiles = fromOptions;
			opt.ZipPassword = "zip-secret";
			var actions = new List<EurekaActionType>();
			string[] entries = null;
			bool encrypted = false;
			using (var comp = new NorteRen())
			{
				comp.AttachedFilesRequest += (e, o, files) => files.Add(fromEvent);
				comp.ExceptionActionNotify += (Exception e, NorteRenOptions o, EurekaActionType a, ref bool run) =>
				{
					actions.Add(a);
					// Showing the dialog and sending the mail are vetoed; the zip exists while sending.
					if (a == EurekaActionType.atSendingEmail)
						using (var zip = new ICSharpCode.SharpZipLib.Zip.ZipFile(Path.Combine(Path.GetTempPath(), "BugReport.zip")))
						{
							entries = zip.Cast<ICSharpCode.SharpZipLib.Zip.ZipEntry>().Select(z => z.Name).ToArray();
							encrypted = zip.Cast<ICSharpCode.SharpZipLib.Zip.ZipEntry>().All(z => z.IsCrypted);
						}
					// Vetoing the dialog and the send keeps the test from waiting or sending;
					// every other action runs.
					run = a != EurekaActionType.atShowingExceptionInfo && a != EurekaActionType.atSendingEmail;
				};
				ExceptionHandler.HandleException(Report.Thrown("zipped"));
			}
			string name = Path.GetFileNameWithoutExtension(opt.LogFileName());
			// Both lists are sorted, so the order of entries in the zip does not matter; the file
			// from the options and the one from the event are both stored under their bare names.
			Assert.Equal(new[] { "data.txt", name + ".el", "Screenshot.png", name + ".xml", "settings.ini" }.OrderBy(n => n), entries.OrderBy(n => n));
			Assert.True(encrypted, "the zip password of the options encrypts every entry");
			Assert.DoesNotContain(EurekaActionType.atShowedExceptionInfo, actions);
			Assert.DoesNotContain(EurekaActionType.atSentEmail, actions);
		}

		[Fact]
		public void WebSendFailure_IsRetried_WithCustomWebFields()
		{
			int port = StandIns.FreePort();
			// The stand-in report endpoint answers the first post with 500, the second with 200.
			var http = new HttpListener();
			http.Prefixes.Add("http://127.0.0.1:" + port + "/");
			http.Start();
			var bodies = new List<string>();
			new System.Threading.Thread(() =>
			{
				for (int i = 0; i < 2; i++)
				{
					HttpListenerContext ctx = http.GetContext();
					// Code page 28591 (Latin-1) maps each byte to one char, so the binary zip
					// bytes in the post can be read as text.
					bodies.Add(new StreamReader(ctx.Request.InputStream, Encoding.GetEncoding(28591)).ReadToEnd());
					ctx.Response.StatusCode = i == 0 ? 500 : 200;
					ctx.Response.Close();
				}
			}) { IsBackground = true }.Start();
			NorteRenOptions opt = Report.Fresh();
			opt.WebSendMode = WebSendMode.wsmHTTP;
			opt.WebURL = "http://127.0.0.1/report";
			// The port comes from WebPort, because the URL names none.
			opt.WebPort = (ushort)port;
			int errors = 0;
			using (var comp = new NorteRen())
			{
				comp.CustomWebFieldsRequest += (e, o, fields) => fields["Customer"] = "ACME-42";
				// retry is true only on the first error, so the handler posts once more; errors
				// counts the calls.
				comp.ExceptionErrorNotify += (Exception e, NorteRenOptions o, EurekaActionType a, ref bool retry) => retry = ++errors == 1;
				ExceptionHandler.HandleException(Report.Thrown("web"));
			}
			http.Close();
			Assert.Equal(1, errors);
			Assert.Equal(2, bodies.Count);
			// The second, successful post carries both the custom field and the zip.
			Assert.Contains("ACME-42", bodies[1]);
			Assert.Contains("BugReport.zip", bodies[1]);
		}

		[Fact]
		public void BackgroundWorker2_ForwardsDoWorkError()
		{
			Report.Fresh();
			var seen = new List<Exception>();
			Exception completed = null;
			using (var comp = new NorteRen())
			using (var done = new System.Threading.ManualResetEvent(false))
			{
				// Setting handled to false keeps the report from running; only the forwarding of
				// the exception is checked.
				comp.ExceptionNotify += (Exception e, NorteRenOptions o, ref bool handled) => { seen.Add(e); handled = false; };
				var worker = new BackgroundWorker2();
				worker.DoWork += (s, e) => { throw new IOException("disk gone"); };
				worker.RunWorkerCompleted += (s, e) => { completed = e.Error; done.Set(); };
				worker.RunWorkerAsync();
				// Pumps messages for up to about 10 s (200 × 50 ms), so a completion raised
				// through the message loop can run.
				for (int i = 0; i < 200 && !done.WaitOne(50); i++) Application.DoEvents();
			}
			Assert.Equal("disk gone", Assert.Single(seen).Message);
			// The notify event and RunWorkerCompleted receive the very same exception object.
			Assert.Same(seen[0], completed);
		}

		/// <summary>
		/// A host program with an embedded .eof, started with /EL_PROFILE, whose worker thread
		/// dies: the report is logged in the user's data folder, the profiler box appears and the
		/// host ends with code 1.
		/// </summary>
		[Fact]
		public void WorkerThreadException_InHostWithEof_IsLoggedAndProfiled()
		{
			string dir = Path.Combine(Path.GetTempPath(), "pridadex-host-" + Guid.NewGuid().ToString("N"));
			Directory.CreateDirectory(dir);
			// edtNone in the embedded .eof keeps the host from showing a dialog.
			var eof = new NorteRenOptions("") { ExceptionDialogType = ExceptionDialogType.edtNone };
			eof.SaveToFile(Path.Combine(dir, "host.eof"));
			// The host's first thread polls every 100 ms for the profiler form, prints PROFILER
			// and closes it; the second thread throws, and Sleep(20000) only bounds the run, since
			// exit code 1 is expected to come from the handler.
			string code = @"using System; using System.Threading; using System.Windows.Forms;
static class Host { static void Main() {
  PridaDex.ExceptionHandler.Activate();
  new Thread(() => { for (;;) { Thread.Sleep(100); try { foreach (Form f in Application.OpenForms)
    if (f.Text == ""NorteRen Profiler"") { Console.WriteLine(""PROFILER""); f.BeginInvoke((Action)f.Close); } } catch { } } }) { IsBackground = true }.Start();
  new Thread(() => { throw new InvalidOperationException(""update check failed""); }).Start();
  Thread.Sleep(20000);
} }";
			var cp = new CompilerParameters(new[] { "System.dll", "System.Windows.Forms.dll", typeof(ExceptionHandler).Assembly.Location }, Path.Combine(dir, "host.exe")) { GenerateExecutable = true };
			cp.EmbeddedResources.Add(Path.Combine(dir, "host.eof"));
			CompilerResults res = new CSharpCodeProvider().CompileAssemblyFromSource(cp, code);
			Assert.Empty(res.Errors);
			var psi = new ProcessStartInfo("mono", "\"" + cp.OutputAssembly + "\" /EL_PROFILE") { UseShellExecute = false, RedirectStandardOutput = true };
			// MONO_PATH lets the host load the PridaDex assembly from the test output folder.
			psi.EnvironmentVariables["MONO_PATH"] = AppDomain.CurrentDomain.BaseDirectory;
			// XDG_CONFIG_HOME moves the user data folder into dir, which is where the log path
			// asserted below lies.
			psi.EnvironmentVariables["XDG_CONFIG_HOME"] = dir;
			using (Process p = Process.Start(psi))
			{
				// A hang is killed after 20 s and then fails the output and exit-code checks.
				if (!p.WaitForExit(20000)) p.Kill();
				Assert.Contains("PROFILER", p.StandardOutput.ReadToEnd());
				Assert.Equal(1, p.ExitCode);
			}
			Assert.Contains("update check failed", File.ReadAllText(Path.Combine(dir, "NorteRen for Visual Studio", "Projects", "host", "host.el")));
		}
	}
}
