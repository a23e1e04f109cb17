/*
 * Builds and delivers a bug report once an exception has been handled. SendMessage first adds to
 * the latest log entry, saves it and exports report details as environment variables. Then, if
 * sending is enabled and allowed, it packs the attachments into one zip and sends them by email
 * and over the web. ProcessOutData must run before RunSendMessage, because it fills the shared
 * attachments list and the logFile and screenShotFile paths that the later steps zip, send and
 * delete. An optional SendDialog runs its own message loop on a second thread and gets progress
 * from the private StatusChanged and DataSent events and from the shared Smtp instance.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Threading;
using System.Web;
using System.Windows.Forms;
using PridaDex.Dialogs.Send;
using PridaDex.Log;
using static PridaDex.Screenshot;
using ICSharpCode.SharpZipLib.Zip;

namespace PridaDex.Dialogs.Main
{
    /// <summary>
    /// Summary description for SendHandler.
    /// </summary>
    public class SendHandler
    {
        #region private members

        /// <summary>
        /// Holds the report state: InData carries the options, the log and the error, while OutData
        /// carries the user's choices (send, screenshot, email, reproduce text, clipboard) and the
        /// generated log text.
        /// </summary>
        ExceptionData _exceptData;

        #endregion

        #region Public properties and events

        public ExceptionData ExceptData
        {
            get { return _exceptData; }
            set { _exceptData = value; }
        }

        #region Send progress event

        /// <summary>
        /// Raised by SetSendState during HTTP and FTP uploads; CreateSendDialog subscribes the
        /// dialog's handlers, so when no dialog is shown both events have no subscribers and are
        /// skipped.
        /// </summary>
        private event EventHandler<StatusChangedEventArgs> StatusChanged;
        private event EventHandler<ProgressBarEventArgs> DataSent;

        #endregion

        #endregion;

        #region Public calls

        /// <summary>
        /// The data is only stored here; nothing is saved or sent until SendMessage is called.
        /// </summary>
        public SendHandler(ExceptionData exceptData)
        {
            ExceptData = exceptData;
        }

        /// <summary>
        /// ProcessOutData (log additions, log save, environment, clipboard) runs every time, while
        /// the actual sending happens only when IsRequiredSendMessage holds.
        /// </summary>
        public void SendMessage()
        {
            //=============================================================
            //Notify about showing of the exception dialog
            //=============================================================
            if (ExceptData.CheckData.ShowExceptionDialog)
            {
                ExceptionHandler.CallExceptionActionNotifyEvent(EurekaActionType.atShowedExceptionInfo);
            }
            //=============================================================

            ProcessOutData();

            // IsRequiredSendMessage is checked again here with the same inputs that ProcessOutData
            // used to decide whether to prepare attachments.
            if (IsRequiredSendMessage())
                RunSendMessage();
        }


        #endregion;

        #region Private Calls

        /// <summary>
        /// Shared by every SMTP send so that the dialog, once CreateSendDialog has attached to it,
        /// receives its status and progress events.
        /// </summary>
        private Smtp _smtp = new Smtp();
        /// <summary>
        /// Assigned on the dialog thread inside CreateSendDialog and read on this thread; it stays
        /// null when no dialog is shown, and the tracker senders receive it as it is.
        /// </summary>
        SendDialog sendDialog = null;

        /// <summary>
        /// Paths of files written for the report; an empty string means the file was not created,
        /// and RunSendMessage deletes only non-empty paths.
        /// </summary>
        private string logFile = "";
        private string xmlFile = "";
        private string zipFile = "";
        private string screenShotFile = "";
        /// <summary>
        /// Filled by ProcessOutData, extended by AddXmlFile and by the options' file list, then
        /// replaced by the single zip file in ZipAttachedFiles, so email and web uploads each carry
        /// only the zip.
        /// </summary>
        private readonly StringList attachments = new StringList();


        /// <summary>
        /// The XML copy is added before zipping so that it ends up inside the archive; email is
        /// sent first, then the web upload, and each result is reported on its own.
        /// </summary>
        private void RunSendMessage()
        {
            AddXmlFile();

            ZipAttachedFiles();

            // The dialog gets its own thread because Application.Run in CreateSendDialog blocks
            // until the form closes.
            if (IsRequiredShowSendDialog())
            {
                var showThreadSend = new Thread(CreateSendDialog);
                showThreadSend.Start();
                // Waits for the form's handle: a close posted before it exists would be dropped
                // and the dialog would stay open.
                while (showThreadSend.IsAlive && (sendDialog == null || !sendDialog.IsHandleCreated))
                    Thread.Sleep(10);
            }

            // Lets pending window messages of this thread be handled between the blocking send
            // steps.
            Application.DoEvents();

            //send email
            var emailResult = SendEmailMessage();

            // The email result is reported before the web send starts, so a message box can appear
            // while the progress dialog is still open.
            CheckSuccessSent(emailResult);

            Application.DoEvents();

            //send web
            string resMsg;
            HttpResponse resp;
            // resMsg and resp receive the upload's result message and the tracker response; only
            // the overall result is checked here.
            SendMsgResult webResult = SendWebMessage(out resMsg, out resp);

            CheckSuccessSent(webResult);

            Application.DoEvents();

            //Close form
            if (sendDialog != null && sendDialog.IsHandleCreated)
            {
                // The form belongs to the dialog thread, so the close is posted to it; closeDialog
                // sets the flag that lets FormClosing accept the close.
                sendDialog.BeginInvoke(new MethodInvoker(() => { sendDialog.closeDialog(); }));
            }

            // Temporary files are removed only after both sends have finished with them.
            if (screenShotFile != "") File.Delete(screenShotFile);
            if (zipFile != "") File.Delete(zipFile);

            // With the entire-log option, logFile points at the real log file from the options
            // rather than a temporary copy, so it must not be deleted.
            if ((ExceptData.InData.Options.CommonSendOptions & CommonSendOptions.sndSendEntireLog) == 0)
            {
                if (logFile != "") File.Delete(logFile);
            }

            if (xmlFile != "") File.Delete(xmlFile);
        }

        /// <summary>
        /// Writes the last log entry (index Log.Count - 1) as XML into the temp folder, named after
        /// the log file: a log file "app.el" gives "app.xml" there.
        /// </summary>
        private void AddXmlFile()
        {
            if ((ExceptData.InData.Options.CommonSendOptions & CommonSendOptions.sndSendXMLLogCopy) != 0)
            {
                xmlFile = Path.GetTempPath() + Path.GetFileNameWithoutExtension(ExceptData.InData.Options.LogFileName()) + ".xml";
                LogFileConverter.SaveAsXml(ExceptData.InData.Log,
                    ExceptData.InData.Log.Count - 1,
                    xmlFile);

                attachments.Add(xmlFile);
            }
        }

        /// <summary>
        /// Aborted sends stay silent; otherwise a success or failure box appears only when the
        /// show-message option bit is set, using the configured custom texts.
        /// </summary>
        private void CheckSuccessSent(SendMsgResult sendResult)
        {
            if (sendResult == SendMsgResult.srAbort)
                return;

            if ((ExceptData.InData.Options.CommonSendOptions & CommonSendOptions.sndShowSuccessFailureMsg) == 0)
                return;

            if (sendResult == SendMsgResult.srSent)
                System.Windows.Forms.MessageBox.Show(ExceptData.InData.Options.GetCustomText(MessageType.mtSend_SuccessMsg));
            else
                System.Windows.Forms.MessageBox.Show(ExceptData.InData.Options.GetCustomText(MessageType.mtSend_FailureMsg));
        }

        /// <summary>
        /// Sending needs all three: the user asked to send (SendError), at least one of web or
        /// email mode is active, and DialogLauncher.CanSendAndSave agrees.
        /// </summary>
        private bool IsRequiredSendMessage()
        {
            return ExceptData.OutData.SendError &&
                   (ExceptData.InData.Options.WebSendMode != WebSendMode.wsmNoSend ||
                    ExceptData.InData.Options.EMailSendMode != EmailSendMode.esmNoSend) &&
                   DialogLauncher.CanSendAndSave(ExceptData);
        }

        /// <summary>
        /// The progress dialog needs the send request plus the show-dialog option bit, and either a
        /// web mode or an email mode ordered after esmEmailClient in the enum; with only the email
        /// client active, no dialog is shown.
        /// </summary>
        private bool IsRequiredShowSendDialog()
        {
            return (ExceptData.OutData.SendError &&
                      (ExceptData.InData.Options.CommonSendOptions & CommonSendOptions.sndShowSendDialog) != 0
                    ) &&
                   (ExceptData.InData.Options.WebSendMode != WebSendMode.wsmNoSend ||
                    ExceptData.InData.Options.EMailSendMode > EmailSendMode.esmEmailClient
                   );
        }

        /// <summary>
        /// Works on the latest log entry throughout (index Log.Count - 1); the reproduce section,
        /// user email and custom data are added first, so they are part of LogText, the saved log
        /// and the clipboard copy made later.
        /// </summary>
        private void ProcessOutData()
        {
            //=============================================================
            //Create "Description to reproduce" section, if it need
            //=============================================================
            if (!String.IsNullOrEmpty(ExceptData.OutData.ReproduceText))
            {
                // The section gets a single field with an empty key holding the user's
                // reproduction text, titled with the reproduce dialog caption.
                var data = new Dictionary<string, string>();
                data.Add("", ExceptData.OutData.ReproduceText);
                ExceptData.InData.Log.AddNewSectionAndField(ExceptData.InData.Log.Count - 1, ExceptData.InData.Options.GetCustomText(MessageType.mtReproduceDialog_Caption), data);
            }
            //=============================================================


            //=============================================================
            //Set "User email" to log, if it exists
            //=============================================================
            if (!String.IsNullOrEmpty(ExceptData.OutData.UserEmail))
            {
                ExceptData.InData.Log.SetSingleLineItemValue("3.3", ExceptData.OutData.UserEmail, ExceptData.InData.Log.Count - 1);
            }
            //=============================================================


            //=============================================================
            //Add Custom data fields from delegae
            //=============================================================
            var customData = new FieldList();
            // The host application's delegate fills customData; the section call below is made
            // whether or not the delegate added any fields.
            ExceptionHandler.CallCustomDataRequest(customData);
            ExceptData.InData.Log.AddNewSectionAndField(ExceptData.InData.Log.Count - 1, ExceptData.InData.Options.GetCustomText(MessageType.mtLog_CustInfoHeader), customData);
            //=============================================================


            //=============================================================
            //Set log to output property
            //=============================================================
            ExceptData.OutData.LogText = ExceptData.InData.Log.GetSingleLogText(ExceptData.InData.Log.Count - 1);
            //=============================================================


            //=============================================================
            //Save Log File
            //=============================================================
            SaveLogFile();
            //=============================================================


            //=============================================================
            //Set Eureka variables into environment
            //=============================================================
            SetEnvironmentVariables();
            //=============================================================


            //=============================================================
            //Add attached files from delegate
            //=============================================================
            if (IsRequiredSendMessage())
            {
                // Cleared before the delegate fills it, so files from an earlier call are not
                // carried over.
                attachments.Clear();
                ExceptionHandler.CallAttachedFilesRequest(attachments);

                if ((ExceptData.InData.Options.CommonSendOptions & CommonSendOptions.sndSendEntireLog) != 0)
                {
                    // With the entire-log option the whole saved log file is attached as it is;
                    // otherwise only the latest entry is written to a temporary ".el" copy named
                    // after the log file.
                    logFile = ExceptData.InData.Options.LogFileName();
                }
                else
                {
                    //=============================================================
                    //Save Temporary Log file and add to attached files
                    //=============================================================
                    logFile = Path.GetTempPath() +
                              Path.GetFileNameWithoutExtension(ExceptData.InData.Options.LogFileName()) + ".el";
                    ExceptData.InData.Log.SaveLatest(logFile);
                    //=============================================================
                }

                // Whenever sending is required, the log file joins the attachments.
                attachments.Add(logFile);


                //=============================================================
                //Capture the screen image and add to attached files
                //=============================================================
                screenShotFile = "";
                // A screenshot is attached only when the user chose it and the screenshot option
                // bit is set; it is saved as PNG under a fixed name in the temp folder.
                if (ExceptData.OutData.SendScreenshot &&
                    (ExceptData.InData.Options.CommonSendOptions & CommonSendOptions.sndSendScreenshot) != 0
                )
                {
                    screenShotFile = Path.GetTempPath() + "Screenshot.png";
                    CapturedScreenshot.Save(screenShotFile);
                    attachments.Add(screenShotFile);
                }
                //=============================================================
            }
            //=============================================================

            //=============================================================
            //Copy Log to Clipboard
            //=============================================================
            if (ExceptData.OutData.CopyToClipboard) Clipboard.SetText(ExceptData.InData.Log.GetItem(ExceptData.InData.Log.Count - 1).Trim());
            //=============================================================
        }

        /// <summary>
        /// Exposes report details as process environment variables, so texts expanded with
        /// Environment.ExpandEnvironmentVariables, such as the email subject and message in
        /// SendEmailMessage, can refer to them, e.g. %_ExceptMsg%.
        /// </summary>
        private void SetEnvironmentVariables()
        {
            // A long log can exceed what Windows allows for one variable. The failure is ignored
            // so the remaining variables are still set. Mono takes any length, but then no program
            // can be started (E2BIG), so Windows' limit of 32767 characters is kept there too.
            try
            {
                if (ExceptData.InData.Log.Text.Length < 32767)
                    Environment.SetEnvironmentVariable("_BugReport",
                        ExceptData.InData.Log.Text);
            }
            catch
            {
            }

            Environment.SetEnvironmentVariable("_ExceptModuleDesc",
                SystemInfo.GetAssemblyDescription(ExceptData.InData.ExceptionAssembly));

            Environment.SetEnvironmentVariable("_ExceptModuleName",
                SystemInfo.GetAssemblyName(ExceptData.InData.ExceptionAssembly));

            Environment.SetEnvironmentVariable("_ExceptModuleVer",
                SystemInfo.GetExceptionModuleVersion(ExceptData));

            Environment.SetEnvironmentVariable("_ExceptMsg",
                ExceptData.InData.ErrorMessage);

            // Lets configured texts insert a line break through %_LineBreak% expansion.
            Environment.SetEnvironmentVariable("_LineBreak", Environment.NewLine);

            // The main-module variables describe the executing assembly; its description becomes
            // null when the assembly has no AssemblyDescriptionAttribute, through the ?. below.
            var descriptionAttribute = 
                (System.Reflection.AssemblyDescriptionAttribute)Attribute.GetCustomAttribute(
                    System.Reflection.Assembly.GetExecutingAssembly(), typeof(System.Reflection.AssemblyDescriptionAttribute));

            Environment.SetEnvironmentVariable("_MainModuleDesc", descriptionAttribute?.Description);
            // Keeps the text after the last backslash of the assembly location: "dir\sub\app.dll"
            // gives "app.dll"; with no backslash LastIndexOf returns -1 and the whole location is
            // kept.
            Environment.SetEnvironmentVariable("_MainModuleName", System.Reflection.Assembly.GetExecutingAssembly().Location.Substring(System.Reflection.Assembly.GetExecutingAssembly().Location.LastIndexOf("\\") + 1));
            Environment.SetEnvironmentVariable("_MainModuleVer", System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString());
        }

        /// <summary>
        /// Builds the name an attachment gets inside the zip, keeping the extension last: "log.el"
        /// with the computer-name option on machine PC1 becomes "log__PC1.el", and the date option
        /// then adds "__" and a 14-digit yyyyMMddHHmmss stamp before ".el".
        /// </summary>
        private string SingleZipFileName(string fileName)
        {
            string result = Path.GetFileName(fileName);

            if ((ExceptData.InData.Options.CommonSendOptions & CommonSendOptions.sndAddComputerNameInFileName) != 0)
            {
                result = Path.GetFileNameWithoutExtension(result) + "__" +
                         SystemInfo.GetMachineName() + Path.GetExtension(result);
            }

            if ((ExceptData.InData.Options.CommonSendOptions & CommonSendOptions.sndAddDateInFileName) != 0)
            {
                result = Path.GetFileNameWithoutExtension(result) + "__" +
                         DateTime.Now.ToString("yyyyMMddHHmmss") + Path.GetExtension(result);
            }

            return result;
        }


        /// <summary>
        /// Writes each listed file as one entry of a new zip at zipFilePath, named by
        /// SingleZipFileName and stamped with the current time; File.Create overwrites an existing
        /// file at that path.
        /// </summary>
        public void CreateZipFile(string zipFilePath, string password, StringList filesToAdd)
        {
            ZipOutputStream zipOutput =
                new ZipOutputStream(File.Create(zipFilePath));

            // Entries are encrypted when the options give a password; an empty one means none.
            zipOutput.Password = password;

            // Compression level 6 on SharpZipLib's 0 to 9 scale.
            zipOutput.SetLevel(6);

            // Files are copied in 256 KB chunks (262144 bytes).
            byte[] buffer = new byte[262144];

            foreach (string filePath in filesToAdd)
            {
                var newEntry = new ZipEntry(SingleZipFileName(filePath));
                newEntry.DateTime = DateTime.Now;
                zipOutput.PutNextEntry(newEntry);

                FileStream fileReader = File.OpenRead(filePath);

                int sourceBytes = 1;
                // sourceBytes starts at 1 so the body runs at least once; the loop ends after Read
                // returns 0, and that last zero-length Write adds nothing.
                while (sourceBytes > 0)
                {
                    sourceBytes = fileReader.Read(buffer, 0, buffer.Length);
                    zipOutput.Write(buffer, 0, sourceBytes);
                }

                fileReader.Close();
            }

            zipOutput.CloseEntry();
            // IsStreamOwner makes Close also close the FileStream from File.Create.
            zipOutput.IsStreamOwner = true;
            zipOutput.Close();
        }

        /// <summary>
        /// The options' file list is split on commas and semicolons, entries are trimmed, and only
        /// files that exist are added; missing paths are skipped without notice.
        /// </summary>
        private void ZipAttachedFiles()
        {
            //Add the files listed in the options to attached files.
            Char[] splitChar = { ',', ';' };
            String[] attachedArr = ExceptData.InData.Options.AttachedFiles.Split(splitChar, StringSplitOptions.RemoveEmptyEntries);

            foreach (String attachedStr in attachedArr)
            {
                String s = attachedStr.Trim();

                if (File.Exists(s)) attachments.Add(s);
            }


            //=============================================================
            //Zip Attached files
            //=============================================================
            zipFile = Path.GetTempPath() + "BugReport.zip";

            // The zip is written even when the list is empty, and the password from the options is
            // applied to its entries.
            CreateZipFile(zipFile,
                ExceptData.InData.Options.ZipPassword,
                attachments);
            //=============================================================

            attachments.Clear();
            // From here on attachments holds only the zip, which every email and HTTP/FTP mode
            // sends.
            attachments.Add(zipFile);
        }

        /// <summary>
        /// Returns false without saving when sending and saving are not allowed or the saving
        /// notification is declined; the file is written only with the SaveLogFile option, yet the
        /// saved notification fires either way.
        /// </summary>
        private bool SaveLogFile()
        {
            if (!DialogLauncher.CanSendAndSave(ExceptData)) return false;

            if (!ExceptionHandler.CallExceptionActionNotifyEvent(EurekaActionType.atSavingLogFile)) return false;

            try
            {
                if (ExceptData.InData.Options.SaveLogFile)
                    ExceptData.InData.Log.Save();

                ExceptionHandler.CallExceptionActionNotifyEvent(EurekaActionType.atSavedLogFile);

                return true;
            }
            catch
            {
                // On failure the error notification decides: true retries the whole method,
                // including both checks at its start, and false gives up.
                if (ExceptionHandler.CallExceptionErrorNotify(EurekaActionType.atSavingLogFile))
                {
                    return SaveLogFile();
                }

                return false;
            }
        }

        /// <summary>
        /// Uploads the attachments to the configured web target; wsmNoSend or a declined
        /// notification gives srAbort, which CheckSuccessSent keeps silent.
        /// </summary>
        private SendMsgResult SendWebMessage(out string resultMsg, out HttpResponse response)
        {
            resultMsg = "";
            response = default(HttpResponse);

            if (ExceptData.InData.Options.WebSendMode == WebSendMode.wsmNoSend)
            {
                return SendMsgResult.srAbort;
            }

            //=============================================================
            //Notify about Sending web message
            //=============================================================
            if (!ExceptionHandler.CallExceptionActionNotifyEvent(EurekaActionType.atSendingWebMessage))
                return SendMsgResult.srAbort;
            //=============================================================


            //=============================================================
            //Add Custom Fields for Web request from delegate
            //=============================================================
            var customWebFields = new FieldList();
            // Fields from the host's delegate go with every upload type.
            ExceptionHandler.CallCustomWebFieldsRequest(customWebFields);
            //=============================================================

            string dummy = "";
            // server, URL and port receive parts of WebURL from ElaborateUrl below; dummy collects
            // the parts not needed here.
            string server = "";
            string URL = "";
            int port = 0;

            resultMsg = "";


            //=============================================================
            //Split URL
            //=============================================================
            WebTools.ElaborateUrl(ExceptData.InData.Options.WebURL,
                ref dummy, ref dummy, ref dummy, ref server, ref URL, ref port);
            //=============================================================


            //=============================================================
            //Set proxy
            //=============================================================
            response = default(HttpResponse);

            string proxyUrl = null;

            if (!string.IsNullOrEmpty(ExceptData.InData.Options.ProxyURL))
            {
                // A proxy port of 0 becomes 80; proxyUrl, formatted as "host:port", is passed on
                // to the tracker senders.
                int proxyPort = ExceptData.InData.Options.ProxyPort == 0 ? 80 : ExceptData.InData.Options.ProxyPort;

                WebTools.SetProxyServer(ExceptData.InData.Options.ProxyURL, proxyPort);
                proxyUrl = string.Format("{0}:{1}", ExceptData.InData.Options.ProxyURL, proxyPort);

                // Proxy credentials are set when either the user ID or the password is non-empty.
                if (ExceptData.InData.Options.ProxyUserID != "" ||
                    ExceptData.InData.Options.ProxyPassword != "")
                    WebTools.SetProxyAuthenticationData(
                        ExceptData.InData.Options.ProxyUserID,
                        ExceptData.InData.Options.ProxyPassword);
            }
            //=============================================================


            //=============================================================
            //Send Web post message
            //=============================================================
            var sendRes = true;
            // HTTP and FTP set sendRes and leave sendReportRes at OK, while the tracker modes set
            // sendReportRes and leave sendRes true, so the combined check below depends only on
            // the mode actually used.
            SendResult sendReportRes = SendResult.OK;


            //=============================================================
            //Attachement files list
            //=============================================================
            var attachNames = new List<string>();

            // Upload names are the bare file names of the attachments, which after zipping is just
            // the zip's name.
            for (int i = 0; i < attachments.Count; i++)
            {
                attachNames.Add(Path.GetFileName(attachments[i]));
            }
            //=============================================================


            //=============================================================
            //Send
            //=============================================================
            switch (ExceptData.InData.Options.WebSendMode)
            {
                // HTTP and HTTPS differ only in the secure flag; success requires status 200 OK.
                case WebSendMode.wsmHTTP:
                    sendRes = (WebTools.HttpUploadFiles(server, URL,
                        ExceptData.InData.Options.WebUserID, ExceptData.InData.Options.WebPassword,
                        ExceptData.InData.Options.WebPort, false, attachments, attachNames,
                        customWebFields, SetSendState, ref resultMsg) == System.Net.HttpStatusCode.OK);
                    break;

                case WebSendMode.wsmHTTPS:
                    sendRes = (WebTools.HttpUploadFiles(server, URL,
                        ExceptData.InData.Options.WebUserID, ExceptData.InData.Options.WebPassword,
                        ExceptData.InData.Options.WebPort, true, attachments, attachNames,
                        customWebFields, SetSendState, ref resultMsg) == System.Net.HttpStatusCode.OK);
                    break;

                case WebSendMode.wsmFTP:
                    // FTP counts as success on CommandOK or FileActionOK; any other status is a
                    // failure.
                    System.Net.FtpStatusCode uploadFTPStatus = WebTools.FtpUploadFiles(server, URL,
                        ExceptData.InData.Options.WebUserID, ExceptData.InData.Options.WebPassword,
                        ExceptData.InData.Options.WebPort, false, attachments, attachNames,
                        customWebFields, SetSendState, ref resultMsg);
                    if (uploadFTPStatus != System.Net.FtpStatusCode.CommandOK &&
                        uploadFTPStatus != System.Net.FtpStatusCode.FileActionOK) sendRes = false;
                    break;

                case WebSendMode.wsmBugZilla:
                    // The tracker modes post the zip file itself along with the bug data and
                    // receive sendDialog, which is null when no dialog is shown.
                    var bssr = new HttpBugzillaSendReport<HttpConnection>(sendDialog);
                    sendReportRes = bssr.PostBug(SystemInfo.GetProgramVersion(),
                        ExceptData.InData.Error.GetType().ToString(),
                        ExceptData.InData.ErrorMessage,
                        ExceptData.InData.BugID,
                        ExceptData.InData.Options.WebURL,
                        proxyUrl,
                        ExceptData.InData.Options.TrakerUserID,
                        ExceptData.InData.Options.TrakerPassword,
                        ExceptData.InData.Options.TrakerProject,
                        ExceptData.InData.Options.TrakerCategory,
                        ExceptData.InData.Options.TrakerAssignTo,
                        zipFile,
                        customWebFields,
                        ref response,
                        ExceptData);
                    break;

                case WebSendMode.wsmFogBugz:
                    var fbsr = new HttpFogBugzSendReport<HttpConnection>(sendDialog);
                    sendReportRes = fbsr.PostBug(SystemInfo.GetProgramVersion(),
                        ExceptData.InData.Error.GetType().ToString(),
                        ExceptData.InData.ErrorMessage,
                        ExceptData.InData.BugID,
                        ExceptData.InData.Options.WebURL,
                        proxyUrl,
                        ExceptData.InData.Options.TrakerUserID,
                        ExceptData.InData.Options.TrakerPassword,
                        ExceptData.InData.Options.TrakerProject,
                        ExceptData.InData.Options.TrakerCategory,
                        ExceptData.InData.Options.TrakerAssignTo,
                        zipFile,
                        customWebFields,
                        ref response,
                        ExceptData);
                    break;

                case WebSendMode.wsmMantis:
                    var msr = new HttpMantisSendReport<HttpConnection>(sendDialog);
                    sendReportRes = msr.PostBug(SystemInfo.GetProgramVersion(),
                        ExceptData.InData.Error.GetType().ToString(),
                        ExceptData.InData.ErrorMessage,
                        ExceptData.InData.BugID,
                        ExceptData.InData.Options.WebURL,
                        proxyUrl,
                        ExceptData.InData.Options.TrakerUserID,
                        ExceptData.InData.Options.TrakerPassword,
                        ExceptData.InData.Options.TrakerProject,
                        ExceptData.InData.Options.TrakerCategory,
                        ExceptData.InData.Options.TrakerAssignTo,
                        zipFile,
                        customWebFields,
                        ref response,
                        ExceptData);
                    break;
            }
            //=============================================================

            sendRes &= (sendReportRes == SendResult.OK || sendReportRes == SendResult.Ignored);

            //=============================================================
            //Notify error sending or success result
            //=============================================================
            if (!sendRes)
            {
                // After a failure, a true answer from the error notification restarts the whole
                // send, including the notifications and the delegate's field request; otherwise
                // the sent notification still fires and srError is returned.
                if (ExceptionHandler.CallExceptionErrorNotify(EurekaActionType.atSendingWebMessage))
                {
                    return SendWebMessage(out resultMsg, out response);
                }
            }
            ExceptionHandler.CallExceptionActionNotifyEvent(EurekaActionType.atSentWebMessage);
            //=============================================================

            if (sendRes)
                return SendMsgResult.srSent;
            else
                return SendMsgResult.srError;
        }

        /// <summary>
        /// Follows the same pattern as SendWebMessage: esmNoSend or a declined notification gives
        /// srAbort, and a failure can be retried through the error notification.
        /// </summary>
        private SendMsgResult SendEmailMessage()
        {
            if (ExceptData.InData.Options.EMailSendMode == EmailSendMode.esmNoSend)
            {
                return SendMsgResult.srAbort;
            }

            //=============================================================
            //Notify about Sending email
            //=============================================================
            if (!ExceptionHandler.CallExceptionActionNotifyEvent(EurekaActionType.atSendingEmail))
                return SendMsgResult.srAbort;
            //=============================================================

            String eMails = ExceptData.InData.Options.EMailAddresses;
            // The sender is the user's email, else SMTPFrom, else a fixed default address.
            string from = String.IsNullOrEmpty(ExceptData.OutData.UserEmail) ? ExceptData.InData.Options.SMTPFrom : ExceptData.OutData.UserEmail;
            String sender = from != "" ? from : "bugreport@sender.example";

            // Subject and message are expanded against the environment variables that
            // ProcessOutData set.
            String subject = Environment.ExpandEnvironmentVariables(ExceptData.InData.Options.EMailSubject);
            string message = Environment.ExpandEnvironmentVariables(ExceptData.InData.Options.EMailMessage);


            // With AppendLogs, the log text produced in ProcessOutData follows the message after a
            // blank line.
            if (ExceptData.InData.Options.AppendLogs)
            {
                message += Environment.NewLine + Environment.NewLine + ExceptData.OutData.LogText;
            }

            bool sendRes = true;

            switch (ExceptData.InData.Options.EMailSendMode)
            {
                //=============================================================
                //Simple Client Send Email
                //=============================================================
                case EmailSendMode.esmEmailClient:
                    // Tries MAPI first, passing whether the show-dialog option bit is set; only if
                    // MAPI fails is the mailto fallback used, and then its result decides success.
                    if (!EurekaSendEmail.MapiSendMail(eMails, subject, message,
                        null, attachments,
                        (ExceptData.InData.Options.CommonSendOptions & CommonSendOptions.sndShowSendDialog) != 0))
                    {
                        sendRes = EurekaSendEmail.MailToSendMail(eMails, subject, message);
                    }
                    break;
                //=============================================================

                //=============================================================
                //SMTP Client Send Email
                //=============================================================
                case EmailSendMode.esmSMTPClient:
                    // The SMTP modes map to smtpSend flags: client without SSL, client with SSL,
                    // and server mode, which is always without SSL.
                    sendRes = smtpSend(message, false, false);
                    break;
                //=============================================================

                //=============================================================
                //SMTP SSL Client Send Email
                //=============================================================
                case EmailSendMode.esmSMTPSSLClient:
                    sendRes = smtpSend(message, false, true);
                    break;

                //=============================================================

                //=============================================================
                //SMTP Server Send Email
                //=============================================================
                case EmailSendMode.esmSMTPServer:
                    sendRes = smtpSend(message, true, false);
                    break;
            }
            //=============================================================


            //=============================================================
            //Notify error sending or success result
            //=============================================================
            if (!sendRes)
            {
                // Same retry rule as the web send: a true answer restarts SendEmailMessage from
                // the top.
                if (ExceptionHandler.CallExceptionErrorNotify(EurekaActionType.atSendingEmail))
                {
                    return SendEmailMessage();
                }
            }
            ExceptionHandler.CallExceptionActionNotifyEvent(EurekaActionType.atSentEmail);
            //=============================================================

            if (sendRes)
                return SendMsgResult.srSent;
            else
                return SendMsgResult.srError;
        }
        /// <summary>
        /// Routes to sendSmtpServer when server is true, where useSSL is ignored, and otherwise to
        /// sendSmtpClient.
        /// </summary>
        private bool smtpSend(string message, bool server, bool useSSL)
        {
            return server ? sendSmtpServer(message, _smtp) : sendSmtpClient(message, _smtp, useSSL);
        }

        /// <summary>
        /// Runs on its own thread: it creates the dialog, hooks it to this handler's and the Smtp's
        /// status and progress events, and blocks in Application.Run until the form closes;
        /// sendDialog is assigned first, and the wait loop in RunSendMessage polls it.
        /// </summary>
        private void CreateSendDialog()
        {
            //=============================================================
            //Set Event for SendDialog
            //=============================================================
            sendDialog = new SendDialog(ExceptData);

            StatusChanged += sendDialog.onStatusChanged;
            DataSent += sendDialog.onDataSent;

            _smtp.StatusChanged += sendDialog.onStatusChanged;
            _smtp.DataSent += sendDialog.onDataSent;
            //=============================================================

            sendDialog.Text = ExceptData.InData.Options.GetCustomText(MessageType.mtSendDialog_Caption);


            //=============================================================
            //Set sendig dialog position(if it needs)
            //=============================================================
            // In web mode or separated-thread mode, the dialog becomes a tool window in the
            // bottom-right corner of the working area instead of being centred.
            if (RunOnSeparatedThread())
            {
                sendDialog.FormBorderStyle = FormBorderStyle.FixedToolWindow;

                var screenBounds = Screen.GetWorkingArea(sendDialog);

                // Aligns the form's right and bottom edges with those of the working area of the
                // screen that holds it.
                sendDialog.Left = screenBounds.Right - sendDialog.Width;
                sendDialog.Top = screenBounds.Bottom - sendDialog.Height;
            }
            //=============================================================


            //=============================================================
            //Show sending dialog
            //=============================================================
            Application.Run(sendDialog);
            //=============================================================
        }

        /// <summary>
        /// True for web applications or when the separated-thread option bit is set; here it only
        /// decides the dialog's style and position.
        /// </summary>
        private bool RunOnSeparatedThread()
        {
            return ExceptData.InData.IsWeb ||
                   (ExceptData.InData.Options.CommonSendOptions & CommonSendOptions.sndSendInSeparatedThread) != 0;
        }


        /// <summary>
        /// Takes the SMTP host, port and credentials from the options, with the same sender choice
        /// as SendEmailMessage minus the default address.
        /// </summary>
        private bool sendSmtpClient(string message, Smtp smtp, bool useSSL)
        {
            //Local function for SmtpClient

            //=============================================================
            //Set user variables
            //=============================================================
            string from = string.IsNullOrEmpty(ExceptData.OutData.UserEmail) ? ExceptData.InData.Options.SMTPFrom : ExceptData.OutData.UserEmail;
            string host = ExceptData.InData.Options.SMTPHost;
            String pswd = ExceptData.InData.Options.SMTPPassword;
            var port = ExceptData.InData.Options.SMTPPort;
            String user = ExceptData.InData.Options.SMTPUserID;
            //=============================================================


            return EurekaSendEmail.SmtpSendMail(false,
                Environment.UserName, from, host, port, user, pswd,
                ExceptData.InData.Options.EMailAddresses,
                ExceptData.InData.Options.EMailSubject,
                message,
                null,
                attachments,
                null,
                useSSL,
                smtp,
                ExceptData);
        }

        /// <summary>
        /// Server mode passes true as first argument, no host or credentials, and the fixed port
        /// 25.
        /// </summary>
        private bool sendSmtpServer(string message, Smtp smtp)
        {
            //Local function for SmtpServer

            //=============================================================
            //Set user variables
            //=============================================================
            string from = string.IsNullOrEmpty(ExceptData.OutData.UserEmail) ? ExceptData.InData.Options.SMTPFrom : ExceptData.OutData.UserEmail;
            //=============================================================


            return EurekaSendEmail.SmtpSendMail(true, Environment.UserName, from, null,
                25, null, null,
                ExceptData.InData.Options.EMailAddresses,
                ExceptData.InData.Options.EMailSubject,
                message,
                null,
                attachments,
                null,
                false,
                smtp,
                ExceptData);
        }

        /// <summary>
        /// srAbort means nothing was attempted, so CheckSuccessSent shows neither a success nor a
        /// failure message.
        /// </summary>
        private enum SendMsgResult
        {
            srAbort = 0,
            srSent = 1,
            srError = 2
        }

        /// <summary>
        /// Maps the three known connection states to the configured dialog texts; any other state
        /// shows its enum name.
        /// </summary>
        private string ConnectionTypeToString(ConnectionType connectionType)
        {
            switch (connectionType)
            {
                case ConnectionType.Connected:
                    return ExceptData.InData.Options.GetCustomText(MessageType.mtSendDialog_Connected);

                case ConnectionType.Connection:
                    return ExceptData.InData.Options.GetCustomText(MessageType.mtSendDialog_Connecting);

                case ConnectionType.Sending:
                    return ExceptData.InData.Options.GetCustomText(MessageType.mtSendDialog_Sending);
            }

            return connectionType.ToString();
        }

        /// <summary>
        /// Callback passed to the HTTP and FTP uploads: it turns the state into text and the bytes
        /// into a whole percentage, e.g. 512 of 2048 bytes gives 100 * 512 / 2048 = 25. The
        /// handlers are copied to locals first, so one removed between the null check and the call
        /// is still invoked.
        /// </summary>
        private void SetSendState(ConnectionType connectionType,
            long totalSize, long bytesSent)
        {
            var statusText = ConnectionTypeToString(connectionType);
            EventHandler<StatusChangedEventArgs> _statusChanged = StatusChanged;

            if (_statusChanged != null)
                _statusChanged(this, new StatusChangedEventArgs(statusText));


            var progress = (int)Math.Round(100d * bytesSent / totalSize);
            EventHandler<ProgressBarEventArgs> _dataSent = DataSent;

            if (_dataSent != null)
                _dataSent(this, new ProgressBarEventArgs(progress));
        }
        #endregion;
    }
}
