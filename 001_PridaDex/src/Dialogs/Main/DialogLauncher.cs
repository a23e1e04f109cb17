/*
 * Shows the chosen error dialog for a captured exception and starts sending its report, either
 * inline or on a background thread. DisplayExceptionDialog takes a screenshot if the options ask
 * for one and builds log entries. It then picks an exception filter, works out which dialog to
 * show, and hands off to RunSend or to a dialog. It ends with ManageFilterRestart, which may exit
 * or restart the application. RunSend stores the report in a static field that
 * RunOnSeparatedThread reads, so the field has to be set before that check runs. The most recent
 * dialogs and send thread are also kept in static fields.
 */
namespace PridaDex.Dialogs.Main
{
    using System;
    using System.Windows.Forms;
    using System.Threading;
    using Dialogs.Main.NorteRen;
    using Dialogs.Main.MsStyle;
    using Dialogs.Main.MessageBox;
    public static class DialogLauncher
    {
        /// <summary>
        /// Each holds the last dialog created. A new one replaces and disposes it on every showing.
        /// </summary>
        public static NorteRenDialog _advanced;
        public static MSDialog _simple;
        /// <summary>
        /// Only the most recently started send thread is kept, so WaitThreadsToFinish can join just
        /// that one.
        /// </summary>
        private static Thread sendThread = null;
        /// <summary>
        /// Written by RunSend and read by RunOnSeparatedThread; it holds whichever report was
        /// passed to RunSend last.
        /// </summary>
        private static ExceptionData threadExceptData;

        /// <summary>
        /// Web reports always go to a background thread; otherwise the sndSendInSeparatedThread
        /// flag decides.
        /// </summary>
        private static bool RunOnSeparatedThread()
        {
            return threadExceptData.InData.IsWeb || (threadExceptData.InData.Options.CommonSendOptions &
                CommonSendOptions.sndSendInSeparatedThread) != 0;
        }

        public static void WaitThreadsToFinish()
        {
            if (sendThread != null)
                sendThread.Join();
        }

        public static void RunSend(ExceptionData exceptData)
        {
            threadExceptData = exceptData;
            // The check reads threadExceptData, which is why the assignment above has to come
            // first.
            if (RunOnSeparatedThread())
            {
                // The thread gets its own report, so a later RunSend cannot swap it.
                sendThread = new Thread(RunSendHandler);
                sendThread.Start(exceptData);
            }
            else
            {
                // When no thread is used, the caller blocks until SendMessage returns.
                RunSendHandler(exceptData);
            }
        }

        private static void RunSendHandler(object exceptData)
        {
            SendHandler handler = new SendHandler((ExceptionData)exceptData);
            handler.SendMessage();
        }

        /// <summary>
        /// Returns true whenever duplicate suppression is off. With suppression on, a report with
        /// no BugID is refused. Otherwise the report passes only if the index that FindItem returns
        /// for this BugID under key "2.7" is the last log entry. For example, with 5 entries a
        /// match at index 4 passes and a match at index 2 does not.
        /// </summary>
        public static bool CanSendAndSave(ExceptionData exceptData)
        {
            if ((exceptData.InData.Options.LogOptions & LogOptions.loNoDuplicateErrors) == 0)
                return true;
            else if (exceptData.InData.BugID == null || exceptData.InData.BugID.Length == 0)
            {
                return false;
            }
            else
            {
                int i = exceptData.InData.Log.FindItem(new string[] { "2.7" },
                    new string[] { exceptData.InData.BugID });

                return (i == exceptData.InData.Log.Count - 1);
            }
        }

        public static void DisplayExceptionDialog(ExceptionData exceptData)
        {
            NorteRenOptions options = exceptData.InData.Options;
            Exception e = exceptData.InData.Error;

            // The screenshot is taken before GenerateLogEntries runs, so the log is built after
            // the capture.
            ExceptionHandler.Profile("Screenshot", false);
            if ((options.CommonSendOptions & CommonSendOptions.sndSendScreenshot) != 0)
            {
                if ((options.CommonSendOptions & CommonSendOptions.sndUseOnlyActiveWindow) != 0)
                    Screenshot.CreateCurrentWindowScreenShot();
                else
                    Screenshot.CreateFullScreenShot();
            }
            Log.LogBuilder.GenerateLogEntries(ref exceptData);

            ExceptionHandler.Profile("Exception filter", false);

            string className = e.GetType().FullName;
            EurekaExceptionFilter filter = null;
            // Filters are only looked at when ActivateHandle is set. Matching needs the exact full
            // type name, so a filter for a base exception class does not match derived exceptions,
            // and the first active match wins.
            if (exceptData.InData.Options.ActivateHandle)
            {
                foreach (EurekaExceptionFilter item in options.ExceptionFilters)
                {
                    if ((item.Active) &&
                        (item.ExceptionClassName == className))
                    {
                        filter = item;
                        break;
                    }
                }
            }

            // With no match, a default filter is built whose dialog type is fdtUnchanged, so the
            // global ExceptionDialogType decides below. Its ActionType keeps whatever value the
            // constructor gives it.
            if (filter == null)
            {
                filter = new EurekaExceptionFilter();
                filter.DialogType = FilterDialogType.fdtUnchanged;
                filter.Active = true;
                filter.ExceptionClassName = e.GetType().FullName;
                filter.ExceptionMessage = "";
                filter.HandlerType = FilterHandlerType.fhtNorteRen;
            }
            else
            {
                // A non-empty filter message replaces the error text shown and reported; an empty
                // one keeps the original text.
                if (!String.IsNullOrEmpty(filter.ExceptionMessage))
                {
                    exceptData.InData.ErrorMessage = filter.ExceptionMessage;
                }
            }

            // Web reports, or a notify handler that returns false, skip every dialog: the report
            // is sent at once and the restart handling still runs.
            if (exceptData.InData.IsWeb ||
                !ExceptionHandler.CallExceptionActionNotifyEvent(EurekaActionType.atShowingExceptionInfo))
            {
                RunSend(exceptData);
                ManageFilterRestart(exceptData, filter);
                return;
            }

            // Noone customized it then we'll use the default.
            if (filter.DialogType == FilterDialogType.fdtUnchanged)
            {
                switch (options.ExceptionDialogType)
                {
                    case ExceptionDialogType.edtNone:
                        filter.DialogType = FilterDialogType.fdtNone;
                        break;

                    case ExceptionDialogType.edtMessageBox:
                        filter.DialogType = FilterDialogType.fdtMessageBox;
                        break;

                    case ExceptionDialogType.edtMSClassic:
                        filter.DialogType = FilterDialogType.fdtMSClassic;
                        break;

                    case ExceptionDialogType.edtNorteRen:
                        filter.DialogType = FilterDialogType.fdtNorteRen;
                        break;
                }
            }

            ExceptionHandler.Profile("Show exception dialog", false);
            // An ExceptionDialogType value not listed in the switch above leaves fdtUnchanged, and
            // no case here matches it. In that case nothing is shown or sent before
            // ManageFilterRestart.
            switch (filter.DialogType)
            {
                case FilterDialogType.fdtNone:
                    ExceptionHandler.Profile("No dialog", false);
                    RunSend(exceptData);
                    // The profiling section is closed before the message box, so the time spent
                    // waiting for the user is not counted.
                    ExceptionHandler.Profile("", true);
                    break;

                case FilterDialogType.fdtMessageBox:
                    ExceptionHandler.Profile("Messagebox", false);
                    exceptData.CheckData.ShowExceptionDialog = true;
                    ExceptionHandler.Profile("", true);
                    System.Windows.Forms.MessageBox.Show(exceptData.InData.ErrorMessage,
                        "An error occurred",
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Hand);
                    RunSend(exceptData);
                    break;

                case FilterDialogType.fdtMSClassic:
                    ExceptionHandler.Profile("Simple dialog", false);
                    exceptData.CheckData.ShowExceptionDialog = true;
                    createSimpleDialog(exceptData);
                    ExceptionHandler.Profile("", true);
                    // Retry from the simple dialog opens the advanced dialog.
                    // edoShowInDetailedMode is forced on only for that showing, and the user's
                    // setting is put back afterwards.
                    if (_simple.ShowDialog() == DialogResult.Retry)
                    {
                        ExceptionDialogOptions old = exceptData.InData.Options.ExceptionDialogOptions;
                        exceptData.InData.Options.ExceptionDialogOptions |= ExceptionDialogOptions.edoShowInDetailedMode;
                        createAdvancedDialog(exceptData);
                        _advanced.ShowDialog();
                        exceptData.InData.Options.ExceptionDialogOptions = old;
                    }
                    break;

                case FilterDialogType.fdtNorteRen:
                    ExceptionHandler.Profile("Advanced dialog", false);
                    exceptData.CheckData.ShowExceptionDialog = true;
                    createAdvancedDialog(exceptData);
                    ExceptionHandler.Profile("", true);
                    _advanced.ShowDialog();
                    break;
            }
            // By now the dialog may have set OutData.TerminateOrRestart, which takes priority over
            // the filter's action.
            ManageFilterRestart(exceptData, filter);
        }

        /// <summary>
        /// The filter's ActionType is used only when no terminate or restart choice has been made
        /// yet. For example, if the user pressed Restart (tbRestart), a filter with fatTerminate is
        /// ignored. Any remaining choice still needs the atTerminating notify handler to return
        /// true before Exit or Restart is called.
        /// </summary>
        private static void ManageFilterRestart(ExceptionData exceptData, EurekaExceptionFilter filter)
        {
            if (exceptData.InData.IsWeb)
                return;

            if (exceptData.OutData.TerminateOrRestart == TerminateBtnOperation.tbNone)
            {
                switch (filter.ActionType)
                {
                    case FilterActionType.fatRestart:
                        exceptData.OutData.TerminateOrRestart = TerminateBtnOperation.tbRestart;
                        break;

                    case FilterActionType.fatTerminate:
                        exceptData.OutData.TerminateOrRestart = TerminateBtnOperation.tbTerminate;
                        break;
                }
            }

            if (exceptData.OutData.TerminateOrRestart == TerminateBtnOperation.tbNone)
                return;

            if (!ExceptionHandler.CallExceptionActionNotifyEvent(EurekaActionType.atTerminating))
                return;

            if (exceptData.OutData.TerminateOrRestart == TerminateBtnOperation.tbTerminate)
                Application.Exit();
            else
                Application.Restart();
        }

        /// <summary>
        /// The previous dialog is disposed before being replaced, so only one advanced dialog
        /// exists at a time.
        /// </summary>
        private static void createAdvancedDialog(ExceptionData exceptData)
        {
            if (_advanced != null)
                _advanced.Dispose();
            _advanced = new NorteRenDialog(exceptData);
        }

        private static void createSimpleDialog(ExceptionData exceptData)
        {
            if (_simple != null)
                _simple.Dispose();
            _simple = new MSDialog(exceptData);
        }
    }
}
