using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Windows.Forms;
using System.Threading;
using System.Diagnostics;
using System.Reflection;
using PridaDex.Dialogs.Main;
using Microsoft.Win32;
using PridaDex.Log;
using PridaDex.Ipc;

namespace PridaDex {
  /// <summary>
  /// In case the application has a crash, stores the information about the crash.
  /// </summary>
  public class ExceptionInData {
    /// <summary>
    /// If true, the application is a web application
    /// </summary>
    public bool IsWeb;
    public Assembly ExceptionAssembly;
    /// <summary>
    /// Exception catched by NorteRen
    /// </summary>
    public Exception Error;
    /// <summary>
    /// Exception ID
    /// </summary>
    public string BugID;
    /// <summary>
    /// Exception message
    /// </summary>
    public string ErrorMessage;
    /// <summary>
    /// Optional, for communication with NorteRen Log Monitor
    /// </summary>
    public LogFile Log;
    /// <summary>
    /// NorteRen current options
    /// </summary>
    public NorteRenOptions Options;
    /// <summary>
    /// Modules loaded when this exception occured
    /// </summary>
    public ProcessModuleCollection ModulesList;
    /// <summary>
    /// Processes in memory when this exception occured
    /// </summary>
    public Process[] ProcessesList;
  }

  /// <summary>
  /// In case the application has a crash, stores the information about the crash.
  /// </summary>
  public class ExceptionOutData {
    /// <summary>
    /// Contains the crash information (call stack, SystemInfo, ect.)
    /// </summary>
    public string LogText;
    /// <summary>
    /// If true, sends the exception to the configured destination
    /// </summary>
    public bool SendError;
    /// <summary>
    /// If true, sends the screenshot to the destination
    /// </summary>
    public bool SendScreenshot;
    /// <summary>
    /// If true, sends the generated exception report to the clipboard
    /// </summary>
    public bool CopyToClipboard;
    /// <summary>
    /// If not tbNone, tries to restart the application after the exception dialog has been closed
    /// </summary>
    public TerminateBtnOperation TerminateOrRestart;
    /// <summary>
    /// If specified, adds this string to the exception report
    /// </summary>
    public string ReproduceText;
    /// <summary>
    /// If specified, adds this email to the exception report
    /// </summary>
    public string UserEmail;
  }

  /// <summary>
  /// In case the application has a crash, stores the current information to decide what subsistem should process the exception
  /// </summary>
  public class ExceptionCheckData {
    /// <summary>
    /// If true, a crash dialog will be shown to user, else exception is ignored
    /// </summary>
    public bool ShowExceptionDialog;
  }

  /// <summary>
  /// Group the three structures above
  /// </summary>
  public class ExceptionData {
    public ExceptionInData InData;
    public ExceptionOutData OutData;
    public ExceptionCheckData CheckData;
  }

  /// <summary>
  /// Class for processing the exceptions
  /// </summary>
  public static class ExceptionHandler {
    /// <summary>
    /// Get the current NorteRen options, defined by the user
    /// </summary>
    public static NorteRenOptions CurrentNorteRenOptions { get { return _currentOptions; } }

    /// <summary>
    /// Get a list of all the NorteRen Components. At each moment, only one NorteRen component per application can be active.
    /// </summary>
    public static List<NorteRen> NorteRenComponents {
      get { return _norteRenComponents; }
      set { _norteRenComponents = value; }
    }

		/// <summary>
		/// Last-resort report for failures inside NorteRen. Writing the dump file is best effort:
		/// write errors are ignored so the message box still appears, with No as the default.
		/// </summary>
		private static void NorteRenUnhandledException(Exception e) {
			string path = NorteRenMisc.GetNorteRenDataFolder() + "Error Logs";
			try {
				string dt = DateTime.Now.ToString("yyyy-MM-dd_HH-mm-ss");
				if (!Directory.Exists(path))
					Directory.CreateDirectory(path);
				StringBuilder sb = new StringBuilder("NorteRen.NET crash dump on: ");
				sb.Append(dt).AppendLine();
				sb.AppendLine("Exception message:");
				sb.AppendLine(e.Message);
				sb.AppendLine("Call stack:");
				sb.Append(e.StackTrace);
				string file = path + "/NorteRen_ErrorDump_" + dt + ".log";
				File.WriteAllText(file, sb.ToString());
			} catch {
			}
			if (MessageBox.Show(string.Format("NorteRen has encountered an internall error and a log is saved in\n{0}.\nDo you want to see the complete call stack now?\n", path),
				      "NorteRen.NET", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) == DialogResult.Yes) {
				MessageBox.Show(string.Format("{0}:\n{1}", e.Message, e.StackTrace), "NorteRen.NET");
			}
		}

    /// <summary>
    /// Serializes unhandledExceptionFunction, so exceptions from several threads are processed one
    /// at a time.
    /// </summary>
    private static Mutex _mutex = new Mutex();
    /// <summary>
    /// Non-null from the start, so the Call* methods never pass null. Each handled exception
    /// overwrites it for all threads.
    /// </summary>
    private static Exception _currentException = new Exception();          
    private static NorteRenOptions _currentOptions = new NorteRenOptions("");
    private static List<NorteRen> _norteRenComponents = new List<NorteRen>();

    /// <summary>
    /// Process the exception
    /// </summary>
    private static void threadExceptionHandler(object sender, ThreadExceptionEventArgs e) {
      try {
        exceptionAssembly = e.Exception.TargetSite.Module.Assembly;
        InternalHandleException(e.Exception, false);
      }
      catch (Exception e2) {
        NorteRenUnhandledException(e2);
      }
    }

    /// <summary>
    /// Process the exception
    /// </summary>
    private static void unhandledExceptionFunction(object sender, UnhandledExceptionEventArgs args) {
      _mutex.WaitOne();
      try {
        Exception e = (Exception)args.ExceptionObject;
        exceptionAssembly = e.TargetSite.Module.Assembly;
        InternalHandleException(e, false);
        // after page dialog is opened
        if (args.IsTerminating) {
          // IsTerminating means the runtime ends the process once this handler returns, so this
          // waits for the dialog threads and then exits with code 1.
          DialogLauncher.WaitThreadsToFinish();
          Environment.Exit(1);
        }
      }
      catch (Exception e2) {
        NorteRenUnhandledException(e2);
      }
      // Placed after the catch so the mutex is released even when handling fails.
      _mutex.ReleaseMutex();
    }

    /// <summary>
    /// Converts from plain text to HTML, replacing special characters
    /// </summary>
    public static string TextToHtml(string src) {
      // Null and empty give "". & must be escaped first, or "a<b" would become "a&amp;lt;b"
      // instead of "a&lt;b". Only "\r\n" gets a <br>; a lone "\n" is kept as is.
      if (src == null || src == "") return "";
      else
        return src.Replace("&", "&amp;").
                   Replace("\"", "&quot;").
                   Replace("'", "&#039;").
                   Replace("<", "&lt;").
                   Replace(">", "&gt;").
                   Replace("  ", "&nbsp;&nbsp;").
                   Replace("\r\n", "<br>\r\n");
    }
    
    private static Assembly exceptionAssembly = null;
    private static string CreateHTMLByLayout(string Layout, string Text, string Title) {
      // The placeholder is found case-insensitively and rewritten in its exact case, because the
      // Replace below is case-sensitive.
      int beginTag = Layout.ToLower().IndexOf("<%HTML_TAG%>".ToLower());
      if (beginTag > -1)
        Layout = Layout.Remove(beginTag, "<%HTML_TAG%>".Length).Insert(beginTag, "<%HTML_TAG%>");
      beginTag = Layout.ToLower().IndexOf("<title>");
      int endTag = Layout.ToLower().IndexOf("</title>");
      // A title element is prepended when <title> is missing or </title> comes before it.
      if (beginTag < 0 || endTag < beginTag)
        Layout = String.Format("<title>{0}</title>", Title) + Layout;
      string addedComment = String.Format("<!-- NorteRen ID: {0:x8} -->", (int)(4294967295L * new Random().Next()));
      // The report text is trimmed and HTML-escaped before insertion; the OK button returns to the
      // previous page.
      return Layout.Replace("<%HTML_TAG%>", TextToHtml(Text.Trim())) + addedComment + "<br>" +
          "<input type=button value=\"OK\" OnClick=\"history.go(-1)\" style=\"width:75;height25;z-index:100;font-style:normal;font-size:10pt;text-decoration:none;\">";
    }

    /// <summary>
    /// Activate the ExceptionHandler, call this function if you want that NorteRen can manage all exceptions
    /// </summary>
    public static void Activate() {
      Application.ThreadException += threadExceptionHandler;
      // SetUnhandledExceptionMode throws once the first window has been created, so Activate must
      // be called before any form is shown.
      Application.SetUnhandledExceptionMode(UnhandledExceptionMode.CatchException);
      AppDomain.CurrentDomain.UnhandledException += unhandledExceptionFunction;
      // In ASP.NET the options are looked up in the host's assembly, the one calling Activate.
      exceptionAssembly = Assembly.GetCallingAssembly();
      _currentOptions = extractOptionsFile();
    }

    /// <summary>
    /// Call the NorteRenComponent.CustomDataRequest for each instance
    /// </summary>
    public static void CallCustomDataRequest(FieldList dataFields) {
      // All components get the same dataFields in registration order, so later handlers see the
      // entries added by earlier ones.
      foreach (NorteRen comp in NorteRenComponents)
        comp.CustomDataRequestInvoker(_currentException, _currentOptions, dataFields);
    }

    /// <summary>
    /// Call the NorteRenComponent.CustomWebFieldsRequest for each instance
    /// </summary>
    public static void CallCustomWebFieldsRequest(FieldList webFields) {
      foreach (NorteRen comp in NorteRenComponents)
        comp.CustomWebFieldsRequestInvoker(_currentException, _currentOptions, webFields);
    }

    /// <summary>
    /// Call the NorteRenComponent.CustomButtonClickNotify for each instance
    /// </summary>
    public static bool CallCustomButtonClickNotify() {
      bool res = false;
      bool closeDialog;
      foreach (NorteRen comp in NorteRenComponents) {
        closeDialog = false;
        comp.CustomButtonClickNotifyInvoker(_currentException, _currentOptions, ref closeDialog);
        if (closeDialog) res = true;
      }
      return res;
    }

    /// <summary>
    /// Call the NorteRenComponent.AttachedFilesRequest for each instance
    /// </summary>
    public static void CallAttachedFilesRequest(StringList attachedFiles) {
      foreach (NorteRen comp in NorteRenComponents)
        comp.AttachedFilesRequestInvoker(_currentException, _currentOptions, attachedFiles);
    }

    /// <summary>
    /// Call the NorteRenComponent.ExceptionErrorNotify for each instance
    /// </summary>
    public static bool CallExceptionErrorNotify(EurekaActionType action) {
      // The first component that sets Retry ends the loop; later components are not called.
      bool res;
      foreach (NorteRen comp in NorteRenComponents) {
        res = false;
        comp.ExceptionErrorNotifyInvoker(_currentException, _currentOptions, action, ref res);
        if (res) return true;
      }
      return false;
    }

    /// <summary>
    /// Call the NorteRenComponent.ExceptionActionNotify for each instance
    /// </summary>
    public static bool CallExceptionActionNotifyEvent(EurekaActionType action) {
      // Execute starts true for each component; the first veto returns false and skips the rest.
      bool res;
      foreach (NorteRen comp in NorteRenComponents) {
        res = true;
        comp.ExceptionActionNotifyInvoker(_currentException, _currentOptions, action, ref res);
        if (!res) return false;
      }
      return true;
    }

    /// <summary>
    /// Call the NorteRenComponent.ExceptionNotify for each instance
    /// </summary>
    public static bool CallExceptionNotifyEvent() {
      // Same veto rule for Handled: false from any component makes InternalHandleException return
      // null without building report data.
      bool res;
      foreach (NorteRen comp in NorteRenComponents) {
        res = true;
        comp.ExceptionNotifyInvoker(_currentException, _currentOptions, ref res);
        if (!res) return false;
      }
      return true;
    }

    private static bool _is_profiler_active = false;
    private static Dictionary<string, DateTime> _profiler_checkpoints = null;
    /// <summary>
    /// Finds an embedded resource whose name ends with the given name
    /// </summary>
    private static Stream extractResourceFile(string resourceName) {
      // Null or empty names give null. The first resource whose name ends with the given text,
      // ignoring case, is returned; the caller owns the stream.
      if (resourceName == null || resourceName.Length == 0) return null;

      // In ASP.NET the entry assembly is not the web application, so the assembly recorded by the
      // handler is searched instead.
      Assembly assembly = NorteRenMisc.IsAspNetApp() ? exceptionAssembly : Assembly.GetEntryAssembly();
      string[] names = assembly.GetManifestResourceNames();
      foreach (string name in names) {
        if (name.ToLower().EndsWith(resourceName.ToLower())) {
          return assembly.GetManifestResourceStream(name);
        }
      }
      return null;
    }

    /// <summary>
    /// Lookup order is a resource ending in .eof, then web.eof in the ASP.NET app root. Any
    /// failure, including a desktop app without the resource, falls back to default options.
    /// </summary>
    private static NorteRenOptions extractOptionsFile() {
      try {
        NorteRenOptions opts;

        Stream optsFile = extractResourceFile(".eof");
        if (optsFile != null)
          opts = new NorteRenOptions(optsFile);
        else {
          if (NorteRenMisc.IsAspNetApp())
            opts = new NorteRenOptions(Path.Combine(NorteRenMisc.AspNetAppRoot(), "web.eof"));
          else
            throw new Exception("No Options File Data");
        }
        return opts;
      }
      catch {
        return new NorteRenOptions("");
      }
    }

    /// <summary>
    /// Assign a function to the ExceptionHandler class to receive notification when an exception occurs.
    /// </summary>
    public static void HandleException(Exception error) {
      // This must run here, in the method the host calls, so that the recorded assembly is the
      // host's.
      exceptionAssembly = Assembly.GetCallingAssembly();
      if (NorteRenMisc.IsAspNetApp())
        HandleAspNetException(error);
      else
        HandleNotAspNetException(error);
    }

    /// <summary>
    /// Assign a function to the ExceptionHandler class to receive notification when an exception occurs called from the asp.net application
    /// </summary>
    private static void HandleAspNetException(Exception error) {
      // A null error means the server's last error, unwrapped to its base exception, as in an
      // Application_Error handler.
      if (error == null)
        error = System.Web.HttpContext.Current.Server.GetLastError().GetBaseException();

      // The web application's options (.eof resource or web.eof in its root) are read on each
      // error, once the host's assembly is recorded.
      NorteRenOptions opts = _currentOptions = extractOptionsFile();
      ExceptionData exceptionData = InternalHandleException(error, true);

      // Null when an ExceptionNotify handler vetoed; the response is left untouched.
      if (exceptionData == null) return;

      // Wait until the log text is produced
      do Thread.Sleep(10); while (exceptionData.OutData.LogText == "");

      string dialogText = exceptionData.OutData.LogText;
      string Layout = opts.HtmlLayout;
      string dialogCaption = exceptionData.InData.Options.GetCustomText(MessageType.mtDialog_Caption);

      // Fill html layout file and display it to the user
      string html = CreateHTMLByLayout(Layout, dialogText, dialogCaption);
      // Clear last error and display custom HTML
      System.Web.HttpContext.Current.Server.ClearError();
      System.Web.HttpContext.Current.Response.Write(html);

      try {
        // Response.End ends the request by aborting the thread, so an exception here is expected.
        System.Web.HttpContext.Current.Response.End();
      }
      catch { }
    }

    /// <summary>
    /// Assign a function to the ExceptionHandler class to receive notification when an exception occurs
    /// </summary>
    private static void HandleNotAspNetException(Exception ex) {
      InternalHandleException(ex, false);
    }

    /// <summary>
    /// Analyze the exception and start the thread which will do the processing work.
    /// Don't call this function manually; the handlers installed by Activate and HandleException call it
    /// </summary>
    private static ExceptionData InternalHandleException(Exception ex, bool isAspNet) {
      string[] commandLine = Environment.GetCommandLineArgs();
      // Read again on every exception. Profiling is on only when the first argument is exactly
      // /EL_PROFILE, and the checkpoints restart each time.
      _is_profiler_active = commandLine.Length > 1 && commandLine[1] == "/EL_PROFILE";

      if (_is_profiler_active) {
        _profiler_checkpoints = new Dictionary<string, DateTime>();
        _profiler_checkpoints.Add("Start", DateTime.Now);
      }

      // Set before the notify event, since every Call* method passes _currentException to the
      // handlers.
      _currentException = ex;
      if (!CallExceptionNotifyEvent()) return null;

      ExceptionData exceptionData = new ExceptionData();
      exceptionData.InData = new ExceptionInData();
      exceptionData.OutData = new ExceptionOutData();
      exceptionData.CheckData = new ExceptionCheckData();
      exceptionData.InData.ExceptionAssembly = exceptionAssembly;
      exceptionData.InData.IsWeb = isAspNet;
      exceptionData.InData.Error = _currentException;
      // GetExceptionID receives the partly filled data: fields assigned above are available to it,
      // those below are not.
      exceptionData.InData.BugID = SystemInfo.GetExceptionID(exceptionData);
      exceptionData.InData.ErrorMessage = exceptionData.InData.Error.Message;
      exceptionData.InData.Log = null;
      exceptionData.InData.Options = _currentOptions;
      exceptionData.InData.ModulesList = SystemInfo.GetLoadedModulesInfo();
      exceptionData.InData.ProcessesList = SystemInfo.GetProcessesInfo();

      // Must start as "": HandleAspNetException polls every 10 ms until the dialog side sets it to
      // something non-empty.
      exceptionData.OutData.LogText = "";
      exceptionData.OutData.CopyToClipboard = false;
      // Sending is on if either e-mail or web sending is configured; the screenshot also needs
      // sndSendScreenshot.
      exceptionData.OutData.SendError = _currentOptions.EMailSendMode != EmailSendMode.esmNoSend || _currentOptions.WebSendMode != WebSendMode.wsmNoSend;
      exceptionData.OutData.SendScreenshot = exceptionData.OutData.SendError && (_currentOptions.CommonSendOptions & CommonSendOptions.sndSendScreenshot) != 0;
      exceptionData.OutData.TerminateOrRestart = TerminateBtnOperation.tbNone;
      exceptionData.OutData.ReproduceText = "";
      exceptionData.OutData.UserEmail = "";

      exceptionData.CheckData.ShowExceptionDialog = false;
      
      if (_is_profiler_active) _profiler_checkpoints.Add("Initialization finished", DateTime.Now);

      // launch exception dialog
      DialogLauncher.DisplayExceptionDialog(exceptionData);

      return exceptionData;
    }

    /// <summary>
    /// Profile the application. Use it into the user application code to know how much time is needed between the calls.
    /// </summary>
    public static void Profile(string Action, bool isEnd) {
      // Checkpoint names must be unique because Dictionary.Add throws on duplicates. "Start",
      // "Initialization finished" and "Done" are already taken, so a second end call throws.
      if (_is_profiler_active && _profiler_checkpoints != null) {
        if (isEnd) {
          _profiler_checkpoints.Add("Done", DateTime.Now);
          string res = null;
          foreach (KeyValuePair<string, DateTime> pair in _profiler_checkpoints) {
            res += pair.Key + " : " + pair.Value + "\n";
          }
          MessageBox.Show(res, "NorteRen Profiler", MessageBoxButtons.OK, MessageBoxIcon.Information);
        }
        else
          _profiler_checkpoints.Add(Action, DateTime.Now);
      }
    }
  }
}
