/*
 * Tests the exception dialogs, the plain message box, the no-dialog path and the image quantizer
 * by calling ExceptionHandler.HandleException, which blocks in the dialogs' modal loops. Before
 * that call, each test queues steps with Ui.Play. A timer on the test's own thread runs those
 * steps inside the modal loops, reading controls, setting texts and posting clicks. All tests
 * share one options object, opt: the constructor resets it, points it at a fresh temporary folder
 * and configures sending, and Dispose resets it again and calls Ui.Stop, which fails the test if
 * any step went wrong. The host's action handler records every EurekaActionType and vetoes sending
 * e-mail and terminating.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using ICSharpCode.SharpZipLib.Zip;
using PridaDex.Dialogs.Main;
using PridaDex.Dialogs.Main.MessageBox;
using PridaDex.Dialogs.Main.MsStyle;
using PridaDex.Dialogs.Main.NorteRen;
using PridaDex.Dialogs.Send;
using PridaDex.Log;
using Xunit;
using Timer = System.Windows.Forms.Timer;

namespace PridaDex.Tests
{
	/// <summary>
	/// The exception dialogs (P3), each reached through ExceptionHandler.HandleException and
	/// DialogLauncher with the options a host sets. A user's clicks are played by a WinForms timer on
	/// the test's thread, which ticks inside the dialogs' modal loops.
	/// </summary>
	public class DialogTests : IDisposable
	{
		private readonly NorteRen host = new NorteRen();
		/// <summary>
		/// Every action the host is told about, in the order they are raised. The tests check it
		/// with Contains, DoesNotContain and Single.
		/// </summary>
		private readonly List<EurekaActionType> actions = new List<EurekaActionType>();
		/// <summary>
		/// The handler's current options. The tests change them through this field, so every test
		/// resets them with Assign at both start and end.
		/// </summary>
		private readonly NorteRenOptions opt = ExceptionHandler.CurrentNorteRenOptions;

		public DialogTests()
		{
			opt.Assign(new NorteRenOptions(""));
			// The "N" format writes the Guid as 32 hex digits, so each test gets its own folder
			// and LastEntry reads a log that only this test has written to.
			opt.OutputPath = Path.Combine(Path.GetTempPath(), "pridadex-dlg-" + Guid.NewGuid().ToString("N"));
			// Clears every send flag. The no-dialog test sets its own flags.
			opt.CommonSendOptions = 0;
			// Sending is configured, so the dialogs offer it; the host vetoes the e-mail itself.
			opt.EMailSendMode = EmailSendMode.esmSMTPClient;
			// Twenty seconds is longer than Ui's 15 s limit. A step that finds no form is
			// therefore reported by Ui, which closes the forms before the auto-close would.
			opt.AutoCloseDialogSecs = 20;
			host.ExceptionActionNotify += (Exception e, NorteRenOptions o, EurekaActionType a, ref bool go) =>
			{
				actions.Add(a);
				// The action is added to the list before it is vetoed, so tests can still assert
				// that the step was reached.
				if (a == EurekaActionType.atSendingEmail || a == EurekaActionType.atTerminating) go = false;
			};
		}

		public void Dispose()
		{
			host.Dispose();
			opt.Assign(new NorteRenOptions(""));
			// Called last, so the timer is disposed and any error from a step fails this test.
			Ui.Stop();
		}

		private static Exception Thrown(string message)
		{
			// The exception is thrown rather than just created so that it carries a stack trace.
			// The exception ID and address are built from that trace. The inner exception gives
			// the report a cause.
			try { throw new InvalidOperationException(message, new ArgumentException("inner cause")); }
			catch (Exception e) { return e; }
		}

		private string LastEntry(out LogFile log)
		{
			// The log is reopened on each call. Count - 1 is the entry the handler wrote most
			// recently.
			log = new LogFile(opt.LogFileName());
			return log.GetItem(log.Count - 1);
		}

		[Fact]
		public void MSDialog_IsTheDefault_AndSendsWithTheUsersEmailAndSteps()
		{
			// The test expects the reproduce-steps panel to be visible because of this option.
			opt.LogOptions |= LogOptions.loAppendReproduceText;
			Assert.Equal(ExceptionDialogType.edtMSClassic, opt.ExceptionDialogType);
			// The dialog keeps the address for the next report; the user's own is put back.
			var saved = new XmlFileData(NorteRenMisc.GetRealFileName("Advanced.xml"));
			string before = saved["UserEmail"];
			bool[] shown = null;
			// A single step: it records whether the two panels are visible, fills them in, and
			// clicks send. The host then vetoes the e-mail itself.
			Ui.Play(Ui.On<MSDialog>(d =>
			{
				shown = new[] { Ui.Find(d, "EmailAddressPanel").Visible, Ui.Find(d, "ReproduceTextPanel").Visible };
				Ui.Find(d, "Email").Text = "user@pridadex.test";
				Ui.Find(d, "Reproduce").Text = "clicked Save twice";
				Ui.Click(d, "SendErrorReport");
			}));
			ExceptionHandler.HandleException(Thrown("ms dialog"));
			// Puts the user's saved address back, since the dialog stored the test address there.
			saved["UserEmail"] = before;
			saved.Save();

			Assert.Equal(new[] { true, true }, shown);
			Assert.Contains(EurekaActionType.atSendingEmail, actions);
			string entry = LastEntry(out LogFile log);
			// The test expects the log to store the address typed into the dialog as item "3.3" of
			// the latest entry.
			Assert.Equal("user@pridadex.test", log.GetItemValue("3.3", log.Count - 1));
			Assert.Contains("clicked Save twice", entry);
		}

		[Fact]
		public void MSDialog_OffersTerminateFromTheNthDialog_AndTerminatesWhenTicked()
		{
			opt.TerminateBtnOperation = TerminateBtnOperation.tbTerminate;
			// The dialog count is shared across all tests, so the threshold is set relative to it.
			// For example, after 3 earlier dialogs the threshold is 5: the first loop's dialog
			// (the 4th) hides the Restart box and the second (the 5th) shows it.
			opt.ErrorsNumberToShowTerminateBtn = Ui.DialogsSoFar() + 2;
			var offered = new List<bool>();
			for (int i = 0; i < 2; i++)
			{
				bool last = i == 1;
				Ui.Play(Ui.On<MSDialog>(d =>
				{
					var restart = (CheckBox)Ui.Find(d, "Restart");
					offered.Add(restart.Visible);
					// Only the second run ticks the box, so terminating is requested exactly once.
					// The host vetoes it and the loop carries on.
					restart.Checked = last;
					// Clicking DontSend means no atSendingEmail action is expected in either run.
					Ui.Click(d, "DontSend");
				}));
				ExceptionHandler.HandleException(Thrown("terminate " + i));
			}
			Assert.Equal(new[] { false, true }, offered);
			// The MS dialog's result is read from DialogLauncher._simple after the second run.
			Assert.Equal(TerminateBtnOperation.tbTerminate, DialogLauncher._simple.ExceptData.OutData.TerminateOrRestart);
			Assert.Single(actions, EurekaActionType.atTerminating);
			Assert.DoesNotContain(EurekaActionType.atSendingEmail, actions);
		}

		[Fact]
		public void MSDialog_ClickHere_OpensTheDetailedNorteRenDialogOnce()
		{
			bool detailed = false;
			// LinkLabel has no PerformClick, so the protected OnLinkClicked is called through
			// reflection with the label's first link. The second step then checks that the
			// NorteRen dialog opened with no MessageBoxDialog showing, which means it opened
			// straight in the detailed view.
			Ui.Play(Ui.On<MSDialog>(d => typeof(LinkLabel).GetMethod("OnLinkClicked", BindingFlags.NonPublic | BindingFlags.Instance)
					.Invoke(Ui.Find(d, "ErrorDetailsLink"), new object[] { new LinkLabelLinkClickedEventArgs(((LinkLabel)Ui.Find(d, "ErrorDetailsLink")).Links[0]) })),
				Ui.On<NorteRenDialog>(d => { detailed = Ui.Shown<MessageBoxDialog>() == null; Ui.Click(d, "OK"); }));
			ExceptionHandler.HandleException(Thrown("details"));

			Assert.True(detailed);
			// Opening the details from the link leaves the edoShowInDetailedMode option bit clear.
			Assert.Equal(0, (int)(opt.ExceptionDialogOptions & ExceptionDialogOptions.edoShowInDetailedMode));
		}

		[Fact]
		public void NorteRenDialog_ShowsItsTabs_SwitchesToTheMessageBoxAndBack_AsksStepsAndCopies()
		{
			opt.ExceptionDialogType = ExceptionDialogType.edtNorteRen;
			opt.ExceptionDialogOptions |= ExceptionDialogOptions.edoShowInDetailedMode;
			opt.LogOptions |= LogOptions.loReproduceSteps | LogOptions.loEventLog;
			string[] tabs = null;
			int[] rows = null;
			string[] modules = null;
			bool switched = false, back = false;
			RequestDialog request = null;
			// The steps are: the tabbed view is read and Details switches to the compact
			// MessageBoxDialog, whose Details switches back. Copy to clipboard is then ticked and
			// OK is clicked, and finally the RequestDialog asks for the reproduce steps.
			Ui.Play(Ui.On<NorteRenDialog>(d =>
				{
					tabs = ((TabControl)Ui.Find(d, "ExceptionTab")).TabPages.Cast<TabPage>().Select(p => p.Text).ToArray();
					rows = new[] { "CallStackInfoList", "ModulesInfoList", "ProcessesInfoList" }.Select(n => ((ListView)Ui.Find(d, n)).Items.Count).ToArray();
					// Column 1 holds the module name. The test checks these names against the
					// process's own modules.
					modules = ((ListView)Ui.Find(d, "ModulesInfoList")).Items.Cast<ListViewItem>().Select(i => i.SubItems[1].Text).ToArray();
					Ui.Click(d, "Details");
				}),
				Ui.On<MessageBoxDialog>(m => { switched = !DialogLauncher._advanced.Visible; Ui.Click(m, "Details"); }),
				Ui.On<NorteRenDialog>(d => { back = true; ((CheckBox)Ui.Find(d, "CopyToClipboard")).Checked = true; Ui.Click(d, "OK"); }),
				Ui.On<RequestDialog>(r => { request = r; r.txtReproduce.Text = "opened the file"; Ui.Click(r, "OK"); }));
			ExceptionHandler.HandleException(Thrown("advanced"));
			Assert.Equal(DialogResult.OK, request.DialogResult);

			Assert.Equal(new[] { "General", "Call Stack", "Modules", "Processes" }, tabs);
			Assert.All(rows, n => Assert.True(n > 0));
			// Assert.Subset takes the larger set first, so every name listed in the dialog must be
			// a module loaded in the process.
			Assert.Subset(new HashSet<string>(Process.GetCurrentProcess().Modules.Cast<ProcessModule>().Select(m => m.ModuleName)), new HashSet<string>(modules));
			Assert.True(switched && back);
			string entry = LastEntry(out _);
			Assert.Contains("opened the file", entry);
			// The clipboard must hold the same text as the saved log entry, apart from surrounding
			// whitespace.
			Assert.Equal(entry.Trim(), Clipboard.GetText());
		}

		[Fact]
		public void NorteRenDialog_ListsTheCallStack_OfAFailedDownloadOnAThreadStartedWithAParameter()
		{
			// As the program's update check makes it: under Mono one of its frames has no method.
			Exception error = null;
			// The lambda takes a state argument, so the thread uses ParameterizedThreadStart, and
			// Start(null) passes that parameter.
			var thread = new Thread(state =>
			{
				// StandIns.FreePort supplies the port for the download request. The download fails
				// and the exception is kept for the handler.
				try { using (var client = new System.Net.WebClient()) client.DownloadString("http://localhost:" + StandIns.FreePort() + "/updatecheck.txt"); }
				catch (Exception e) { error = e; }
			});
			thread.Start(null);
			// Joining first means error has been set before it is handled on the test's thread.
			thread.Join();
			opt.ExceptionDialogType = ExceptionDialogType.edtNorteRen;
			opt.ExceptionDialogOptions |= ExceptionDialogOptions.edoShowInDetailedMode;
			int rows = 0;
			Ui.Play(Ui.On<NorteRenDialog>(d => { rows = ((ListView)Ui.Find(d, "CallStackInfoList")).Items.Count; Ui.Click(d, "OK"); }));
			ExceptionHandler.HandleException(error);

			Assert.True(rows > 0);
		}

		[Fact]
		public void MessageBoxDialog_IsTheNorteRenDialogsFirstView_AndItsOkEndsTheDialog()
		{
			opt.ExceptionDialogType = ExceptionDialogType.edtNorteRen;
			// Auto-close is 6 s, while the test allows at most 5 s. Passing therefore shows that
			// OK ended the dialog and the auto-close did not.
			opt.AutoCloseDialogSecs = 6;
			string message = null;
			Ui.Play(Ui.On<MessageBoxDialog>(m => { message = Ui.Find(m, "ErrorMessageTop").Text; Ui.Click(m, "OK"); }));
			DateTime start = DateTime.Now;
			ExceptionHandler.HandleException(Thrown("compact"));

			Assert.Equal("compact", message);
			// Not left open (or shown again) for the auto-close to end.
			Assert.InRange((DateTime.Now - start).TotalSeconds, 0, 5);
			// Exactly one atSendingEmail action is expected after OK, and the host vetoes it.
			Assert.Single(actions, EurekaActionType.atSendingEmail);
		}

		[Fact]
		public void NorteRenDialog_Restart_IsRecorded_AndTheHostIsAskedBeforeRestarting()
		{
			opt.ExceptionDialogType = ExceptionDialogType.edtNorteRen;
			opt.ExceptionDialogOptions |= ExceptionDialogOptions.edoShowInDetailedMode;
			// With the threshold set to 0, the test expects the Restart button on the very first
			// dialog.
			opt.ErrorsNumberToShowTerminateBtn = 0;
			Ui.Play(Ui.On<NorteRenDialog>(d => Ui.Click(d, "Restart")));
			ExceptionHandler.HandleException(Thrown("restart"));

			Assert.Equal(TerminateBtnOperation.tbRestart, DialogLauncher._advanced.ExceptData.OutData.TerminateOrRestart);
			// Restarting still asks the host through atTerminating. The veto stops it, but the
			// choice stays recorded in OutData.
			Assert.Contains(EurekaActionType.atTerminating, actions);
		}

		[Fact]
		public void PlainMessageBox_ShowsTheMessage_ThenTheReportIsSaved()
		{
			opt.ExceptionDialogType = ExceptionDialogType.edtMessageBox;
			string[] box = null;
			// On<Form> matches any visible form, here the plain message box. Ui.Texts also reads
			// its private string fields, because the box paints its text rather than holding it in
			// controls.
			Ui.Play(Ui.On<Form>(f => { box = new[] { f.Text, string.Join("|", Ui.Texts(f)) }; f.Close(); }));
			ExceptionHandler.HandleException(Thrown("plain box"));

			Assert.Equal("An error occurred", box[0]);
			Assert.Contains("plain box", box[1]);
			Assert.Contains("plain box", LastEntry(out _));
		}

		[Fact]
		public void NoDialog_SendsAtOnce_WithTheSendDialogAndAnIndexedScreenshot()
		{
			opt.ExceptionDialogType = ExceptionDialogType.edtNone;
			// The flag value is 1 + 16 = 17: show the send dialog and attach a screenshot.
			opt.CommonSendOptions = CommonSendOptions.sndShowSendDialog | CommonSendOptions.sndSendScreenshot;
			bool sendDialog = false;
			PixelFormat shot = PixelFormat.Undefined;
			host.ExceptionActionNotify += (Exception e, NorteRenOptions o, EurekaActionType a, ref bool go) =>
			{
				if (a != EurekaActionType.atSendingEmail) return;
				// The dialog's own thread shows it while the report is being sent.
				sendDialog = SpinWait.SpinUntil(() => Ui.Shown<SendDialog>() != null, 5000);
				// The report archive in the temporary folder holds Screenshot.png. An 8-bit
				// indexed pixel format shows that the screenshot went through ImageQuantizer.
				using (var zip = new ZipFile(Path.Combine(Path.GetTempPath(), "BugReport.zip")))
				using (var png = Image.FromStream(zip.GetInputStream(zip.GetEntry("Screenshot.png"))))
					shot = png.PixelFormat;
			};
			ExceptionHandler.HandleException(Thrown("no dialog"));

			Assert.DoesNotContain(EurekaActionType.atShowedExceptionInfo, actions);
			Assert.True(sendDialog);
			Assert.Equal(PixelFormat.Format8bppIndexed, shot);
			// Waits up to 5 s for the send dialog to close on its own thread.
			Assert.True(SpinWait.SpinUntil(() => !Application.OpenForms.OfType<SendDialog>().Any(), 5000), "the send dialog closes");
		}

		[Fact]
		public void AutoClose_ClosesTheDialogByItself_AndDropsTheUsersChoices()
		{
			// The compact view over the NorteRen dialog: closing it must end both.
			opt.ExceptionDialogType = ExceptionDialogType.edtNorteRen;
			// No steps are played, so only the one-second auto-close can end the compact view and
			// the NorteRen dialog behind it. The bounds of 0.9 s to 10 s check this.
			opt.AutoCloseDialogSecs = 1;
			DateTime start = DateTime.Now;
			ExceptionHandler.HandleException(Thrown("auto close"));

			Assert.InRange((DateTime.Now - start).TotalSeconds, 0.9, 10);
			Assert.Contains("auto close", LastEntry(out _));
			Assert.Single(actions, EurekaActionType.atShowedExceptionInfo);
			// Auto-close drops the user's send tick, so no atSendingEmail action is expected.
			Assert.DoesNotContain(EurekaActionType.atSendingEmail, actions);
		}

		[Fact]
		public void ImageQuantizer_KeepsFewColors_AndCutsManyTo255()
		{
			var few = new Bitmap(4, 4);
			var many = new Bitmap(32, 32);
			for (int x = 0; x < 32; x++)
				for (int y = 0; y < 32; y++)
				{
					// The small image has two colors only: green in columns 0 and 1, red in
					// columns 2 and 3.
					if (x < 4 && y < 4) few.SetPixel(x, y, x < 2 ? Color.FromArgb(10, 200, 30) : Color.FromArgb(250, 5, 60));
					// Each (x, y) pair gives a different red and green value, so the large image
					// has 32 × 32 = 1024 distinct colors.
					many.SetPixel(x, y, Color.FromArgb(x * 8, y * 8, (x + y) * 4));
				}
			// With 8 bits kept per channel, no color is merged beforehand, so the mask changes
			// nothing.
			Bitmap a = new ImageQuantizer(255, 8).Quantize(few), b = new ImageQuantizer(255, 8).Quantize(many);

			Assert.Equal(PixelFormat.Format8bppIndexed, a.PixelFormat);
			// Two colors give two single-color boxes, and the average of a box holding one color
			// is that color, so these pixels come back exactly.
			Assert.Equal(few.GetPixel(0, 3), a.GetPixel(0, 3));
			Assert.Equal(few.GetPixel(3, 0), a.GetPixel(3, 0));
			var colors = new HashSet<Color>();
			for (int x = 0; x < 32; x++)
				for (int y = 0; y < 32; y++)
				{
					colors.Add(b.GetPixel(x, y));
					Color c = many.GetPixel(x, y), q = b.GetPixel(x, y);
					// Each pixel must stay within a summed channel difference of 48 from its
					// original.
					Assert.True(Math.Abs(c.R - q.R) + Math.Abs(c.G - q.G) + Math.Abs(c.B - q.B) < 48, c + " " + q);
				}
			// At most 255 boxes can come out of 1024 colors. At least 200 distinct colors are
			// expected in the result.
			Assert.InRange(colors.Count, 200, 255);
		}
	}

	/// <summary>
	/// Plays a user's steps on the dialogs from a WinForms timer on the test's thread; each step
	/// waits for its form to be shown. Clicks are posted, so a click that opens a modal form does not
	/// hold up the next step. After 15 s every open form is closed, so no test blocks.
	/// </summary>
	internal static class Ui
	{
		/// <summary>
		/// Only one timer exists at a time, and Play stops the previous one before starting a new
		/// one.
		/// </summary>
		private static Timer _timer;
		/// <summary>
		/// The first failure of the current playback. Stop asserts on it.
		/// </summary>
		private static string _error;

		public static void Play(params Func<bool>[] steps)
		{
			Stop();
			int i = 0;
			// The 15 s deadline is counted from the start of the playback, not from each step.
			DateTime end = DateTime.Now.AddSeconds(15);
			_error = null;
			// The WinForms timer ticks on the thread that created it, so it keeps firing inside
			// the modal loops that HandleException enters.
			_timer = new Timer { Interval = 150 };
			_timer.Tick += (s, e) =>
			{
				try
				{
					// A step returns true only when its form was visible and was acted on. At most
					// one step runs per tick, so a form opened by a posted click has time to
					// appear before the next step looks for it.
					if (i < steps.Length && steps[i]()) i++;
					if (i < steps.Length && DateTime.Now > end)
					{
						_error = "step " + i + " found no form";
						// Closing every form ends the modal loops, so HandleException returns and
						// Stop can report the error.
						foreach (Form f in Application.OpenForms.Cast<Form>().ToList()) f.Close();
					}
				}
				catch (Exception ex) { _error = ex.ToString(); i = steps.Length; }
				// The timer is stopped once all steps are done or an error is recorded.
				if (i == steps.Length || _error != null) ((Timer)s).Stop();
			};
			_timer.Start();
		}

		public static void Stop()
		{
			if (_timer == null) return;
			_timer.Dispose();
			_timer = null;
			// The assert comes after Dispose, so the timer is freed even when the assert throws.
			Assert.True(_error == null, _error);
		}

		public static T Shown<T>() where T : Form
		{
			// Enumerating OpenForms throws InvalidOperationException if a form on another thread
			// opens or closes meanwhile. That counts as nothing shown yet, and the next tick tries
			// again.
			try { return Application.OpenForms.OfType<T>().FirstOrDefault(f => f.Visible); }
			catch (InvalidOperationException) { return null; }
		}

		public static Func<bool> On<T>(Action<T> act) where T : Form
		{
			return () => { T f = Shown<T>(); if (f != null) act(f); return f != null; };
		}

		/// <summary>
		/// Searches nested controls as well. Single throws when the name is missing or appears
		/// twice.
		/// </summary>
		public static Control Find(Control root, string name) => root.Controls.Find(name, true).Single();

		/// <summary>
		/// BeginInvoke only posts the click, so Click returns before any modal form that the click
		/// opens is shown.
		/// </summary>
		public static void Click(Form f, string name) => f.BeginInvoke((Action)(() => ((Button)Find(f, name)).PerformClick()));

		/// <summary>The texts of a form's controls and its own string fields (a message box paints its text).</summary>
		public static IEnumerable<string> Texts(Form f) =>
			f.Controls.Cast<Control>().Select(c => c.Text).Concat(f.GetType().GetFields(BindingFlags.NonPublic | BindingFlags.Instance)
				.Where(x => x.FieldType == typeof(string)).Select(x => (string)x.GetValue(f)));

		/// <summary>The exception dialogs counted so far (the count is shared by all dialogs).</summary>
		public static int DialogsSoFar() => ((BaseDialog)DialogLauncher._simple ?? DialogLauncher._advanced)?.Times ?? 0;
	}
}
