using System;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using PridaDex;
using PridaDex.Dialogs.Main;
using Xunit;

namespace PridaDex.Tests
{
	public class IpcTests
	{
		[Fact]
		public void DoubleClickOnCallStackRowSendsTheFrameToTheListener()
		{
			string dir = Path.Combine(Path.GetTempPath(), "pridadex-ipc");
			Directory.CreateDirectory(dir);
			string exe = Path.Combine(dir, "Listener.exe");
			Process.Start("mcs", "-out:" + exe + " " + Path.Combine(StandIns.Root, "stubs", "ipc-listener", "Listener.cs")).WaitForExit(60000);
			var listener = Process.Start(new ProcessStartInfo("mono", exe) { RedirectStandardOutput = true, UseShellExecute = false });
			try
			{
				Assert.StartsWith("listening", listener.StandardOutput.ReadLine());
				// From fresh options: one left by another test (an exception filter, say) would change the dialog.
				NorteRenOptions opts = Report.Fresh();
				opts.ExceptionDialogType = ExceptionDialogType.edtNorteRen;
				opts.ExceptionDialogOptions |= ExceptionDialogOptions.edoShowInDetailedMode;
				opts.AutoCloseDialogSecs = 15;
				// Without the modules and processes tabs, whose loops belong to the dialogs' job.
				opts.LogOptions &= ~LogOptions.loProcessesInfo;
				Exception error = null;
				try { throw new InvalidOperationException("frame to the listener"); } catch (Exception e) { error = e; }

				// Once the dialog runs its loop: focus the first call-stack row (the throwing
				// method), raise the list's double-click, and close the dialog.
				var timer = new Timer { Interval = 500 };
				timer.Tick += (s, e) =>
				{
					var dialog = DialogLauncher._advanced;
					if (dialog == null || !dialog.Visible) return;
					timer.Stop();
					var list = (ListView)dialog.GetType().GetField("CallStackInfoList", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(dialog);
					list.Items[0].Focused = true;
					typeof(Control).GetMethod("OnMouseDoubleClick", BindingFlags.NonPublic | BindingFlags.Instance)
						.Invoke(list, new object[] { new MouseEventArgs(MouseButtons.Left, 2, 5, 5, 0) });
					dialog.Close();
				};
				timer.Start();
				ExceptionHandler.HandleException(error);
				timer.Dispose();

				string received = "";
				var reading = System.Threading.Tasks.Task.Run(() =>
				{
					for (string line = listener.StandardOutput.ReadLine(); !string.IsNullOrEmpty(line); line = listener.StandardOutput.ReadLine())
						received += line + "\n";
				});
				Assert.True(reading.Wait(10000), "nothing reached the listener");
				// Row 0 is this method's frame; without debug symbols (Mono without --debug) its
				// line cell is empty and goes as 0.
				Assert.Contains("className=PridaDex.Tests.IpcTests\nprocName=DoubleClickOnCallStackRowSendsTheFrameToTheListener()\n", received);
				Assert.Matches("compileFile=PridaDex.Tests\n(.|\n)*line=\\d+\noffset=\\d+\n", received);
			}
			finally
			{
				listener.Kill();
			}
		}
	}
}
