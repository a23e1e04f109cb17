/*
 * A Windows Forms dialog that shows details of an exception in tabs: a general log text, a call
 * stack built from the exception and its inner exceptions, the modules loaded in the current
 * process, and the running processes. The constructor that takes exception data calls
 * UpdateLayout, which first restores window bounds and column widths from "advanced.xml" and then
 * fills the lists. The Load handler sets captions from the configured custom texts and may hand
 * off to the simpler MessageBoxDialog. Resize and Move record the bounds of the normal window
 * state in four fields, and the closing handler writes them back to the same file. The OK and
 * Restart handlers copy the checkbox states into the output data.
 */
using System;
using System.IO;
using System.Windows.Forms;
using System.Diagnostics;
using System.Reflection;
using PridaDex.Dialogs.Main.MessageBox;
using System.Drawing;
using System.Drawing.Imaging;
using System.Text.RegularExpressions;
using System.Collections.Generic;

namespace PridaDex.Dialogs.Main.NorteRen
{
	public class NorteRenDialog : BaseDialog
	{
		/// <summary>
		/// Last bounds seen while the window was in the Normal state. SaveToFile writes these
		/// rather than the live bounds, so a window closed while maximized or minimized still
		/// stores its restore size and position.
		/// </summary>
		private int _height;
		private int _left;
		private int _top;
		private int _width;

		/// <summary>
		/// Builds the controls only. ExceptData is not assigned and UpdateLayout is not called
		/// here, but Load and UpdateLayout both read ExceptData.
		/// </summary>
		public NorteRenDialog()
		{
			InitializeComponent();
		}

		/// <summary>
		/// ExceptData has to be assigned before UpdateLayout, because UpdateLayout reads the
		/// options, the error and the log from it.
		/// </summary>
		public NorteRenDialog(ExceptionData exceptData)
		{
			InitializeComponent();

			ExceptData = exceptData;
			UpdateLayout();
		}

		/// <summary>
		/// Reads the whole file as plain text and finds each value with its own regex instead of
		/// parsing XML, so tag order and namespaces do not matter. Only unsigned digit runs match:
		/// a value such as -8 is not read, and the property keeps whatever it had. A digit run too
		/// large for Int32 makes Int32.Parse throw, and nothing here catches it.
		/// </summary>
		public void LoadFromFile(string fileName)
		{
			// The name is resolved the same way in SaveToFile, so loading and saving use the same
			// path.
			fileName = NorteRenMisc.GetRealFileName(fileName);
			string Data = "";
			// Any read failure, such as a missing file, gives the default 961 x 628 centred window
			// and returns early. The column widths then keep the designer's values.
			try
			{
				Data = File.ReadAllText(fileName);
			}
			catch
			{
				//Load default size
				Width = 961;
				Height = 628;
				StartPosition = FormStartPosition.CenterScreen;
				return;
			}

			// The stored number is the enum value SaveToFile wrote with (int)WindowState. For
			// example, 2 restores FormWindowState.Maximized.
			if (Regex.IsMatch(Data, "<FormState>(\\d+)</FormState>")) WindowState = (FormWindowState)Int32.Parse(Regex.Match(Data, "<FormState>(\\d+)</FormState>").Groups[1].Value);

			if (Regex.IsMatch(Data, "<FormLeft>(\\d+)</FormLeft>")) Left = Int32.Parse(Regex.Match(Data, "<FormLeft>(\\d+)</FormLeft>").Groups[1].Value);
			if (Regex.IsMatch(Data, "<FormTop>(\\d+)</FormTop>")) Top = Int32.Parse(Regex.Match(Data, "<FormTop>(\\d+)</FormTop>").Groups[1].Value);
			// A stored width switches to Manual placement so that the restored Left and Top take
			// effect. The height check below runs afterwards and can override this: a file with a
			// width but no height ends up centred.
			if (Regex.IsMatch(Data, "<FormWidth>(\\d+)</FormWidth>"))
			{
				Width = Int32.Parse(Regex.Match(Data, "<FormWidth>(\\d+)</FormWidth>").Groups[1].Value);
				StartPosition = FormStartPosition.Manual;
			}
			else
			{
				Width = 961;
				StartPosition = FormStartPosition.CenterScreen;
			}

			if (Regex.IsMatch(Data, "<FormHeight>(\\d+)</FormHeight>"))
			{
				Height = Int32.Parse(Regex.Match(Data, "<FormHeight>(\\d+)</FormHeight>").Groups[1].Value);
				StartPosition = FormStartPosition.Manual;
			}
			else
			{
				Height = 628;
				StartPosition = FormStartPosition.CenterScreen;
			}
			// The loaded bounds are tracked too, so a dialog that stays maximized saves them again.
			_left = Left;
			_top = Top;
			_width = Width;
			_height = Height;


			// Column indexes follow the designer's AddRange order (Address, Module, Unit, Class,
			// Proc, Line). Each column gets its stored width, or the fallback when the tag is
			// absent.
			if (Regex.IsMatch(Data, "<CallStackAddressWidth>(\\d+)</CallStackAddressWidth>")) CallStackInfoList.Columns[0].Width = Int32.Parse(Regex.Match(Data, "<CallStackAddressWidth>(\\d+)</CallStackAddressWidth>").Groups[1].Value);
			else CallStackInfoList.Columns[0].Width = 80;
			if (Regex.IsMatch(Data, "<CallStackModuleWidth>(\\d+)</CallStackModuleWidth>")) CallStackInfoList.Columns[1].Width = Int32.Parse(Regex.Match(Data, "<CallStackModuleWidth>(\\d+)</CallStackModuleWidth>").Groups[1].Value);
			else CallStackInfoList.Columns[1].Width = 90;
			if (Regex.IsMatch(Data, "<CallStackUnitWidth>(\\d+)</CallStackUnitWidth>")) CallStackInfoList.Columns[2].Width = Int32.Parse(Regex.Match(Data, "<CallStackUnitWidth>(\\d+)</CallStackUnitWidth>").Groups[1].Value);
			else CallStackInfoList.Columns[2].Width = 90;
			if (Regex.IsMatch(Data, "<CallStackClassWidth>(\\d+)</CallStackClassWidth>")) CallStackInfoList.Columns[3].Width = Int32.Parse(Regex.Match(Data, "<CallStackClassWidth>(\\d+)</CallStackClassWidth>").Groups[1].Value);
			else CallStackInfoList.Columns[3].Width = 90;
			if (Regex.IsMatch(Data, "<CallStackProcMethodWidth>(\\d+)</CallStackProcMethodWidth>")) CallStackInfoList.Columns[4].Width = Int32.Parse(Regex.Match(Data, "<CallStackProcMethodWidth>(\\d+)</CallStackProcMethodWidth>").Groups[1].Value);
			else CallStackInfoList.Columns[4].Width = 200;
			if (Regex.IsMatch(Data, "<CallStackLineWidth>(\\d+)</CallStackLineWidth>")) CallStackInfoList.Columns[5].Width = Int32.Parse(Regex.Match(Data, "<CallStackLineWidth>(\\d+)</CallStackLineWidth>").Groups[1].Value);
			else CallStackInfoList.Columns[5].Width = 60;

			// Modules columns by index: Handle, Name, Description, Version, Size, Modified, Path.
			if (Regex.IsMatch(Data, "<ModulesHandleWidth>(\\d+)</ModulesHandleWidth>")) ModulesInfoList.Columns[0].Width = Int32.Parse(Regex.Match(Data, "<ModulesHandleWidth>(\\d+)</ModulesHandleWidth>").Groups[1].Value);
			else ModulesInfoList.Columns[0].Width = 100;
			if (Regex.IsMatch(Data, "<ModulesNameWidth>(\\d+)</ModulesNameWidth>")) ModulesInfoList.Columns[1].Width = Int32.Parse(Regex.Match(Data, "<ModulesNameWidth>(\\d+)</ModulesNameWidth>").Groups[1].Value);
			else ModulesInfoList.Columns[1].Width = 120;
			if (Regex.IsMatch(Data, "<ModulesDescriptionWidth>(\\d+)</ModulesDescriptionWidth>")) ModulesInfoList.Columns[2].Width = Int32.Parse(Regex.Match(Data, "<ModulesDescriptionWidth>(\\d+)</ModulesDescriptionWidth>").Groups[1].Value);
			else ModulesInfoList.Columns[2].Width = 250;
			if (Regex.IsMatch(Data, "<ModulesVersionWidth>(\\d+)</ModulesVersionWidth>")) ModulesInfoList.Columns[3].Width = Int32.Parse(Regex.Match(Data, "<ModulesVersionWidth>(\\d+)</ModulesVersionWidth>").Groups[1].Value);
			else ModulesInfoList.Columns[3].Width = 80;
			if (Regex.IsMatch(Data, "<ModulesSizeWidth>(\\d+)</ModulesSizeWidth>")) ModulesInfoList.Columns[4].Width = Int32.Parse(Regex.Match(Data, "<ModulesSizeWidth>(\\d+)</ModulesSizeWidth>").Groups[1].Value);
			else ModulesInfoList.Columns[4].Width = 60;
			if (Regex.IsMatch(Data, "<ModulesModifiedWidth>(\\d+)</ModulesModifiedWidth>")) ModulesInfoList.Columns[5].Width = Int32.Parse(Regex.Match(Data, "<ModulesModifiedWidth>(\\d+)</ModulesModifiedWidth>").Groups[1].Value);
			else ModulesInfoList.Columns[5].Width = 100;
			if (Regex.IsMatch(Data, "<ModulesPathWidth>(\\d+)</ModulesPathWidth>")) ModulesInfoList.Columns[6].Width = Int32.Parse(Regex.Match(Data, "<ModulesPathWidth>(\\d+)</ModulesPathWidth>").Groups[1].Value);
			else ModulesInfoList.Columns[6].Width = 350;

			// Processes columns by index: ID, Name, Description, Version, Memory, Priority,
			// Threads, Path.
			if (Regex.IsMatch(Data, "<ProcessesIDWidth>(\\d+)</ProcessesIDWidth>")) ProcessesInfoList.Columns[0].Width = Int32.Parse(Regex.Match(Data, "<ProcessesIDWidth>(\\d+)</ProcessesIDWidth>").Groups[1].Value);
			else ProcessesInfoList.Columns[0].Width = 60;
			if (Regex.IsMatch(Data, "<ProcessesNameWidth>(\\d+)</ProcessesNameWidth>")) ProcessesInfoList.Columns[1].Width = Int32.Parse(Regex.Match(Data, "<ProcessesNameWidth>(\\d+)</ProcessesNameWidth>").Groups[1].Value);
			else ProcessesInfoList.Columns[1].Width = 100;
			if (Regex.IsMatch(Data, "<ProcessesDescriptionWidth>(\\d+)</ProcessesDescriptionWidth>")) ProcessesInfoList.Columns[2].Width = Int32.Parse(Regex.Match(Data, "<ProcessesDescriptionWidth>(\\d+)</ProcessesDescriptionWidth>").Groups[1].Value);
			else ProcessesInfoList.Columns[2].Width = 200;
			if (Regex.IsMatch(Data, "<ProcessesVersionWidth>(\\d+)</ProcessesVersionWidth>")) ProcessesInfoList.Columns[3].Width = Int32.Parse(Regex.Match(Data, "<ProcessesVersionWidth>(\\d+)</ProcessesVersionWidth>").Groups[1].Value);
			else ProcessesInfoList.Columns[3].Width = 100;
			if (Regex.IsMatch(Data, "<ProcessesMemoryWidth>(\\d+)</ProcessesMemoryWidth>")) ProcessesInfoList.Columns[4].Width = Int32.Parse(Regex.Match(Data, "<ProcessesMemoryWidth>(\\d+)</ProcessesMemoryWidth>").Groups[1].Value);
			else ProcessesInfoList.Columns[4].Width = 100;
			if (Regex.IsMatch(Data, "<ProcessesPriorityWidth>(\\d+)</ProcessesPriorityWidth>")) ProcessesInfoList.Columns[5].Width = Int32.Parse(Regex.Match(Data, "<ProcessesPriorityWidth>(\\d+)</ProcessesPriorityWidth>").Groups[1].Value);
			else ProcessesInfoList.Columns[5].Width = 100;
			if (Regex.IsMatch(Data, "<ProcessesThreadsWidth>(\\d+)</ProcessesThreadsWidth>")) ProcessesInfoList.Columns[6].Width = Int32.Parse(Regex.Match(Data, "<ProcessesThreadsWidth>(\\d+)</ProcessesThreadsWidth>").Groups[1].Value);
			else ProcessesInfoList.Columns[6].Width = 60;
			if (Regex.IsMatch(Data, "<ProcessesPathWidth>(\\d+)</ProcessesPathWidth>")) ProcessesInfoList.Columns[7].Width = Int32.Parse(Regex.Match(Data, "<ProcessesPathWidth>(\\d+)</ProcessesPathWidth>").Groups[1].Value);
			else ProcessesInfoList.Columns[7].Width = 350;
		}
		/// <summary>
		/// Writes one tag per line, and the tag names must match exactly the patterns LoadFromFile
		/// searches for. File.CreateText replaces any existing file. The bounds come from the
		/// tracked fields, so a maximized window stores its state as 2 together with its last
		/// normal bounds.
		/// </summary>
		public void SaveToFile(string fileName) {
			fileName = NorteRenMisc.GetRealFileName(fileName);
			StreamWriter sw = File.CreateText(fileName);
			sw.WriteLine("<?xml version=\"1.0\"?>");
			sw.WriteLine("<AdvancedDialogLayout xmlns:xsi=\"http://www.w3.org/2001/XMLSchema-instance\" xmlns:xsd=\"http://www.w3.org/2001/XMLSchema\" xmlns=\"AdvancedDialogLayout\">");

			sw.WriteLine("  <FormState>" + (int)WindowState + "</FormState>");
			sw.WriteLine("  <FormLeft>" + _left + "</FormLeft>");
			sw.WriteLine("  <FormTop>" + _top + "</FormTop>");
			sw.WriteLine("  <FormWidth>" + _width + "</FormWidth>");
			sw.WriteLine("  <FormHeight>" + _height + "</FormHeight>");
			sw.WriteLine("  <CallStackAddressWidth>" + CallStackInfoList.Columns[0].Width + "</CallStackAddressWidth>");
			sw.WriteLine("  <CallStackModuleWidth>" + CallStackInfoList.Columns[1].Width + "</CallStackModuleWidth>");
			sw.WriteLine("  <CallStackUnitWidth>" + CallStackInfoList.Columns[2].Width + "</CallStackUnitWidth>");
			sw.WriteLine("  <CallStackClassWidth>" + CallStackInfoList.Columns[3].Width + "</CallStackClassWidth>");
			sw.WriteLine("  <CallStackProcMethodWidth>" + CallStackInfoList.Columns[4].Width + "</CallStackProcMethodWidth>");
			sw.WriteLine("  <CallStackLineWidth>" + CallStackInfoList.Columns[5].Width + "</CallStackLineWidth>");
			sw.WriteLine("  <ModulesHandleWidth>" + ModulesInfoList.Columns[0].Width + "</ModulesHandleWidth>");
			sw.WriteLine("  <ModulesNameWidth>" + ModulesInfoList.Columns[1].Width + "</ModulesNameWidth>");
			sw.WriteLine("  <ModulesDescriptionWidth>" + ModulesInfoList.Columns[2].Width + "</ModulesDescriptionWidth>");
			sw.WriteLine("  <ModulesVersionWidth>" + ModulesInfoList.Columns[3].Width + "</ModulesVersionWidth>");
			sw.WriteLine("  <ModulesSizeWidth>" + ModulesInfoList.Columns[4].Width + "</ModulesSizeWidth>");
			sw.WriteLine("  <ModulesModifiedWidth>" + ModulesInfoList.Columns[5].Width + "</ModulesModifiedWidth>");
			sw.WriteLine("  <ModulesPathWidth>" + ModulesInfoList.Columns[6].Width + "</ModulesPathWidth>");
			sw.WriteLine("  <ProcessesIDWidth>" + ProcessesInfoList.Columns[0].Width + "</ProcessesIDWidth>");
			sw.WriteLine("  <ProcessesNameWidth>" + ProcessesInfoList.Columns[1].Width + "</ProcessesNameWidth>");
			sw.WriteLine("  <ProcessesDescriptionWidth>" + ProcessesInfoList.Columns[2].Width + "</ProcessesDescriptionWidth>");
			sw.WriteLine("  <ProcessesVersionWidth>" + ProcessesInfoList.Columns[3].Width + "</ProcessesVersionWidth>");
			sw.WriteLine("  <ProcessesMemoryWidth>" + ProcessesInfoList.Columns[4].Width + "</ProcessesMemoryWidth>");
			sw.WriteLine("  <ProcessesPriorityWidth>" + ProcessesInfoList.Columns[5].Width + "</ProcessesPriorityWidth>");
			sw.WriteLine("  <ProcessesThreadsWidth>" + ProcessesInfoList.Columns[6].Width + "</ProcessesThreadsWidth>");
			sw.WriteLine("  <ProcessesPathWidth>" + ProcessesInfoList.Columns[7].Width + "</ProcessesPathWidth>");

			sw.WriteLine("</AdvancedDialogLayout>");
			sw.Close();
		}

		#region Form Events

		/// <summary>
		/// Runs after the constructor's UpdateLayout, so the tabs may already have been removed
		/// when this handler selects one.
		/// </summary>
		private void NorteRenDialog_Load(object sender, EventArgs e)
		{
			//Set transparent error icon
			((Bitmap)ErrorImage.Image).MakeTransparent(Color.FromArgb(255, 251, 82));

			//Set dialog-strings from CustomDialogText
			ExceptionTab.SelectedIndex = (int)ExceptData.InData.Options.ForegroundTab;
			Text = ExceptData.InData.Options.GetCustomText(MessageType.mtDialog_Caption);
			// The same button is captioned as Restart or Terminate depending on the configured
			// operation. restart_Click records that same operation.
			if (ExceptData.InData.Options.TerminateBtnOperation == TerminateBtnOperation.tbRestart)
				Restart.Text = ExceptData.InData.Options.GetCustomText(MessageType.mtDialog_RestartButtonCaption);
			else
				Restart.Text = ExceptData.InData.Options.GetCustomText(MessageType.mtDialog_TerminateButtonCaption);
			// When Restart is not visible, Help takes its left position so the row of buttons has
			// no gap.
			if (!Restart.Visible) Help.Left = Restart.Left;

			Help.Text = ExceptData.InData.Options.GetCustomText(MessageType.mtDialog_CustomButtonCaption);
			OK.Text = ExceptData.InData.Options.GetCustomText(MessageType.mtDialog_OKButtonCaption);
			// The "<< " prefix keeps the same form as the designer caption "<< &Details".
			Details.Text = "<< " + ExceptData.InData.Options.GetCustomText(MessageType.mtDialog_DetailsButtonCaption);

			TabGeneral.Text = ExceptData.InData.Options.GetCustomText(MessageType.mtDialog_GeneralCaption);
			GeneralInfoTitle.Text = ExceptData.InData.Options.GetCustomText(MessageType.mtDialog_GeneralHeader);

			TabCallStack.Text = ExceptData.InData.Options.GetCustomText(MessageType.mtDialog_CallStackCaption);
			CallStackInfoTitle.Text = ExceptData.InData.Options.GetCustomText(MessageType.mtDialog_CallStackHeader);

			TabModules.Text = ExceptData.InData.Options.GetCustomText(MessageType.mtDialog_ModulesCaption);
			ModulesInfoTitle.Text = ExceptData.InData.Options.GetCustomText(MessageType.mtDialog_ModulesHeader);

			TabProcesses.Text = ExceptData.InData.Options.GetCustomText(MessageType.mtDialog_ProcessesCaption);
			ProcessesInfoTitle.Text = ExceptData.InData.Options.GetCustomText(MessageType.mtDialog_ProcessesHeader);

			//Send message option is shown?
			SendErrorReport.Visible = IsSendOptionShowed();
			SendErrorReport.Text = ExceptData.InData.Options.GetCustomText(MessageType.mtDialog_SendMessage);

			//Send screenshot option is shown?
			SendErrorReportAttachScreenshot.Visible = IsSendScreenshotOptionShowed();
			SendErrorReportAttachScreenshot.Text = ExceptData.InData.Options.GetCustomText(MessageType.mtDialog_ScreenshotMessage);

			//Copy to Clipboard option
			CopyToClipboard.Text = ExceptData.InData.Options.GetCustomText(MessageType.mtDialog_CopyMessage);

			//shrink end panel
			if (!IsSendScreenshotOptionShowed() & String.IsNullOrEmpty(ExceptData.InData.Options.SupportURL))
				EndPanel.Height -= SendErrorReportAttachScreenshot.Height;

			//switch to the simple dialog unless the detailed mode is requested
			if ((ExceptData.InData.Options.ExceptionDialogOptions & ExceptionDialogOptions.edoShowInDetailedMode) != ExceptionDialogOptions.edoShowInDetailedMode) details_Click(null, null);
		}

		#endregion Form Events
		#region Public Methods

		/// <summary>
		/// Restores the saved layout first, then places the buttons and checkboxes through the
		/// base-class helpers, then fills the lists.
		/// </summary>
		public void UpdateLayout()
		{
			LoadFromFile("advanced.xml");
			ArrangeRestartControl(Restart);
			ArrangeHelpControl(Help);
			ArrangeSupportControl(SupportURL);

			// Right-aligns the support link 4 pixels from the panel's right edge. For example, a
			// 484-wide panel and a 116-wide link give Left = 364.
			SupportURL.Left = EndRightPanel.Width - SupportURL.Width - 4;
			ArrangeCopyControl(CopyToClipboard);
			ArrangeSendControl(SendErrorReport, SendErrorReportAttachScreenshot);
			ArrangeScreenshotControl(SendErrorReportAttachScreenshot);

			// The Details button is visible only when the edoShowDetailsButton flag is set.
			Details.Visible = (ExceptData.InData.Options.ExceptionDialogOptions & ExceptionDialogOptions.edoShowDetailsButton) == ExceptionDialogOptions.edoShowDetailsButton;

			// Clearing also removes the designer's sample row. This happens even when the tab is
			// removed below.
			ProcessesInfoList.Items.Clear();
			TabProcesses.Text = ExceptData.InData.Options.GetCustomText(MessageType.mtDialog_ProcessesCaption);
			// The single loProcessesInfo flag controls both the Processes tab and the Modules tab.
			if ((ExceptData.InData.Options.LogOptions & LogOptions.loProcessesInfo) == LogOptions.loProcessesInfo)
			{
				//Processes Info
				// Processes that have ended since the list was taken are already left out.
				Process[] processes = SystemInfo.GetProcessesInfo();
				// Array.Sort with a key array orders the processes by Id while keeping each key
				// paired with its process. For example, Ids 412, 4, 88 become 4, 88, 412.
				var processesIds = new int[processes.Length];
				for (int i = 0; i < processes.Length; i++) processesIds[i] = processes[i].Id;
				Array.Sort(processesIds, processes);
				foreach (var p in processes)
				{
					// A ListViewItem built from 8 strings has 8 subitems, and subitem 0 is the
					// item text, so SubItems[0..7] line up with the 8 columns.
					ListViewItem item = new ListViewItem(new string[8]);
					item.ImageIndex = 0;
					item.SubItems[0].Text = p.Id.ToString();
					item.SubItems[1].Text = p.ProcessName;
					// MainModule and PriorityClass can throw for processes the current one may not
					// open. Each field is guarded on its own, so one failure only blanks that
					// cell.
					try
					{
						if (p.MainModule != null) item.SubItems[2].Text = p.MainModule.FileVersionInfo.FileDescription;
					}
					catch
					{
						item.SubItems[2].Text = "";
					}
					try
					{
						if (p.MainModule != null) item.SubItems[3].Text = p.MainModule.FileVersionInfo.FileVersion;
					}
					catch
					{
						item.SubItems[3].Text = "";
					}
					// Integer division truncates the value. For example, 5,242,879 bytes shows as
					// "5119 Kb".
					item.SubItems[4].Text = (p.PrivateMemorySize64 / 1024) + " Kb";
					try
					{
						item.SubItems[5].Text = p.PriorityClass.ToString();
					}
					catch
					{
						item.SubItems[5].Text = "";
					}
					item.SubItems[6].Text = p.Threads.Count.ToString();
					try
					{
						if (p.MainModule != null)
							item.SubItems[7].Text = Regex.Match(p.MainModule.FileName, "(.+)\\\\").Groups[1].Value;
					}
					catch
					{
						item.SubItems[7].Text = "";
					}

					ProcessesInfoList.Items.Add(item);
				}

				//Modules Info
				// Clearing also removes the designer's sample row.
				ModulesInfoList.Items.Clear();
				// The module collection is copied into an array so it can be sorted by base
				// address, with Array.Sort keeping addresses and modules paired.
				ProcessModuleCollection modules = Process.GetCurrentProcess().Modules;
				var arrModules = new ProcessModule[modules.Count];
				for (int i = 0; i < arrModules.Length; i++)
					arrModules[i] = modules[i];
				var baseAddresses = new long[arrModules.Length];
				for (int i = 0; i < arrModules.Length; i++)
					baseAddresses[i] = arrModules[i].BaseAddress.ToInt64();
				Array.Sort(baseAddresses, arrModules);
				foreach (var m in arrModules)
				{
					ListViewItem item = new ListViewItem(new string[7]);
					item.ImageIndex = 0;
					// IntPtr.ToString gives the address in decimal, not hex.
					item.SubItems[0].Text = m.BaseAddress.ToString();
					item.SubItems[1].Text = m.ModuleName;
					item.SubItems[2].Text = m.FileVersionInfo.FileDescription;
					item.SubItems[3].Text = m.FileVersionInfo.FileVersion;
					// Modules without a file (Mono's "[In Memory] ..." names) get no size.
					item.SubItems[4].Text = File.Exists(m.FileName) ? (new FileInfo(m.FileName).Length / 1024) + " Kb" : "";
					item.SubItems[5].Text = File.GetLastWriteTime(m.FileName).ToString();
					// Uses the same last-backslash pattern as the process path to show only the
					// module's directory.
					item.SubItems[6].Text = Regex.Match(m.FileName, "(.+)\\\\").Groups[1].Value;

					ModulesInfoList.Items.Add(item);
				}
			}
			else {
				//Remove Processes tab
				ExceptionTab.TabPages.Remove(TabProcesses);

				//Remove Modules tab
				ExceptionTab.TabPages.Remove(TabModules);
			}

			// Each exception in the InnerException chain gets its own ListView group, keyed by its
			// hash code and headed "Type - Message". The outermost exception comes first.
			CallStackInfoList.Items.Clear();
			//Call Stack Info
			Exception ex = ExceptData.InData.Error;
			bool showLineNumbersWarning = true;
			while (ex != null)
			{
				ListViewGroup group = CallStackInfoList.Groups.Add(ex.GetHashCode().ToString(), ex.GetType() + " - " + ex.Message);
				StackTrace stackTrace = new StackTrace(ex, true);
				// An exception with no frames still gets its (empty) group before the loop moves
				// on to its inner exception.
				if (stackTrace.GetFrames() == null)
				{
					ex = ex.InnerException;
					continue;
				}
				foreach (StackFrame stackFrame in stackTrace.GetFrames())
				{
					MethodBase methodBase = stackFrame.GetMethod();
					// A frame whose method the runtime cannot resolve (Mono) has no row.
					if (methodBase == null) continue;
					string methodName = methodBase.Name;
					string methodClassName;
					// Methods without a declaring type are shown under "[External]".
					if (methodBase.DeclaringType == null) methodClassName = "[External]";
					else methodClassName = methodBase.DeclaringType.Namespace + "." + methodBase.DeclaringType.Name;
					ParameterInfo[] methodParameters = methodBase.GetParameters();
					// isFirstParameter is true only before the first parameter, so ", " goes between
					// parameters. The result looks like "Run(Int32 count, String name)".
					bool isFirstParameter = true;
					// isFirstParameter is set to false after the first parameter, so ", " is added
					// only between parameters. For example, "Run" with two parameters gives
					// "Run(Int32 count, String name)".
					methodName += "(";
					foreach (ParameterInfo methodParameter in methodParameters)
					{
						if (!isFirstParameter)
						{
							methodName += ", ";
						}
						isFirstParameter = false;
						methodName += methodParameter.ParameterType.Name + " " + methodParameter.Name;
					}
					methodName += ")";
					string fileName = System.IO.Path.GetFileName(stackFrame.GetFileName());
					// Without a source file name from debug data, the name after the module path's
					// last backslash is used instead. For example, "C:\app\Lib.dll" gives
					// "Lib.dll", and a path with no backslash gives an empty string.
					if (String.IsNullOrEmpty(fileName))
					{
						fileName = methodBase.Module.FullyQualifiedName;
						if (fileName != null) fileName = Regex.Match(fileName, ".+\\\\(.+)").Groups[1].Value;
					}
					string line = stackFrame.GetFileLineNumber().ToString();
					showLineNumbersWarning = showLineNumbersWarning && (line == "0");
					string column = stackFrame.GetFileColumnNumber().ToString();
					string source = ex.Source;
					// Only an empty Source is replaced, and a null one is left as is. The domain's
					// file name is cut at the first ", ", so "Tool.exe, extra" becomes "Tool.exe".
					if (source == "")
					{
						source = System.IO.Path.GetFileName(AppDomain.CurrentDomain.FriendlyName);
						int n = source.IndexOf(", ");
						if (n >= 0) source = source.Remove(n, source.Length - n);
					}

					//CallStack Item
					ListViewItem item = new ListViewItem(new string[6]);
					// Index 3 is the image keyed "setup.ico" in SmallImageList.
					item.ImageIndex = 3;
					// The IL offset is shown as 8 hex digits. For example, offset 26 shows as
					// "0000001A".
					item.SubItems[0].Text = stackFrame.GetILOffset().ToString("X8");
					item.SubItems[1].Text = source;
					item.SubItems[2].Text = fileName;
					item.SubItems[3].Text = methodClassName;
					item.SubItems[4].Text = methodName;
					// The "line[column]" format, such as "147[60]", is parsed back by
					// CallStackInfoList_MouseDoubleClick. Both places must change together.
					if (line != "0") item.SubItems[5].Text = line + "[" + column + "]";
					else item.SubItems[5].Text = "";

					// The item goes both into its group and into the list's Items. A group only
					// shows items that also belong to the ListView.
					group.Items.Add(item);
					CallStackInfoList.Items.Add(item);
				}
				ex = ex.InnerException;
			}
			CallStackNumbersWarning.Visible = showLineNumbersWarning;

			// Passes the index of the last log entry, which is Count - 1.
			LogFileTextBox.Text = ExceptData.InData.Log.GetItemsGenerals(ExceptData.InData.Log.Count - 1);
		}

		#endregion Public Methods

		#region Control Events

		/// <summary>
		/// Switches to the simple view and copies the checkbox states both ways. Load also calls
		/// this with null arguments when detailed mode is not requested. This dialog ends with the
		/// simple dialog's result unless that is Cancel (Mono would show it again or keep it hidden
		/// and open).
		/// </summary>
		private void details_Click(object sender, EventArgs e)
		{
			// The simple dialog starts from this dialog's checkbox states.
			var messageBoxDialog = new MessageBoxDialog(ExceptData);
			messageBoxDialog.CheckBox_SendChecked = SendErrorReport.Checked;
			messageBoxDialog.CheckBox_AttachScreenshotChecked = SendErrorReportAttachScreenshot.Checked;
			messageBoxDialog.CheckBox_CopyToClipboardChecked = CopyToClipboard.Checked;

			// This form is hidden while the modal simple dialog is shown. It comes back only when
			// that dialog returns Cancel.
			Visible = false;
			DialogResult result = messageBoxDialog.ShowDialog();
			if (result == DialogResult.Cancel)
				Visible = true;
			else
				DialogResult = result;
			// The states are copied back whatever the result. The screenshot box's Enabled is set
			// here as well, because assigning the same Checked value does not raise
			// CheckedChanged.
			SendErrorReport.Checked = messageBoxDialog.CheckBox_SendChecked;
			SendErrorReportAttachScreenshot.Checked = messageBoxDialog.CheckBox_AttachScreenshotChecked;
			SendErrorReportAttachScreenshot.Enabled = messageBoxDialog.CheckBox_SendChecked;
			CopyToClipboard.Checked = messageBoxDialog.CheckBox_CopyToClipboardChecked;
		}

		/// <summary>
		/// The dialog hides first so it is gone while the reproduce request and the send run. The
		/// output flags are set before DialogLauncher.RunSend receives ExceptData.
		/// </summary>
		private void OK_Click(object sender, EventArgs e)
		{
			Hide();
			ExceptData.OutData.CopyToClipboard = CopyToClipboard.Checked;
			ExceptData.OutData.SendError = SendErrorReport.Checked;
			ExceptData.OutData.SendScreenshot = SendErrorReportAttachScreenshot.Checked;
			// A reproduce description is asked for only when the loEventLog flag is set. The
			// request dialog is disposed once its text has been read.
			if ((ExceptData.InData.Options.LogOptions & LogOptions.loEventLog) == LogOptions.loEventLog)
			{
				var requestDialog = new RequestDialog(ExceptData.InData.Options.GetCustomText(MessageType.mtReproduceDialog_Caption), ExceptData.InData.Options.GetCustomText(MessageType.mtReproduceDialog_Request), ExceptData.InData.Options.GetCustomText(MessageType.mtReproduceDialog_OKButtonCaption));
				requestDialog.ShowDialog();
				ExceptData.OutData.ReproduceText = requestDialog.ReproduceText;
				requestDialog.Dispose();
			}
			DialogLauncher.RunSend(ExceptData);
			// Close raises FormClosed, which saves the layout.
			Close();
		}

		private void help_Click(object sender, EventArgs e)
		{
			// The dialog closes only when the custom-button notification returns true.
			if (ExceptionHandler.CallCustomButtonClickNotify())
				Close();
		}

		/// <summary>
		/// Records the choices and the configured terminate-or-restart operation, then closes.
		/// Unlike OK_Click, it does not call RunSend.
		/// </summary>
		private void restart_Click(object sender, EventArgs e)
		{
			ExceptData.OutData.CopyToClipboard = CopyToClipboard.Checked;
			ExceptData.OutData.SendError = SendErrorReport.Checked;
			ExceptData.OutData.SendScreenshot = SendErrorReportAttachScreenshot.Checked;
			ExceptData.OutData.TerminateOrRestart = ExceptData.InData.Options.TerminateBtnOperation;
			Close();
		}

		private void SendErrorReport_CheckedChanged(object sender, EventArgs e)
		{
			// The screenshot option can only be changed while sending is checked.
			SendErrorReportAttachScreenshot.Enabled = SendErrorReport.Checked;
		}

		private void NorteRenDialog_FormClosed(object sender, FormClosedEventArgs e)
		{
			// The layout is saved on every close, whichever button closed the dialog.
			SaveToFile("advanced.xml");
		}

		/// <summary>
		/// Updates the tracked bounds only in the Normal state, so maximizing or minimizing keeps
		/// the last normal size and position. The Move handler also calls this.
		/// </summary>
		private void NorteRenDialog_Resize(object sender, EventArgs e)
		{

			if (WindowState == FormWindowState.Normal)
			{
				_width = Width;
				_height = Height;
				_top = Top;
				_left = Left;
			}
		}

		/// <summary>
		/// Reads the focused row of the call stack list and sends its fields through
		/// TcpSender.SendMessage.
		/// </summary>
		private void CallStackInfoList_MouseDoubleClick(object sender, MouseEventArgs e)
		{
			ListView list = (ListView)sender;
			if (list == null) return;

			string address = list.FocusedItem.SubItems[0].Text;
			string module = list.FocusedItem.SubItems[1].Text;
			string unit = list.FocusedItem.SubItems[2].Text;
			string className = list.FocusedItem.SubItems[3].Text;
			string proc = list.FocusedItem.SubItems[4].Text;
			string srcLine = list.FocusedItem.SubItems[5].Text;
			// Splits the Line cell on both brackets. "147[60]" gives "147", "60" and "", so line =
			// 147 and col = 60. An empty cell gives 0 and 0.
			int line = !String.IsNullOrEmpty(srcLine) ? Int32.Parse(srcLine.Split('[', ']')[0]) : 0;
			int col = !String.IsNullOrEmpty(srcLine) ? Int32.Parse(srcLine.Split('[', ']')[1]) : 0;

			PridaDex.Ipc.TcpSender.SendMessage(module, unit, className, proc, line, col);
		}

		/// <summary>
		/// Moving the window records its position the same way resizing does.
		/// </summary>
		private void NorteRenDialog_Move(object sender, EventArgs e)
		{
			NorteRenDialog_Resize(sender, e);
		}

		#endregion

		/// <summary>
		/// The column order set here defines the indexes used by LoadFromFile, SaveToFile and the
		/// list-filling code. The sample rows added here are cleared by UpdateLayout, except the
		/// Modules row when its tab is removed.
		/// </summary>
		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(NorteRenDialog));
			this.MainTable = new System.Windows.Forms.TableLayoutPanel();
			this.TopPanel = new System.Windows.Forms.Panel();
			this.ErrorImage = new System.Windows.Forms.PictureBox();
			this.ErrorMessageTop = new System.Windows.Forms.Label();
			this.BottomPanel = new System.Windows.Forms.TableLayoutPanel();
			this.BottomCenterPanel = new System.Windows.Forms.Panel();
			this.OK = new System.Windows.Forms.Button();
			this.BottomRightPanel = new System.Windows.Forms.Panel();
			this.Details = new System.Windows.Forms.Button();
			this.BottomLeftPanel = new System.Windows.Forms.Panel();
			this.Help = new System.Windows.Forms.Button();
			this.Restart = new System.Windows.Forms.Button();
			this.CenterPanel = new System.Windows.Forms.Panel();
			this.ExceptionTab = new System.Windows.Forms.TabControl();
			this.TabGeneral = new System.Windows.Forms.TabPage();
			this.LogFileTextBox = new System.Windows.Forms.TextBox();
			this.GeneralInfoTitle = new System.Windows.Forms.Label();
			this.TabCallStack = new System.Windows.Forms.TabPage();
			this.tableLayoutPanel1 = new System.Windows.Forms.TableLayoutPanel();
			this.CallStackInfoTitle = new System.Windows.Forms.Label();
			this.CallStackInfoList = new System.Windows.Forms.ListView();
			this.Address = new System.Windows.Forms.ColumnHeader();
			this.Module = new System.Windows.Forms.ColumnHeader();
			this.Unit = new System.Windows.Forms.ColumnHeader();
			this.Class = new System.Windows.Forms.ColumnHeader();
			this.Proc = new System.Windows.Forms.ColumnHeader();
			this.Line = new System.Windows.Forms.ColumnHeader();
			this.SmallImageList = new System.Windows.Forms.ImageList(this.components);
			this.CallStackNumbersWarning = new System.Windows.Forms.Label();
			this.TabModules = new System.Windows.Forms.TabPage();
			this.ModulesInfoList = new System.Windows.Forms.ListView();
			this.ModuleHandle = new System.Windows.Forms.ColumnHeader();
			this.ModuleName = new System.Windows.Forms.ColumnHeader();
			this.Description = new System.Windows.Forms.ColumnHeader();
			this.Version = new System.Windows.Forms.ColumnHeader();
			this.ModuleSize = new System.Windows.Forms.ColumnHeader();
			this.Modified = new System.Windows.Forms.ColumnHeader();
			this.ModulePath = new System.Windows.Forms.ColumnHeader();
			this.ModulesInfoTitle = new System.Windows.Forms.Label();
			this.TabProcesses = new System.Windows.Forms.TabPage();
			this.ProcessesInfoList = new System.Windows.Forms.ListView();
			this.ID = new System.Windows.Forms.ColumnHeader();
			this.ProcessName = new System.Windows.Forms.ColumnHeader();
			this.ProcessDescription = new System.Windows.Forms.ColumnHeader();
			this.ProcessVersion = new System.Windows.Forms.ColumnHeader();
			this.Memory = new System.Windows.Forms.ColumnHeader();
			this.Priority = new System.Windows.Forms.ColumnHeader();
			this.Threads = new System.Windows.Forms.ColumnHeader();
			this.ProcessPath = new System.Windows.Forms.ColumnHeader();
			this.ProcessesInfoTitle = new System.Windows.Forms.Label();
			this.EndPanel = new System.Windows.Forms.Panel();
			this.EndTable = new System.Windows.Forms.TableLayoutPanel();
			this.EndRightPanel = new System.Windows.Forms.Panel();
			this.SupportURL = new System.Windows.Forms.LinkLabel();
			this.CopyToClipboard = new System.Windows.Forms.CheckBox();
			this.EndLeftPanel = new System.Windows.Forms.Panel();
			this.SendErrorReportAttachScreenshot = new System.Windows.Forms.CheckBox();
			this.SendErrorReport = new System.Windows.Forms.CheckBox();
			this.MainTable.SuspendLayout();
			this.TopPanel.SuspendLayout();
			((System.ComponentModel.ISupportInitialize)(this.ErrorImage)).BeginInit();
			this.BottomPanel.SuspendLayout();
			this.BottomCenterPanel.SuspendLayout();
			this.BottomRightPanel.SuspendLayout();
			this.BottomLeftPanel.SuspendLayout();
			this.CenterPanel.SuspendLayout();
			this.ExceptionTab.SuspendLayout();
			this.TabGeneral.SuspendLayout();
			this.TabCallStack.SuspendLayout();
			this.tableLayoutPanel1.SuspendLayout();
			this.TabModules.SuspendLayout();
			this.TabProcesses.SuspendLayout();
			this.EndPanel.SuspendLayout();
			this.EndTable.SuspendLayout();
			this.EndRightPanel.SuspendLayout();
			this.EndLeftPanel.SuspendLayout();
			this.SuspendLayout();
			// 
			// MainTable
			// 
			this.MainTable.AutoSize = true;
			this.MainTable.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
			this.MainTable.ColumnCount = 1;
			this.MainTable.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
			this.MainTable.Controls.Add(this.TopPanel, 0, 0);
			this.MainTable.Controls.Add(this.BottomPanel, 0, 2);
			this.MainTable.Controls.Add(this.CenterPanel, 0, 1);
			this.MainTable.Controls.Add(this.EndPanel, 0, 3);
			this.MainTable.Dock = System.Windows.Forms.DockStyle.Fill;
			this.MainTable.Location = new System.Drawing.Point(0, 0);
			this.MainTable.Name = "MainTable";
			this.MainTable.RowCount = 4;
			this.MainTable.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 45F));
			this.MainTable.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
			this.MainTable.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 36F));
			this.MainTable.RowStyles.Add(new System.Windows.Forms.RowStyle());
			this.MainTable.Size = new System.Drawing.Size(968, 585);
			this.MainTable.TabIndex = 0;
			// 
			// TopPanel
			// 
			this.TopPanel.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
			this.TopPanel.Controls.Add(this.ErrorImage);
			this.TopPanel.Controls.Add(this.ErrorMessageTop);
			this.TopPanel.Dock = System.Windows.Forms.DockStyle.Fill;
			this.TopPanel.Location = new System.Drawing.Point(3, 3);
			this.TopPanel.Name = "TopPanel";
			this.TopPanel.Size = new System.Drawing.Size(962, 39);
			this.TopPanel.TabIndex = 0;
			// 
			// ErrorImage
			// 
			this.ErrorImage.Image = global::PridaDex.Properties.Resources.Error;
			this.ErrorImage.Location = new System.Drawing.Point(5, 5);
			this.ErrorImage.Name = "ErrorImage";
			this.ErrorImage.Size = new System.Drawing.Size(32, 32);
			this.ErrorImage.TabIndex = 1;
			this.ErrorImage.TabStop = false;
			// 
			// ErrorMessageTop
			// 
			this.ErrorMessageTop.Dock = System.Windows.Forms.DockStyle.Fill;
			this.ErrorMessageTop.Location = new System.Drawing.Point(0, 0);
			this.ErrorMessageTop.Name = "ErrorMessageTop";
			this.ErrorMessageTop.Size = new System.Drawing.Size(962, 39);
			this.ErrorMessageTop.TabIndex = 0;
			this.ErrorMessageTop.Text = "An error occurred during program execution.\r\n Please read the following informat" +
    "ion for further details.";
			this.ErrorMessageTop.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
			// 
			// BottomPanel
			// 
			this.BottomPanel.AutoSize = true;
			this.BottomPanel.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
			this.BottomPanel.ColumnCount = 3;
			this.BottomPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 33.33333F));
			this.BottomPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 33.33333F));
			this.BottomPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 33.33333F));
			this.BottomPanel.Controls.Add(this.BottomCenterPanel, 1, 0);
			this.BottomPanel.Controls.Add(this.BottomRightPanel, 2, 0);
			this.BottomPanel.Controls.Add(this.BottomLeftPanel, 0, 0);
			this.BottomPanel.Dock = System.Windows.Forms.DockStyle.Fill;
			this.BottomPanel.Location = new System.Drawing.Point(3, 512);
			this.BottomPanel.Name = "BottomPanel";
			this.BottomPanel.RowCount = 1;
			this.BottomPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
			this.BottomPanel.Size = new System.Drawing.Size(962, 30);
			this.BottomPanel.TabIndex = 1;
			// 
			// BottomCenterPanel
			// 
			this.BottomCenterPanel.AutoSize = true;
			this.BottomCenterPanel.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
			this.BottomCenterPanel.Controls.Add(this.OK);
			this.BottomCenterPanel.Dock = System.Windows.Forms.DockStyle.Fill;
			this.BottomCenterPanel.Location = new System.Drawing.Point(320, 0);
			this.BottomCenterPanel.Margin = new System.Windows.Forms.Padding(0);
			this.BottomCenterPanel.Name = "BottomCenterPanel";
			this.BottomCenterPanel.Size = new System.Drawing.Size(320, 30);
			this.BottomCenterPanel.TabIndex = 0;
			// 
			// OK
			// 
			this.OK.Anchor = System.Windows.Forms.AnchorStyles.Bottom;
			this.OK.Location = new System.Drawing.Point(126, 0);
			this.OK.Name = "OK";
			this.OK.Size = new System.Drawing.Size(75, 25);
			this.OK.TabIndex = 5;
			this.OK.Text = "&OK";
			this.OK.UseVisualStyleBackColor = true;
			this.OK.Click += new System.EventHandler(this.OK_Click);
			// 
			// BottomRightPanel
			// 
			this.BottomRightPanel.AutoSize = true;
			this.BottomRightPanel.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
			this.BottomRightPanel.Controls.Add(this.Details);
			this.BottomRightPanel.Dock = System.Windows.Forms.DockStyle.Fill;
			this.BottomRightPanel.Location = new System.Drawing.Point(640, 0);
			this.BottomRightPanel.Margin = new System.Windows.Forms.Padding(0);
			this.BottomRightPanel.Name = "BottomRightPanel";
			this.BottomRightPanel.Size = new System.Drawing.Size(322, 30);
			this.BottomRightPanel.TabIndex = 1;
			// 
			// Details
			// 
			this.Details.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
			this.Details.Location = new System.Drawing.Point(245, 0);
			this.Details.Name = "Details";
			this.Details.Size = new System.Drawing.Size(75, 25);
			this.Details.TabIndex = 10;
			this.Details.Text = "<< &Details";
			this.Details.UseVisualStyleBackColor = true;
			this.Details.Click += new System.EventHandler(this.details_Click);
			// 
			// BottomLeftPanel
			// 
			this.BottomLeftPanel.AutoSize = true;
			this.BottomLeftPanel.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
			this.BottomLeftPanel.Controls.Add(this.Help);
			this.BottomLeftPanel.Controls.Add(this.Restart);
			this.BottomLeftPanel.Dock = System.Windows.Forms.DockStyle.Fill;
			this.BottomLeftPanel.Location = new System.Drawing.Point(0, 0);
			this.BottomLeftPanel.Margin = new System.Windows.Forms.Padding(0);
			this.BottomLeftPanel.Name = "BottomLeftPanel";
			this.BottomLeftPanel.Size = new System.Drawing.Size(320, 30);
			this.BottomLeftPanel.TabIndex = 2;
			// 
			// Help
			// 
			this.Help.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
			this.Help.Location = new System.Drawing.Point(86, 0);
			this.Help.Name = "Help";
			this.Help.Size = new System.Drawing.Size(75, 25);
			this.Help.TabIndex = 10;
			this.Help.Text = "&Help";
			this.Help.UseVisualStyleBackColor = true;
			this.Help.Click += new System.EventHandler(this.help_Click);
			// 
			// Restart
			// 
			this.Restart.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
			this.Restart.Location = new System.Drawing.Point(1, 0);
			this.Restart.Name = "Restart";
			this.Restart.Size = new System.Drawing.Size(75, 25);
			this.Restart.TabIndex = 9;
			this.Restart.Text = "&Restart";
			this.Restart.UseVisualStyleBackColor = true;
			this.Restart.Click += new System.EventHandler(this.restart_Click);
			// 
			// CenterPanel
			// 
			this.CenterPanel.AutoSize = true;
			this.CenterPanel.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
			this.CenterPanel.Controls.Add(this.ExceptionTab);
			this.CenterPanel.Dock = System.Windows.Forms.DockStyle.Fill;
			this.CenterPanel.Location = new System.Drawing.Point(3, 48);
			this.CenterPanel.Name = "CenterPanel";
			this.CenterPanel.Size = new System.Drawing.Size(962, 458);
			this.CenterPanel.TabIndex = 2;
			// 
			// ExceptionTab
			// 
			this.ExceptionTab.Controls.Add(this.TabGeneral);
			this.ExceptionTab.Controls.Add(this.TabCallStack);
			this.ExceptionTab.Controls.Add(this.TabModules);
			this.ExceptionTab.Controls.Add(this.TabProcesses);
			this.ExceptionTab.Dock = System.Windows.Forms.DockStyle.Fill;
			this.ExceptionTab.Location = new System.Drawing.Point(0, 0);
			this.ExceptionTab.Name = "ExceptionTab";
			this.ExceptionTab.SelectedIndex = 0;
			this.ExceptionTab.Size = new System.Drawing.Size(962, 458);
			this.ExceptionTab.TabIndex = 0;
			// 
			// TabGeneral
			// 
			this.TabGeneral.Controls.Add(this.LogFileTextBox);
			this.TabGeneral.Controls.Add(this.GeneralInfoTitle);
			this.TabGeneral.Location = new System.Drawing.Point(4, 22);
			this.TabGeneral.Name = "TabGeneral";
			this.TabGeneral.Padding = new System.Windows.Forms.Padding(1, 2, 4, 4);
			this.TabGeneral.Size = new System.Drawing.Size(954, 432);
			this.TabGeneral.TabIndex = 4;
			this.TabGeneral.Text = "General";
			// 
			// LogFileTextBox
			// 
			this.LogFileTextBox.BackColor = System.Drawing.Color.White;
			this.LogFileTextBox.Dock = System.Windows.Forms.DockStyle.Fill;
			this.LogFileTextBox.Font = new System.Drawing.Font("Courier New", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.LogFileTextBox.Location = new System.Drawing.Point(1, 19);
			this.LogFileTextBox.Multiline = true;
			this.LogFileTextBox.Name = "LogFileTextBox";
			this.LogFileTextBox.ReadOnly = true;
			this.LogFileTextBox.ScrollBars = System.Windows.Forms.ScrollBars.Both;
			this.LogFileTextBox.Size = new System.Drawing.Size(949, 409);
			this.LogFileTextBox.TabIndex = 1;
			this.LogFileTextBox.WordWrap = false;
			// 
			// GeneralInfoTitle
			// 
			this.GeneralInfoTitle.AutoSize = true;
			this.GeneralInfoTitle.Dock = System.Windows.Forms.DockStyle.Top;
			this.GeneralInfoTitle.Location = new System.Drawing.Point(1, 2);
			this.GeneralInfoTitle.Name = "GeneralInfoTitle";
			this.GeneralInfoTitle.Padding = new System.Windows.Forms.Padding(0, 0, 0, 4);
			this.GeneralInfoTitle.Size = new System.Drawing.Size(103, 17);
			this.GeneralInfoTitle.TabIndex = 0;
			this.GeneralInfoTitle.Text = "General Information";
			// 
			// TabCallStack
			// 
			this.TabCallStack.Controls.Add(this.tableLayoutPanel1);
			this.TabCallStack.Location = new System.Drawing.Point(4, 22);
			this.TabCallStack.Name = "TabCallStack";
			this.TabCallStack.Padding = new System.Windows.Forms.Padding(1, 2, 4, 4);
			this.TabCallStack.Size = new System.Drawing.Size(954, 432);
			this.TabCallStack.TabIndex = 5;
			this.TabCallStack.Text = "Call Stack";
			// 
			// tableLayoutPanel1
			// 
			this.tableLayoutPanel1.ColumnCount = 1;
			this.tableLayoutPanel1.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
			this.tableLayoutPanel1.Controls.Add(this.CallStackInfoTitle, 0, 0);
			this.tableLayoutPanel1.Controls.Add(this.CallStackInfoList, 0, 2);
			this.tableLayoutPanel1.Controls.Add(this.CallStackNumbersWarning, 0, 1);
			this.tableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill;
			this.tableLayoutPanel1.Location = new System.Drawing.Point(1, 2);
			this.tableLayoutPanel1.Name = "tableLayoutPanel1";
			this.tableLayoutPanel1.RowCount = 3;
			this.tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 17F));
			this.tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 17F));
			this.tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
			this.tableLayoutPanel1.Size = new System.Drawing.Size(949, 426);
			this.tableLayoutPanel1.TabIndex = 4;
			// 
			// CallStackInfoTitle
			// 
			this.CallStackInfoTitle.AutoSize = true;
			this.CallStackInfoTitle.Dock = System.Windows.Forms.DockStyle.Fill;
			this.CallStackInfoTitle.Location = new System.Drawing.Point(3, 0);
			this.CallStackInfoTitle.Name = "CallStackInfoTitle";
			this.CallStackInfoTitle.Padding = new System.Windows.Forms.Padding(0, 0, 0, 4);
			this.CallStackInfoTitle.Size = new System.Drawing.Size(943, 17);
			this.CallStackInfoTitle.TabIndex = 1;
			this.CallStackInfoTitle.Text = "Call Stack Information";
			// 
			// CallStackInfoList
			// 
			this.CallStackInfoList.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
            this.Address,
            this.Module,
            this.Unit,
            this.Class,
            this.Proc,
            this.Line});
			this.CallStackInfoList.Dock = System.Windows.Forms.DockStyle.Fill;
			this.CallStackInfoList.FullRowSelect = true;
			this.CallStackInfoList.Items.AddRange(new System.Windows.Forms.ListViewItem[] {
            new System.Windows.Forms.ListViewItem(new string[] {
                        "7EHGTR47",
                        "USER32.DLL",
                        "Unit14.pas",
                        "TForm14",
                        "RaiseError",
                        "147[60]"}, "Dll.bmp")});
			this.CallStackInfoList.Location = new System.Drawing.Point(3, 37);
			this.CallStackInfoList.MultiSelect = false;
			this.CallStackInfoList.Name = "CallStackInfoList";
			this.CallStackInfoList.Size = new System.Drawing.Size(943, 386);
			this.CallStackInfoList.SmallImageList = this.SmallImageList;
			this.CallStackInfoList.TabIndex = 2;
			this.CallStackInfoList.UseCompatibleStateImageBehavior = false;
			this.CallStackInfoList.View = System.Windows.Forms.View.Details;
			this.CallStackInfoList.MouseDoubleClick += new System.Windows.Forms.MouseEventHandler(this.CallStackInfoList_MouseDoubleClick);
			// 
			// Address
			// 
			this.Address.Text = "Address";
			this.Address.Width = 80;
			// 
			// Module
			// 
			this.Module.Text = "Module";
			this.Module.Width = 90;
			// 
			// Unit
			// 
			this.Unit.Text = "File";
			this.Unit.Width = 90;
			// 
			// Class
			// 
			this.Class.Text = "Class";
			this.Class.Width = 90;
			// 
			// Proc
			// 
			this.Proc.Text = "Procedure/Method";
			this.Proc.Width = 200;
			// 
			// Line
			// 
			this.Line.Text = "Line";
			// 
			// SmallImageList
			// 
			this.SmallImageList.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("SmallImageList.ImageStream")));
			this.SmallImageList.TransparentColor = System.Drawing.Color.White;
			this.SmallImageList.Images.SetKeyName(0, "Dll.bmp");
			this.SmallImageList.Images.SetKeyName(1, "Pas.bmp");
			this.SmallImageList.Images.SetKeyName(2, "Vcl.bmp");
			this.SmallImageList.Images.SetKeyName(3, "setup.ico");
			this.SmallImageList.Images.SetKeyName(4, "App.ico");
			// 
			// CallStackNumbersWarning
			// 
			this.CallStackNumbersWarning.AutoEllipsis = true;
			this.CallStackNumbersWarning.AutoSize = true;
			this.CallStackNumbersWarning.BackColor = System.Drawing.Color.Red;
			this.CallStackNumbersWarning.Dock = System.Windows.Forms.DockStyle.Fill;
			this.CallStackNumbersWarning.ForeColor = System.Drawing.Color.White;
			this.CallStackNumbersWarning.Location = new System.Drawing.Point(3, 17);
			this.CallStackNumbersWarning.Name = "CallStackNumbersWarning";
			this.CallStackNumbersWarning.Size = new System.Drawing.Size(943, 17);
			this.CallStackNumbersWarning.TabIndex = 3;
			this.CallStackNumbersWarning.Text = "Call stack line numbers aren\'t shown because of incomplete debug data. If you want" +
    " NorteRen to display line numbers, please enable full debug data and include t" +
    "he PDB file in your deployment.";
			// 
			// TabModules
			// 
			this.TabModules.Controls.Add(this.ModulesInfoList);
			this.TabModules.Controls.Add(this.ModulesInfoTitle);
			this.TabModules.Location = new System.Drawing.Point(4, 22);
			this.TabModules.Name = "TabModules";
			this.TabModules.Padding = new System.Windows.Forms.Padding(1, 2, 4, 4);
			this.TabModules.Size = new System.Drawing.Size(954, 432);
			this.TabModules.TabIndex = 6;
			this.TabModules.Text = "Modules";
			// 
			// ModulesInfoList
			// 
			this.ModulesInfoList.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
            this.ModuleHandle,
            this.ModuleName,
            this.Description,
            this.Version,
            this.ModuleSize,
            this.Modified,
            this.ModulePath});
			this.ModulesInfoList.Dock = System.Windows.Forms.DockStyle.Fill;
			this.ModulesInfoList.FullRowSelect = true;
			this.ModulesInfoList.Items.AddRange(new System.Windows.Forms.ListViewItem[] {
            new System.Windows.Forms.ListViewItem(new string[] {
                        "00400021",
                        "Test.exe",
                        "Test Description",
                        "6.0.0.25",
                        "254 Kb",
                        "2008-11-20 10:00:25",
                        "C:Windows\\system32",
                        ""}, "App.ico")});
			this.ModulesInfoList.Location = new System.Drawing.Point(1, 19);
			this.ModulesInfoList.MultiSelect = false;
			this.ModulesInfoList.Name = "ModulesInfoList";
			this.ModulesInfoList.Size = new System.Drawing.Size(949, 409);
			this.ModulesInfoList.SmallImageList = this.SmallImageList;
			this.ModulesInfoList.TabIndex = 2;
			this.ModulesInfoList.UseCompatibleStateImageBehavior = false;
			this.ModulesInfoList.View = System.Windows.Forms.View.Details;
			// 
			// ModuleHandle
			// 
			this.ModuleHandle.Text = "Handle";
			this.ModuleHandle.Width = 100;
			// 
			// ModuleName
			// 
			this.ModuleName.Text = "Name";
			this.ModuleName.Width = 120;
			// 
			// Description
			// 
			this.Description.Text = "Description";
			this.Description.Width = 250;
			// 
			// Version
			// 
			this.Version.Text = "Version";
			this.Version.Width = 80;
			// 
			// ModuleSize
			// 
			this.ModuleSize.Text = "Size";
			// 
			// Modified
			// 
			this.Modified.Text = "Modified";
			this.Modified.Width = 100;
			// 
			// ModulePath
			// 
			this.ModulePath.Text = "Path";
			this.ModulePath.Width = 350;
			// 
			// ModulesInfoTitle
			// 
			this.ModulesInfoTitle.AutoSize = true;
			this.ModulesInfoTitle.Dock = System.Windows.Forms.DockStyle.Top;
			this.ModulesInfoTitle.Location = new System.Drawing.Point(1, 2);
			this.ModulesInfoTitle.Name = "ModulesInfoTitle";
			this.ModulesInfoTitle.Padding = new System.Windows.Forms.Padding(0, 0, 0, 4);
			this.ModulesInfoTitle.Size = new System.Drawing.Size(105, 17);
			this.ModulesInfoTitle.TabIndex = 1;
			this.ModulesInfoTitle.Text = "Modules Information";
			// 
			// TabProcesses
			// 
			this.TabProcesses.Controls.Add(this.ProcessesInfoList);
			this.TabProcesses.Controls.Add(this.ProcessesInfoTitle);
			this.TabProcesses.Location = new System.Drawing.Point(4, 22);
			this.TabProcesses.Name = "TabProcesses";
			this.TabProcesses.Padding = new System.Windows.Forms.Padding(1, 2, 4, 4);
			this.TabProcesses.Size = new System.Drawing.Size(954, 432);
			this.TabProcesses.TabIndex = 7;
			this.TabProcesses.Text = "Processes";
			// 
			// ProcessesInfoList
			// 
			this.ProcessesInfoList.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
            this.ID,
            this.ProcessName,
            this.ProcessDescription,
            this.ProcessVersion,
            this.Memory,
            this.Priority,
            this.Threads,
            this.ProcessPath});
			this.ProcessesInfoList.Dock = System.Windows.Forms.DockStyle.Fill;
			this.ProcessesInfoList.FullRowSelect = true;
			this.ProcessesInfoList.Items.AddRange(new System.Windows.Forms.ListViewItem[] {
            new System.Windows.Forms.ListViewItem(new string[] {
                        "45",
                        "System",
                        "No description",
                        "6.0.3",
                        "5024 Kb",
                        "High",
                        "12",
                        "C:\\WINDOWS"}, "Vcl.bmp")});
			this.ProcessesInfoList.Location = new System.Drawing.Point(1, 19);
			this.ProcessesInfoList.MultiSelect = false;
			this.ProcessesInfoList.Name = "ProcessesInfoList";
			this.ProcessesInfoList.Size = new System.Drawing.Size(949, 409);
			this.ProcessesInfoList.SmallImageList = this.SmallImageList;
			this.ProcessesInfoList.TabIndex = 2;
			this.ProcessesInfoList.UseCompatibleStateImageBehavior = false;
			this.ProcessesInfoList.View = System.Windows.Forms.View.Details;
			// 
			// ID
			// 
			this.ID.Text = "ID";
			// 
			// ProcessName
			// 
			this.ProcessName.Text = "Name";
			this.ProcessName.Width = 100;
			// 
			// ProcessDescription
			// 
			this.ProcessDescription.Text = "Description";
			this.ProcessDescription.Width = 200;
			// 
			// ProcessVersion
			// 
			this.ProcessVersion.Text = "Version";
			this.ProcessVersion.Width = 100;
			// 
			// Memory
			// 
			this.Memory.Text = "Memory";
			this.Memory.Width = 100;
			// 
			// Priority
			// 
			this.Priority.Text = "Priority";
			this.Priority.Width = 100;
			// 
			// Threads
			// 
			this.Threads.Text = "Threads";
			// 
			// ProcessPath
			// 
			this.ProcessPath.Text = "Path";
			this.ProcessPath.Width = 350;
			// 
			// ProcessesInfoTitle
			// 
			this.ProcessesInfoTitle.AutoSize = true;
			this.ProcessesInfoTitle.Dock = System.Windows.Forms.DockStyle.Top;
			this.ProcessesInfoTitle.Location = new System.Drawing.Point(1, 2);
			this.ProcessesInfoTitle.Name = "ProcessesInfoTitle";
			this.ProcessesInfoTitle.Padding = new System.Windows.Forms.Padding(0, 0, 0, 4);
			this.ProcessesInfoTitle.Size = new System.Drawing.Size(114, 17);
			this.ProcessesInfoTitle.TabIndex = 1;
			this.ProcessesInfoTitle.Text = "Processes Information";
			// 
			// EndPanel
			// 
			this.EndPanel.Controls.Add(this.EndTable);
			this.EndPanel.Dock = System.Windows.Forms.DockStyle.Fill;
			this.EndPanel.Location = new System.Drawing.Point(0, 545);
			this.EndPanel.Margin = new System.Windows.Forms.Padding(0);
			this.EndPanel.Name = "EndPanel";
			this.EndPanel.Size = new System.Drawing.Size(968, 40);
			this.EndPanel.TabIndex = 3;
			// 
			// EndTable
			// 
			this.EndTable.AutoSize = true;
			this.EndTable.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
			this.EndTable.ColumnCount = 2;
			this.EndTable.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
			this.EndTable.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
			this.EndTable.Controls.Add(this.EndRightPanel, 1, 0);
			this.EndTable.Controls.Add(this.EndLeftPanel, 0, 0);
			this.EndTable.Dock = System.Windows.Forms.DockStyle.Fill;
			this.EndTable.Location = new System.Drawing.Point(0, 0);
			this.EndTable.Name = "EndTable";
			this.EndTable.RowCount = 1;
			this.EndTable.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
			this.EndTable.Size = new System.Drawing.Size(968, 40);
			this.EndTable.TabIndex = 0;
			// 
			// EndRightPanel
			// 
			this.EndRightPanel.Controls.Add(this.SupportURL);
			this.EndRightPanel.Controls.Add(this.CopyToClipboard);
			this.EndRightPanel.Dock = System.Windows.Forms.DockStyle.Fill;
			this.EndRightPanel.Location = new System.Drawing.Point(484, 0);
			this.EndRightPanel.Margin = new System.Windows.Forms.Padding(0);
			this.EndRightPanel.Name = "EndRightPanel";
			this.EndRightPanel.Size = new System.Drawing.Size(484, 40);
			this.EndRightPanel.TabIndex = 0;
			// 
			// SupportURL
			// 
			this.SupportURL.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
			this.SupportURL.AutoSize = true;
			this.SupportURL.Font = new System.Drawing.Font("Tahoma", 8F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.SupportURL.Location = new System.Drawing.Point(365, 21);
			this.SupportURL.Margin = new System.Windows.Forms.Padding(3);
			this.SupportURL.Name = "SupportURL";
			this.SupportURL.Size = new System.Drawing.Size(116, 13);
			this.SupportURL.TabIndex = 14;
			this.SupportURL.TabStop = true;
			this.SupportURL.Text = "Go to Support Page";
			this.SupportURL.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			// 
			// CopyToClipboard
			// 
			this.CopyToClipboard.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
			this.CopyToClipboard.AutoSize = true;
			this.CopyToClipboard.CheckAlign = System.Drawing.ContentAlignment.MiddleRight;
			this.CopyToClipboard.Location = new System.Drawing.Point(369, 3);
			this.CopyToClipboard.Name = "CopyToClipboard";
			this.CopyToClipboard.Size = new System.Drawing.Size(112, 17);
			this.CopyToClipboard.TabIndex = 13;
			this.CopyToClipboard.Text = "&Copy to Clipboard";
			this.CopyToClipboard.UseVisualStyleBackColor = true;
			// 
			// EndLeftPanel
			// 
			this.EndLeftPanel.Controls.Add(this.SendErrorReportAttachScreenshot);
			this.EndLeftPanel.Controls.Add(this.SendErrorReport);
			this.EndLeftPanel.Dock = System.Windows.Forms.DockStyle.Fill;
			this.EndLeftPanel.Location = new System.Drawing.Point(0, 0);
			this.EndLeftPanel.Margin = new System.Windows.Forms.Padding(0);
			this.EndLeftPanel.Name = "EndLeftPanel";
			this.EndLeftPanel.Size = new System.Drawing.Size(484, 40);
			this.EndLeftPanel.TabIndex = 1;
			// 
			// SendErrorReportAttachScreenshot
			// 
			this.SendErrorReportAttachScreenshot.AutoSize = true;
			this.SendErrorReportAttachScreenshot.Location = new System.Drawing.Point(22, 21);
			this.SendErrorReportAttachScreenshot.Name = "SendErrorReportAttachScreenshot";
			this.SendErrorReportAttachScreenshot.Size = new System.Drawing.Size(157, 17);
			this.SendErrorReportAttachScreenshot.TabIndex = 14;
			this.SendErrorReportAttachScreenshot.Text = "&Attach a Screenshot Image";
			this.SendErrorReportAttachScreenshot.UseVisualStyleBackColor = true;
			// 
			// SendErrorReport
			// 
			this.SendErrorReport.AutoSize = true;
			this.SendErrorReport.Location = new System.Drawing.Point(3, 3);
			this.SendErrorReport.Name = "SendErrorReport";
			this.SendErrorReport.Size = new System.Drawing.Size(157, 17);
			this.SendErrorReport.TabIndex = 13;
			this.SendErrorReport.Text = "&Send this error via Internet";
			this.SendErrorReport.UseVisualStyleBackColor = true;
			this.SendErrorReport.CheckedChanged += new System.EventHandler(this.SendErrorReport_CheckedChanged);
			// 
			// NorteRenDialog
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.ClientSize = new System.Drawing.Size(968, 585);
			this.Controls.Add(this.MainTable);
			this.Name = "NorteRenDialog";
			this.ShowIcon = false;
			this.StartPosition = System.Windows.Forms.FormStartPosition.Manual;
			this.Load += new System.EventHandler(this.NorteRenDialog_Load);
			this.FormClosed += new System.Windows.Forms.FormClosedEventHandler(this.NorteRenDialog_FormClosed);
			this.Move += new System.EventHandler(this.NorteRenDialog_Move);
			this.Resize += new System.EventHandler(this.NorteRenDialog_Resize);
			this.MainTable.ResumeLayout(false);
			this.MainTable.PerformLayout();
			this.TopPanel.ResumeLayout(false);
			((System.ComponentModel.ISupportInitialize)(this.ErrorImage)).EndInit();
			this.BottomPanel.ResumeLayout(false);
			this.BottomPanel.PerformLayout();
			this.BottomCenterPanel.ResumeLayout(false);
			this.BottomRightPanel.ResumeLayout(false);
			this.BottomLeftPanel.ResumeLayout(false);
			this.CenterPanel.ResumeLayout(false);
			this.ExceptionTab.ResumeLayout(false);
			this.TabGeneral.ResumeLayout(false);
			this.TabGeneral.PerformLayout();
			this.TabCallStack.ResumeLayout(false);
			this.tableLayoutPanel1.ResumeLayout(false);
			this.tableLayoutPanel1.PerformLayout();
			this.TabModules.ResumeLayout(false);
			this.TabModules.PerformLayout();
			this.TabProcesses.ResumeLayout(false);
			this.TabProcesses.PerformLayout();
			this.EndPanel.ResumeLayout(false);
			this.EndPanel.PerformLayout();
			this.EndTable.ResumeLayout(false);
			this.EndRightPanel.ResumeLayout(false);
			this.EndRightPanel.PerformLayout();
			this.EndLeftPanel.ResumeLayout(false);
			this.EndLeftPanel.PerformLayout();
			this.ResumeLayout(false);
			this.PerformLayout();

		}

		/// <summary>
		/// Disposes the components container, which owns SmallImageList, before the base form's own
		/// disposal.
		/// </summary>
		protected override void Dispose(bool disposing)
		{
			if (disposing && (components != null))
			{
				components.Dispose();
			}
			base.Dispose(disposing);
		}

		private System.Windows.Forms.TableLayoutPanel MainTable;
		private System.Windows.Forms.Panel TopPanel;
		private System.Windows.Forms.Label ErrorMessageTop;
		private System.Windows.Forms.PictureBox ErrorImage;
		private System.Windows.Forms.TableLayoutPanel BottomPanel;
		private System.Windows.Forms.Panel BottomCenterPanel;
		private System.Windows.Forms.Button OK;
		private System.Windows.Forms.Panel BottomRightPanel;
		private System.Windows.Forms.Button Details;
		private System.Windows.Forms.Panel BottomLeftPanel;
		private System.Windows.Forms.Button Help;
		private System.Windows.Forms.Button Restart;
		private System.Windows.Forms.Panel CenterPanel;
		private System.Windows.Forms.TabControl ExceptionTab;
		private System.Windows.Forms.TabPage TabGeneral;
		private System.Windows.Forms.Label GeneralInfoTitle;
		private System.Windows.Forms.TabPage TabCallStack;
		private System.Windows.Forms.Label CallStackInfoTitle;
		private System.Windows.Forms.TabPage TabModules;
		private System.Windows.Forms.ListView ModulesInfoList;
		private System.Windows.Forms.ColumnHeader ModuleHandle;
		private System.Windows.Forms.ColumnHeader ModuleName;
		private System.Windows.Forms.ColumnHeader Description;
		private System.Windows.Forms.ColumnHeader Version;
		private System.Windows.Forms.ColumnHeader ModuleSize;
		private System.Windows.Forms.ColumnHeader Modified;
		private System.Windows.Forms.ColumnHeader ModulePath;
		private System.Windows.Forms.Label ModulesInfoTitle;
		private System.Windows.Forms.TabPage TabProcesses;
		private System.Windows.Forms.ListView ProcessesInfoList;
		private System.Windows.Forms.ColumnHeader ID;
		private System.Windows.Forms.ColumnHeader ProcessName;
		private System.Windows.Forms.ColumnHeader ProcessDescription;
		private System.Windows.Forms.ColumnHeader ProcessVersion;
		private System.Windows.Forms.ColumnHeader Memory;
		private System.Windows.Forms.ColumnHeader Priority;
		private System.Windows.Forms.ColumnHeader Threads;
		private System.Windows.Forms.ColumnHeader ProcessPath;
		private System.Windows.Forms.Label ProcessesInfoTitle;
		private System.Windows.Forms.Panel EndPanel;
		private System.Windows.Forms.TableLayoutPanel EndTable;
		private System.Windows.Forms.Panel EndRightPanel;
		private System.Windows.Forms.LinkLabel SupportURL;
		private System.Windows.Forms.CheckBox CopyToClipboard;
		private System.Windows.Forms.Panel EndLeftPanel;
		private System.Windows.Forms.CheckBox SendErrorReportAttachScreenshot;
		private System.Windows.Forms.CheckBox SendErrorReport;
		private System.Windows.Forms.ImageList SmallImageList;
		/// <summary>
		/// Container created in InitializeComponent for components such as SmallImageList, and
		/// released in Dispose.
		/// </summary>
		private System.ComponentModel.IContainer components = null;
		private System.Windows.Forms.TextBox LogFileTextBox;
		/// <summary>
		/// Red banner above the call stack list. UpdateLayout shows it when no frame has line
		/// numbers.
		/// </summary>
		private System.Windows.Forms.Label CallStackNumbersWarning;
		private System.Windows.Forms.TableLayoutPanel tableLayoutPanel1;
		private System.Windows.Forms.ListView CallStackInfoList;
		private System.Windows.Forms.ColumnHeader Address;
		private System.Windows.Forms.ColumnHeader Module;
		private System.Windows.Forms.ColumnHeader Unit;
		private System.Windows.Forms.ColumnHeader Class;
		private System.Windows.Forms.ColumnHeader Proc;
		private System.Windows.Forms.ColumnHeader Line;
	}
}
