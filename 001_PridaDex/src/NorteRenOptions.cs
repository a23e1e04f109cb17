/*
 * Holds the error-reporting settings: dialog, logging, e-mail, web, SMTP, proxy and tracker
 * options, plus the customized message texts and a list of exception filters. SaveToStream writes
 * them as a hand-built XML-like document, one tag per property, and LoadFromStream reads it back
 * by regex, one tag at a time. The file, stream and default-loading methods wrap that pair, and
 * passwords pass through EncryptPassword and DecryptPassword on the way. Customized texts live in
 * one array whose index is a MessageType value minus one, and GetCustomText, SetCustomText and the
 * save and load code all rely on that mapping.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using System.IO;
using System.Web;
using System.Reflection;
using System.Security;
using System.Security.Permissions;
using System.Security.Cryptography;
using System.Text.RegularExpressions;
using System.Diagnostics;
namespace PridaDex
{
    #region NorteRenOptions
    [Serializable]
    public partial class NorteRenOptions
    {
        /// <summary>
        /// Thrown by ParseCustomizedTextsFromString when a CustomizedTexts block lacks a
        /// MessageType name or holds a value it cannot store.
        /// </summary>
        public class WrongFileFormat : Exception
        {
            public WrongFileFormat(String Message)
                : base(Message)
            {
            }
        }

        /// <summary>
        /// Starts from the field defaults plus the built-in texts. It loads the given file only if
        /// it exists; otherwise the object keeps its defaults and FileName stays empty.
        /// </summary>
        public NorteRenOptions(String fileName)
        {
            // The field initializer gives an array of nulls, so the built-in texts are put in
            // first; a loaded file then overwrites them only if it has a CustomizedTexts block.
            __CustomizedTexts = defaultMessageCollection;
            if (File.Exists(fileName))
            {
                // Set before loading, so FileName records the file even when LoadFromFile swallows
                // a parse error partway through.
                FileName = fileName;
                LoadFromFile(fileName);
            }
        }

        /// <summary>
        /// Loads from a stream and then closes it. A null stream leaves every default in place.
        /// </summary>
        public NorteRenOptions(Stream stream)
        {
            __CustomizedTexts = defaultMessageCollection;
            if (stream != null)
            {
                // Unlike the file constructor, this path has no catch, so a parse error such as
                // WrongFileFormat reaches the caller.
                LoadFromStream(stream);
                // LoadFromStream leaves the stream open, so the constructor closes it here.
                stream.Close();
            }
        }

        #region Additional values

        /// <summary>
        /// EncryptPassword and DecryptPassword both use this with _initVector, and DES needs
        /// exactly 8 bytes for each. If either is changed, passwords in files saved before no
        /// longer decrypt to the same text.
        /// </summary>
        private readonly byte[] _cryptoKey = { 0x01, 0x02, 0x03, 0x04, 0x05, 0x06, 0x07, 0x08 }; // placeholder: an 8 byte phrase used to crypt the stored passwords
        /// <summary>
        /// Must stay equal on save and load for the same reason as the key: the CBC chain of every
        /// stored password starts from it.
        /// </summary>
        private readonly byte[] _initVector = { 11, 171, 236, 236, 67, 116, 58, 70 }; // an 8 byte vector used in the crypting phase
        #endregion
        #region Getter/Setter
        /// <summary>
        /// Copies each public property of Source onto this instance through reflection, FileName
        /// included.
        /// </summary>
        public void Assign(NorteRenOptions Source)
        {
            // Reference-type values such as the CustomizedTexts array and the ExceptionFilters
            // list are assigned, not cloned. After Assign, both objects share them, so
            // SetCustomText on one also changes the other.
            foreach (PropertyInfo pi in GetType().GetProperties())
                pi.SetValue(this, pi.GetValue(Source, null), null);
        }

        /// <summary>
        /// Resets from the Default.eof file in the data folder when it exists. Otherwise only the
        /// customized texts are reset, and every other property keeps its current value.
        /// </summary>
        public void SetToDefaultOptions()
        {
            try
            {
                // Errors here are ignored. If the folder can't be made, File.Exists below simply
                // returns false.
                Directory.CreateDirectory(NorteRenMisc.GetNorteRenDataFolder());
            }
            catch { }
            // The file name is appended straight onto the folder string, with no separator added
            // here.
            String s = NorteRenMisc.GetNorteRenDataFolder() + "Default.eof";
            if (File.Exists(s))
            {
                LoadFromFile(s);
            }
            else
            {
                // A new array each time, because defaultMessageCollection builds a fresh one on
                // every get.
                __CustomizedTexts = defaultMessageCollection;
            }
        }

        /// <summary>
        /// Builds the log file path. A usable OutputPath directory is used first, then a
        /// per-process Projects folder, or the web app root under ASP.NET. The base name is the
        /// process name, or "web" under ASP.NET, with an optional machine-name suffix and ".el"
        /// appended. Example: OutputPath "D:\Logs\app.el" for a process "Tool" gives
        /// "D:\Logs\app\Tool.el".
        /// </summary>
        public String LogFileName()
        {
            String fPath = Environment.ExpandEnvironmentVariables(OutputPath);
            // A path ending in ".el" is treated as a directory, and the extension is cut off:
            // "D:\Logs\app.el" becomes "D:\Logs\app". The greedy group only drops the last ".el",
            // so "x.el.el" becomes "x.el".
            if (fPath.EndsWith(".el", StringComparison.InvariantCultureIgnoreCase))
                fPath = Regex.Match(fPath, @"(.+)\.el", RegexOptions.IgnoreCase).Groups[1].Value;
            try
            {
                // CreateDirectory does nothing if the directory already exists. An empty
                // OutputPath makes it throw, which the catch turns into the fallback path.
                Directory.CreateDirectory(fPath);
                // The check is about a lock file name inside the directory. It asks code-access
                // security whether writing there is allowed; nothing is created.
                FileIOPermission fp = new FileIOPermission(FileIOPermissionAccess.Write, fPath + @"\el.lock");
                if (!SecurityManager.IsGranted(fp))
                    throw new AccessViolationException("NorteRen can't write to that location!");
            }
            catch
            {
                // Any failure, whether from creation, the permission check or the thrown
                // AccessViolationException, sends control to the fallback below.
                fPath = "";
            }
            // Also covers a path that was created but is gone, or one that CreateDirectory didn't
            // throw for but doesn't exist.
            if (!Directory.Exists(fPath)) fPath = "";
            if (fPath == "")
            {
                if (!NorteRenMisc.IsAspNetApp())
                {
                    // The ".vshost" suffix is removed so that a debugger-hosted process logs to
                    // the same folder as the plain one. A failure to create the folder is ignored,
                    // and the path is still used.
                    fPath = Environment.ExpandEnvironmentVariables(NorteRenMisc.GetNorteRenDataFolder() + "Projects" + Path.DirectorySeparatorChar + Process.GetCurrentProcess().ProcessName.Replace(".vshost", ""));
                    try
                    {
                        Directory.CreateDirectory(fPath);
                    }
                    catch { }
                }
                else
                    fPath = NorteRenMisc.AspNetAppRoot();
            }
            // Guarantees a trailing separator so the file name can be appended directly. An empty
            // fallback path stays empty, so the name is relative to the current directory.
            if (fPath != "" && !fPath.EndsWith(Path.DirectorySeparatorChar.ToString()))
                fPath += Path.DirectorySeparatorChar;

            String lFName;
            // This must use the same ".vshost" handling as the folder name above; the final
            // Replace covers it for the file name.
            if (!NorteRenMisc.IsAspNetApp())
                lFName = fPath + Process.GetCurrentProcess().ProcessName;
            else
                lFName = fPath + @"web";

            // Adds "_MACHINE" only when that flag bit is set in LogOptions: "Tool" becomes
            // "Tool_PC1.el" on a machine named PC1.
            if ((LogOptions & LogOptions.loAddMachineName) == LogOptions.loAddMachineName)
                lFName += "_" + System.Environment.MachineName;
            lFName += @".el";
            // Replace runs on the whole path, so any ".vshost" inside the directory part is
            // removed as well.
            return lFName.Replace(".vshost", "");
        }

        /// <summary>
        /// Writes every setting as one line per tag in the order LoadFromStream reads them. The
        /// order only matters for readability, because the loader searches tags by name. Free text
        /// is HTML-encoded, and passwords are encrypted and then encoded.
        /// </summary>
        public void SaveToStream(Stream Stream)
        {
            // The writer is flushed but never disposed, so the caller's stream stays open.
            // SaveToFile closes it itself.
            StreamWriter w = new StreamWriter(Stream);
            w.WriteLine(@"<?xml version=""1.0""?>");
            w.WriteLine(@"<NorteRenOptions xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns:xsd=""http://www.w3.org/2001/XMLSchema"" xmlns=""NorteRenOptions"">");
            // Booleans print as "True" or "False", which bool.Parse reads back without regard to
            // case.
            w.WriteLine("  <ActivateHandle>" + ActivateHandle + @"</ActivateHandle>");
            w.WriteLine("  <ActivateLog>" + ActivateLog + @"</ActivateLog>");
            w.WriteLine("  <AppendLogs>" + AppendLogs + @"</AppendLogs>");
            // HtmlEncode turns "<" and "&" into entities, so a value can't contain its own closing
            // tag and end ReadTag's non-greedy match early.
            w.WriteLine("  <AttachedFiles>" + HttpUtility.HtmlEncode(AttachedFiles) + @"</AttachedFiles>");
            w.WriteLine("  <AutoCloseDialogSecs>" + AutoCloseDialogSecs + @"</AutoCloseDialogSecs>");
            w.WriteLine("  <AutoCrashMinutes>" + AutoCrashMinutes + @"</AutoCrashMinutes>");
            w.WriteLine("  <AutoCrashNumber>" + AutoCrashNumber + @"</AutoCrashNumber>");
            // Enums are written with ToString. A flags combination prints as "a, b", and a value
            // with no name prints as digits; Enum.Parse accepts both forms on load.
            w.WriteLine("  <AutoCrashOperation>" + AutoCrashOperation + @"</AutoCrashOperation>");
            w.WriteLine("  <CommonSendOptions>" + CommonSendOptions + @"</CommonSendOptions>");
            w.WriteLine("  <EMailAddresses>" + HttpUtility.HtmlEncode(EMailAddresses) + @"</EMailAddresses>");
            w.WriteLine("  <EMailMessage>" + HttpUtility.HtmlEncode(EMailMessage) + @"</EMailMessage>");
            w.WriteLine("  <EMailSendMode>" + EMailSendMode + @"</EMailSendMode>");
            w.WriteLine("  <EMailSubject>" + HttpUtility.HtmlEncode(EMailSubject) + @"</EMailSubject>");
            w.WriteLine("  <ErrorsNumberToSave>" + ErrorsNumberToSave + @"</ErrorsNumberToSave>");
            w.WriteLine("  <ErrorsNumberToShowTerminateBtn>" + ErrorsNumberToShowTerminateBtn + @"</ErrorsNumberToShowTerminateBtn>");
            w.WriteLine("  <ExceptionDialogOptions>" + ExceptionDialogOptions + @"</ExceptionDialogOptions>");
            w.WriteLine("  <ExceptionDialogType>" + ExceptionDialogType + @"</ExceptionDialogType>");
            w.WriteLine("  <ForegroundTab>" + ForegroundTab + @"</ForegroundTab>");
            w.WriteLine("  <LogOptions>" + LogOptions + @"</LogOptions>");
            w.WriteLine("  <OutputPath>" + HttpUtility.HtmlEncode(OutputPath) + @"</OutputPath>");
            // Each password is encrypted to Base64 first, and then HTML-encoded, because Base64
            // can contain "+" and "/". An empty password is written as an empty tag.
            w.WriteLine("  <ProxyPassword>" + HttpUtility.HtmlEncode(EncryptPassword(ProxyPassword)) + @"</ProxyPassword>");
            w.WriteLine("  <ProxyPort>" + ProxyPort + @"</ProxyPort>");
            w.WriteLine("  <ProxyURL>" + HttpUtility.HtmlEncode(ProxyURL) + @"</ProxyURL>");
            w.WriteLine("  <ProxyUserID>" + HttpUtility.HtmlEncode(ProxyUserID) + @"</ProxyUserID>");
            w.WriteLine("  <SaveLogFile>" + SaveLogFile + @"</SaveLogFile>");
            w.WriteLine("  <ShowOptions>" + ShowOptions + @"</ShowOptions>");
            w.WriteLine("  <SMTPFrom>" + HttpUtility.HtmlEncode(SMTPFrom) + @"</SMTPFrom>");
            w.WriteLine("  <SMTPHost>" + HttpUtility.HtmlEncode(SMTPHost) + @"</SMTPHost>");
            w.WriteLine("  <SMTPPassword>" + HttpUtility.HtmlEncode(EncryptPassword(SMTPPassword)) + @"</SMTPPassword>");
            w.WriteLine("  <SMTPPort>" + SMTPPort + @"</SMTPPort>");
            w.WriteLine("  <SMTPUserID>" + HttpUtility.HtmlEncode(SMTPUserID) + @"</SMTPUserID>");
            w.WriteLine("  <SupportURL>" + HttpUtility.HtmlEncode(SupportURL) + @"</SupportURL>");
            w.WriteLine("  <TerminateBtnOperation>" + TerminateBtnOperation + @"</TerminateBtnOperation>");
            w.WriteLine("  <TextsCollection>" + HttpUtility.HtmlEncode(TextsCollection) + @"</TextsCollection>");
            w.WriteLine("  <TrakerAssignTo>" + HttpUtility.HtmlEncode(TrakerAssignTo) + @"</TrakerAssignTo>");
            w.WriteLine("  <TrakerCategory>" + HttpUtility.HtmlEncode(TrakerCategory) + @"</TrakerCategory>");
            w.WriteLine("  <TrakerPassword>" + HttpUtility.HtmlEncode(EncryptPassword(TrakerPassword)) + @"</TrakerPassword>");
            w.WriteLine("  <TrakerProject>" + HttpUtility.HtmlEncode(TrakerProject) + @"</TrakerProject>");
            w.WriteLine("  <TrakerTrialID>" + HttpUtility.HtmlEncode(TrakerTrialID) + @"</TrakerTrialID>");
            w.WriteLine("  <TrakerUserID>" + HttpUtility.HtmlEncode(TrakerUserID) + @"</TrakerUserID>");
            w.WriteLine("  <WebPassword>" + HttpUtility.HtmlEncode(EncryptPassword(WebPassword)) + @"</WebPassword>");
            w.WriteLine("  <WebPort>" + WebPort + @"</WebPort>");
            w.WriteLine("  <WebSendMode>" + WebSendMode + @"</WebSendMode>");
            w.WriteLine("  <WebURL>" + HttpUtility.HtmlEncode(WebURL) + @"</WebURL>");
            w.WriteLine("  <WebUserID>" + HttpUtility.HtmlEncode(WebUserID) + @"</WebUserID>");
            w.WriteLine("  <ZipPassword>" + HttpUtility.HtmlEncode(EncryptPassword(ZipPassword)) + @"</ZipPassword>");
            w.WriteLine("  <HtmlLayout>" + HttpUtility.HtmlEncode(HtmlLayout) + @"</HtmlLayout>");
            w.WriteLine(@"  <CustomizedTexts>");
            // i runs from 1 to Length, and text i-1 is written under the MessageType name whose
            // value is i. Trailing CR and LF are trimmed, but line breaks inside a text stay as
            // they are, because the reader's [\S\s] matches across lines.
            for (int i = 1; i < CustomizedTexts.Length + 1; i++)
                w.WriteLine("    <" + Enum.GetName(typeof(MessageType), i) + ">" + HttpUtility.HtmlEncode(CustomizedTexts[i - 1]).TrimEnd(new Char[] { '\r', '\n' }) + "</" + Enum.GetName(typeof(MessageType), i) + ">");
            w.WriteLine(@"  </CustomizedTexts>");
            w.WriteLine(@"  <ExceptionFilters>");
            // Each filter gets its own ExceptionFilter block. ClassName and Message are encoded;
            // the rest are enums and booleans written with ToString.
            for (int i = 0; i < ExceptionFilters.Count; i++)
            {
                w.WriteLine(@"    <ExceptionFilter>");
                w.WriteLine(@"      <ActionType>" + ExceptionFilters[i].ActionType + @"</ActionType>");
                w.WriteLine(@"      <Active>" + ExceptionFilters[i].Active + @"</Active>");
                w.WriteLine(@"      <DialogType>" + ExceptionFilters[i].DialogType + @"</DialogType>");
                w.WriteLine(@"      <ExceptionClassName>" + HttpUtility.HtmlEncode(ExceptionFilters[i].ExceptionClassName) + @"</ExceptionClassName>");
                w.WriteLine(@"      <ExceptionMessage>" + HttpUtility.HtmlEncode(ExceptionFilters[i].ExceptionMessage) + @"</ExceptionMessage>");
                w.WriteLine(@"      <ExceptionType>" + ExceptionFilters[i].ExceptionType + @"</ExceptionType>");
                w.WriteLine(@"      <HandlerType>" + ExceptionFilters[i].HandlerType + @"</HandlerType>");
                w.WriteLine(@"    </ExceptionFilter>");
            }
            w.WriteLine(@"  </ExceptionFilters>");
            w.WriteLine(@"</NorteRenOptions>");
            // Without this flush, the buffered text would never reach the stream, because the
            // writer is not closed.
            w.Flush();
        }

        /// <summary>
        /// Reads what SaveToStream writes; a missing tag keeps the current value. The stream is
        /// left open for the caller.
        /// </summary>
        public void LoadFromStream(Stream Stream)
        {
            // The whole document is read into one string, and every tag is then found by regex.
            // Element order and whitespace between tags don't matter.
            String data = new StreamReader(Stream).ReadToEnd();
            String v;
            // Each line follows the same rule: if the tag is missing, the property keeps its
            // value. If the tag is present but malformed, for example "yes" for a bool, the Parse
            // call throws, and properties set earlier in this method keep their new values.
            if ((v = ReadTag(data, "ActivateHandle")) != null) ActivateHandle = bool.Parse(v);
            if ((v = ReadTag(data, "ActivateLog")) != null) ActivateLog = bool.Parse(v);
            if ((v = ReadTag(data, "AppendLogs")) != null) AppendLogs = bool.Parse(v);
            if ((v = ReadTag(data, "AttachedFiles")) != null) AttachedFiles = HttpUtility.HtmlDecode(v);
            if ((v = ReadTag(data, "AutoCloseDialogSecs")) != null) AutoCloseDialogSecs = int.Parse(v);
            if ((v = ReadTag(data, "AutoCrashMinutes")) != null) AutoCrashMinutes = int.Parse(v);
            if ((v = ReadTag(data, "AutoCrashNumber")) != null) AutoCrashNumber = int.Parse(v);
            // AutoCrashOperation shares the TerminateBtnOperation enum with the terminate button
            // setting.
            if ((v = ReadTag(data, "AutoCrashOperation")) != null) AutoCrashOperation = (TerminateBtnOperation)Enum.Parse(typeof(TerminateBtnOperation), v);
            if ((v = ReadTag(data, "CommonSendOptions")) != null) CommonSendOptions = (CommonSendOptions)Enum.Parse(typeof(CommonSendOptions), v);
            if ((v = ReadTag(data, "EMailAddresses")) != null) EMailAddresses = HttpUtility.HtmlDecode(v);
            if ((v = ReadTag(data, "EMailMessage")) != null) EMailMessage = HttpUtility.HtmlDecode(v);
            if ((v = ReadTag(data, "EMailSendMode")) != null) EMailSendMode = (EmailSendMode)Enum.Parse(typeof(EmailSendMode), v);
            if ((v = ReadTag(data, "EMailSubject")) != null) EMailSubject = HttpUtility.HtmlDecode(v);
            if ((v = ReadTag(data, "ErrorsNumberToSave")) != null) ErrorsNumberToSave = int.Parse(v);
            if ((v = ReadTag(data, "ErrorsNumberToShowTerminateBtn")) != null) ErrorsNumberToShowTerminateBtn = int.Parse(v);
            if ((v = ReadTag(data, "ExceptionDialogOptions")) != null) ExceptionDialogOptions = (ExceptionDialogOptions)Enum.Parse(typeof(ExceptionDialogOptions), v);
            if ((v = ReadTag(data, "ExceptionDialogType")) != null) ExceptionDialogType = (ExceptionDialogType)Enum.Parse(typeof(ExceptionDialogType), v);
            if ((v = ReadTag(data, "ForegroundTab")) != null) ForegroundTab = (ForegroundType)Enum.Parse(typeof(ForegroundType), v);
            if ((v = ReadTag(data, "LogOptions")) != null) LogOptions = (LogOptions)Enum.Parse(typeof(LogOptions), v);
            if ((v = ReadTag(data, "OutputPath")) != null) OutputPath = HttpUtility.HtmlDecode(v);
            // This reverses the save order: HTML-decode to get the Base64 back, then decrypt. A
            // value that isn't valid Base64 makes Convert.FromBase64String throw.
            if ((v = ReadTag(data, "ProxyPassword")) != null) ProxyPassword = DecryptPassword(HttpUtility.HtmlDecode(v));
            // Ports are stored as ushort, so a value above 65535 or a negative value makes
            // ushort.Parse throw.
            if ((v = ReadTag(data, "ProxyPort")) != null) ProxyPort = ushort.Parse(v);
            if ((v = ReadTag(data, "ProxyURL")) != null) ProxyURL = HttpUtility.HtmlDecode(v);
            if ((v = ReadTag(data, "ProxyUserID")) != null) ProxyUserID = HttpUtility.HtmlDecode(v);
            if ((v = ReadTag(data, "SaveLogFile")) != null) SaveLogFile = bool.Parse(v);
            if ((v = ReadTag(data, "ShowOptions")) != null) ShowOptions = (ShowOption)Enum.Parse(typeof(ShowOption), v);
            if ((v = ReadTag(data, "SMTPFrom")) != null) SMTPFrom = HttpUtility.HtmlDecode(v);
            if ((v = ReadTag(data, "SMTPHost")) != null) SMTPHost = HttpUtility.HtmlDecode(v);
            if ((v = ReadTag(data, "SMTPPassword")) != null) SMTPPassword = DecryptPassword(HttpUtility.HtmlDecode(v));
            if ((v = ReadTag(data, "SMTPPort")) != null) SMTPPort = ushort.Parse(v);
            if ((v = ReadTag(data, "SMTPUserID")) != null) SMTPUserID = HttpUtility.HtmlDecode(v);
            if ((v = ReadTag(data, "SupportURL")) != null) SupportURL = HttpUtility.HtmlDecode(v);
            if ((v = ReadTag(data, "TerminateBtnOperation")) != null) TerminateBtnOperation = (TerminateBtnOperation)Enum.Parse(typeof(TerminateBtnOperation), v);
            if ((v = ReadTag(data, "TextsCollection")) != null) TextsCollection = HttpUtility.HtmlDecode(v);
            if ((v = ReadTag(data, "TrakerAssignTo")) != null) TrakerAssignTo = HttpUtility.HtmlDecode(v);
            if ((v = ReadTag(data, "TrakerCategory")) != null) TrakerCategory = HttpUtility.HtmlDecode(v);
            if ((v = ReadTag(data, "TrakerPassword")) != null) TrakerPassword = DecryptPassword(HttpUtility.HtmlDecode(v));
            if ((v = ReadTag(data, "TrakerProject")) != null) TrakerProject = HttpUtility.HtmlDecode(v);
            if ((v = ReadTag(data, "TrakerTrialID")) != null) TrakerTrialID = HttpUtility.HtmlDecode(v);
            if ((v = ReadTag(data, "TrakerUserID")) != null) TrakerUserID = HttpUtility.HtmlDecode(v);
            if ((v = ReadTag(data, "WebPassword")) != null) WebPassword = DecryptPassword(HttpUtility.HtmlDecode(v));
            if ((v = ReadTag(data, "WebPort")) != null) WebPort = ushort.Parse(v);
            if ((v = ReadTag(data, "WebSendMode")) != null) WebSendMode = (WebSendMode)Enum.Parse(typeof(WebSendMode), v);
            if ((v = ReadTag(data, "WebURL")) != null) WebURL = HttpUtility.HtmlDecode(v);
            if ((v = ReadTag(data, "WebUserID")) != null) WebUserID = HttpUtility.HtmlDecode(v);
            if ((v = ReadTag(data, "ZipPassword")) != null) ZipPassword = DecryptPassword(HttpUtility.HtmlDecode(v));
            if ((v = ReadTag(data, "HtmlLayout")) != null) HtmlLayout = HttpUtility.HtmlDecode(v);
            // Every MessageType name must be present in the block, or WrongFileFormat is thrown.
            // The whole array is then replaced at once.
            if ((v = ReadTag(data, "CustomizedTexts")) != null) CustomizedTexts = ParseCustomizedTextsFromString(v);
            // Once the tag is present, the loaded list replaces the current one entirely. An empty
            // ExceptionFilters block leaves no filters.
            if ((v = ReadTag(data, "ExceptionFilters")) != null)
            {
                List<EurekaExceptionFilter> filters = new List<EurekaExceptionFilter>();
                // The non-greedy match takes each ExceptionFilter block in turn. The tags inside
                // are then read only within that block, so the filter's "Active" can't match
                // anything outside it.
                foreach (Match m in Regex.Matches(v, @"<ExceptionFilter>([\S\s]*?)</ExceptionFilter>"))
                {
                    String f = m.Groups[1].Value, t;
                    // Fields missing from a block keep whatever the new filter object starts with.
                    EurekaExceptionFilter filter = new EurekaExceptionFilter();
                    if ((t = ReadTag(f, "ActionType")) != null) filter.ActionType = (FilterActionType)Enum.Parse(typeof(FilterActionType), t);
                    if ((t = ReadTag(f, "Active")) != null) filter.Active = bool.Parse(t);
                    if ((t = ReadTag(f, "DialogType")) != null) filter.DialogType = (FilterDialogType)Enum.Parse(typeof(FilterDialogType), t);
                    if ((t = ReadTag(f, "ExceptionClassName")) != null) filter.ExceptionClassName = HttpUtility.HtmlDecode(t);
                    if ((t = ReadTag(f, "ExceptionMessage")) != null) filter.ExceptionMessage = HttpUtility.HtmlDecode(t);
                    if ((t = ReadTag(f, "ExceptionType")) != null) filter.ExceptionType = (FilterExceptionType)Enum.Parse(typeof(FilterExceptionType), t);
                    if ((t = ReadTag(f, "HandlerType")) != null) filter.HandlerType = (FilterHandlerType)Enum.Parse(typeof(FilterHandlerType), t);
                    filters.Add(filter);
                }
                // The new list is assigned only after every block has parsed, so a throw inside
                // the loop leaves the old list in place.
                ExceptionFilters = filters;
            }
        }

        /// <summary>
        /// Text between the first &lt;Tag&gt; and its closing tag, or null when the tag is missing.
        /// </summary>
        private static String ReadTag(String Data, String Tag)
        {
            // The tag name goes into the pattern unescaped. The lazy [\S\s]*? spans line breaks
            // and stops at the first matching closing tag, so only the first occurrence of a tag
            // in Data counts.
            Match m = Regex.Match(Data, @"<" + Tag + @">([\S\s]*?)</" + Tag + @">");
            return m.Success ? m.Groups[1].Value : null;
        }

        /// <summary>
        /// Builds an array with one slot per MessageType name, filling slot value-1 from the
        /// element of that name. It throws WrongFileFormat when a name is missing, or when its
        /// value can't be used as an index.
        /// </summary>
        public static String[] ParseCustomizedTextsFromString(String Data)
        {
            String[] msgs = Enum.GetNames(typeof(MessageType));
            String[] res = new String[msgs.Length];
            Match mr;
            foreach (String s in msgs)
            {
                // The whole of Data is searched for each name, so the order of elements and any
                // extra elements don't matter.
                if (Regex.IsMatch(Data, @"<" + s + @">([\S\s]*?)</" + s + @">"))
                {

                    mr = Regex.Match(Data, @"<" + s + @">([\S\s]*?)</" + s + @">");
                    try
                    {
                        // The name is mapped to its enum value minus one; for a value of 1, the
                        // slot is 0. A value of 0, or one past the array, throws here and is
                        // reported with the raw element text.
                        res[(int)Enum.Parse(typeof(MessageType), s) - 1] = HttpUtility.HtmlDecode(mr.Groups[1].Value);
                    }
                    catch
                    {
                        throw new WrongFileFormat("Wrong file format encountered when parsing Customized Texts." + "\r\n" + "Invalid Data: " + mr.Groups[0].Value);
                    }
                }
                else
                {
                    // A single missing name fails the whole parse, so a file from a set with fewer
                    // message names can't be loaded.
                    throw new WrongFileFormat("Wrong file format encountered when parsing Customized Texts." + "\r\n"
                        + "Property not found: " + s);
                }
            }
            return res;
        }

        /// <summary>
        /// File.Create replaces any existing file of that name. FileName is not changed.
        /// </summary>
        public void SaveToFile(String fileName)
        {
            // SaveToStream only flushes, so the file is closed here.
            FileStream f = File.Create(fileName);
            SaveToStream(f);
            f.Close();
        }

        /// <summary>
        /// Loads settings from a file. Opening the file happens outside the try, so a missing or
        /// locked file throws to the caller.
        /// </summary>
        public void LoadFromFile(String fileName)
        {
            Stream f = File.OpenRead(fileName);
            // Every parse error, WrongFileFormat included, is swallowed. Properties read before
            // the failing tag keep their new values, and later ones keep their old values.
            try
            {
                LoadFromStream(f);
            }
            catch (Exception) { }
            finally
            {
                f.Close();
            }
        }

        /// <summary>
        /// Writes a file that has the same root element but only the CustomizedTexts block. Loaded
        /// with LoadFromStream, it changes only the texts and leaves every other property as it is.
        /// </summary>
        public void SaveCustomizedTextsToFile(String FileName)
        {
            StreamWriter sw = File.CreateText(FileName);
            sw.WriteLine(@"<?xml version=""1.0""?>");
            sw.WriteLine(@"<NorteRenOptions xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns:xsd=""http://www.w3.org/2001/XMLSchema"" xmlns=""NorteRenOptions"">");
            // Enum.GetNames lists names in order of value, so msg[i] is the name for text i, the
            // same pairing that SaveToStream builds with value i+1.
            String[] msg = Enum.GetNames(typeof(MessageType));
            sw.WriteLine(@"  <CustomizedTexts>");
            // Unlike SaveToStream, trailing line breaks are not trimmed here, and the
            // ParseCustomizedTextsFromString path keeps them on load.
            for (int i = 0; i < CustomizedTexts.Length; i++)
                sw.WriteLine(String.Format(@"    <{0}>{1}</{0}>", msg[i], HttpUtility.HtmlEncode(CustomizedTexts[i])));
            sw.WriteLine(@"  </CustomizedTexts>");
            sw.WriteLine(@"</NorteRenOptions>");
            sw.Close();
        }
        #endregion
        #region Private methods and variables
        /// <summary>
        /// Returns a freshly filled array on every get, so no two instances share their defaults.
        /// Slot i is the text for the MessageType with value i+1.
        /// </summary>
        private String[] defaultMessageCollection
        {
            get
            {
                // The array is sized by the number of MessageType names. Slots 0 to 157 are all
                // written, so the enum needs at least 158 names, or a write below throws; any
                // slots past 157 stay null.
                String[] res = new String[Enum.GetNames(typeof(MessageType)).Length];
                res[0] = "Information.";
                res[1] = "Question.";
                res[2] = "Error.";
                res[3] = "Error occurred";
                res[4] = "An error has occurred during program execution." + "\r\n" +
                                "Please read the following information for further details.";
                res[5] = "General";
                res[6] = "General Information";
                res[7] = "Call Stack";
                res[8] = "Call Stack Information";
                res[9] = "Modules";
                res[10] = "Modules Information";
                res[11] = "Processes";
                res[12] = "Processes Information";
                res[13] = "Assembler";
                res[14] = "Assembler Information";
                res[15] = "CPU";
                res[16] = "CPU Information";
                res[17] = "&OK";
                res[18] = "&Terminate";
                res[19] = "&Restart";
                res[20] = "&Details";
                res[21] = "&Help";
                res[22] = "&Send this error via Internet";
                res[23] = "&Attach a Screenshot image";
                res[24] = "&Copy to Clipboad";
                res[25] = "&Go to the Support Page";
                res[26] = "The application has encountered a problem. We are sorry for the inconvenience.";
                res[27] = "Restart application.";
                res[28] = "Terminate application";
                res[29] = "Please tell us about this problem.";
                res[30] = "We have created an error report that you can send to us. We will treat this report as confidential and anonymous.";
                res[31] = "To see what data the error report contains, ";
                res[32] = "click here";
                res[33] = "What were you doing when the problem happened (optional)?";
                res[34] = "Email address (optional):";
                res[35] = "&Send Error Report";
                res[36] = "&Don't Send";
                res[37] = "Send.";
                res[38] = "Message";
                res[39] = "Revolving DNS...";
                res[40] = "Login...";
                res[41] = "Connecting with server...";
                res[42] = "Connected with server.";
                res[43] = "Sending Message...";
                res[44] = "Message Send";
                res[45] = "Select project...";
                res[46] = "Searching...";
                res[47] = "Modifying...";
                res[48] = "Disconnecting...";
                res[49] = "Disconnected.";
                res[50] = "Request";
                res[51] = "Please describe the steps to reproduce the error:";
                res[52] = "&OK";
                res[53] = "Application";
                res[54] = "Start Date";
                res[55] = "Name/Description";
                res[56] = "Version Number";
                res[57] = "Parameters";
                res[58] = "Compilation Date";
                res[59] = "Up Time";
                res[60] = "Exception";
                res[61] = "Date";
                res[62] = "Address";
                res[63] = "Module Name";
                res[64] = "Module Version";
                res[65] = "Type";
                res[66] = "Message";
                res[67] = "ID";
                res[68] = "Count";
                res[69] = "Status";
                res[70] = "Note";
                res[71] = "User";
                res[72] = "ID";
                res[73] = "Name";
                res[74] = "Email";
                res[75] = "Company";
                res[76] = "Privileges";
                res[77] = "Active Controls";
                res[78] = "Form Class";
                res[79] = "Form Text";
                res[80] = "Control Class";
                res[81] = "Control Text";
                res[82] = "Computer";
                res[83] = "Name";
                res[84] = "Total Memory";
                res[85] = "Free Memory";
                res[86] = "Total Disk";
                res[87] = "Free Disk";
                res[88] = "System Up Time";
                res[89] = "Processor";
                res[90] = "Display Mode";
                res[91] = "Display DPI";
                res[92] = "Video Card";
                res[93] = "Printer";
                res[94] = "Operating System";
                res[95] = "Type";
                res[96] = "Build #";
                res[97] = "Update";
                res[98] = "Language";
                res[99] = "Charset";
                res[100] = "Network";
                res[101] = "IP Address";
                res[102] = "Submask";
                res[103] = "Gateway";
                res[104] = "DNS 1";
                res[105] = "DNS 2";
                res[106] = "DHCP";
                res[107] = "Custom Information";
                res[108] = "Address";
                res[109] = "Module";
                res[110] = "Unit";
                res[111] = "Class";
                res[112] = "Procedure/Method";
                res[113] = "Line";
                res[114] = "Main";
                res[115] = "Exception Thread";
                res[116] = "Running Thread";
                res[117] = "Calling Thread";
                res[118] = "ID";
                res[119] = "Priority";
                res[120] = "Class";
                res[121] = "Memory Leak";
                res[122] = "Data";
                res[123] = "Type";
                res[124] = "Size";
                res[125] = "Count";
                res[126] = "Handle";
                res[127] = "Name";
                res[128] = "Description";
                res[129] = "Version";
                res[130] = "Size";
                res[131] = "Modified";
                res[132] = "Path";
                res[133] = "ID";
                res[134] = "Name";
                res[135] = "Description";
                res[136] = "Version";
                res[137] = "Memory";
                res[138] = "Priority";
                res[139] = "Threads";
                res[140] = "Path";
                res[141] = "Registers";
                res[142] = "Stack";
                res[143] = "Memory Dump";
                res[144] = "The message was sent successfully";
                res[145] = "Sorry, sending the message didn't work.";
                res[146] = "These BUG is just closed." + "\r\n" + "Contact the program support to obtain an update.";
                res[147] = "Unknown error.";
                res[148] = "Invalid login request.";
                res[149] = "Invalid search request.";
                res[150] = "Invalid selection request.";
                res[151] = "Invalid insert request.";
                res[152] = "Invalid modify request.";
                res[153] = "This file is cracked." + "\r\n" + "The application will be closed.";
                res[154] = "Multi Free memory leak.";
                res[155] = "Memory Overrun leak.";
                res[156] = "The application seems to be frozen.";
                res[157] = "Invalid email.";
                return res;
            }
        }

        private String __AttachedFiles = "";
        /// <summary>
        /// This and the other initializers give the values an instance has before any file is
        /// loaded. A load overwrites only those whose tags are present.
        /// </summary>
        private int __ErrorsNumberToSave = 32;
        private int __ErrorsNumberToShowTerminateBtn = 3;
        private int __AutoCloseDialogSecs = 0;
        private int __AutoCrashNumber = 0;
        private int __AutoCrashMinutes = 0;
        private bool __ActivateLog;
        private bool __AppendLogs = true;
        private bool __SaveLogFile = true;
        private bool __ActivateHandle = true;
        private TerminateBtnOperation __AutoCrashOperation = TerminateBtnOperation.tbRestart;
        private TerminateBtnOperation __TerminateBtnOperation = TerminateBtnOperation.tbRestart;
        private WebSendMode __WebSendMode = WebSendMode.wsmNoSend;
        private EmailSendMode __EMailSendMode = EmailSendMode.esmNoSend;
        private String __WebURL = "";
        private String __WebUserID = "";
        private String __WebPassword = "";
        private String __EMailAddresses = "";
        private String __EMailMessage = "";
        private String __EMailSubject = "";
        private String __OutputPath = "";
        private String __FileName = "";
        private ushort __WebPort = 0;
        /// <summary>
        /// SetToDefaultOptions doesn't restore this or the other initial values when Default.eof is
        /// missing; only the texts are reset.
        /// </summary>
        private ExceptionDialogType __ExceptionDialogType = ExceptionDialogType.edtMSClassic;
        private LogOptions __LogOptions = LogOptions.loSaveModulesAndProcessesSections;
        /// <summary>
        /// The default combines several dialog flags; SaveToStream writes them as a comma-separated
        /// list of names.
        /// </summary>
        private ExceptionDialogOptions __ExceptionDialogOptions =
            ExceptionDialogOptions.edoSendErrorReportChecked |
            ExceptionDialogOptions.edoAttachScreenshotChecked |
            ExceptionDialogOptions.edoShowCopyToClipOption |
            ExceptionDialogOptions.edoShowDetailsButton |
            ExceptionDialogOptions.edoShowSendErrorReportOption |
            ExceptionDialogOptions.edoShowAttachScreenshotOption;
        /// <summary>
        /// Filled with nulls here, but every constructor replaces it with defaultMessageCollection
        /// before any use.
        /// </summary>
        private String[] __CustomizedTexts = new String[Enum.GetNames(typeof(MessageType)).Length];
        private ForegroundType __ForegroundTab = ForegroundType.ftGeneral;
        /// <summary>
        /// Two send flags are set by default, and the rest stay clear.
        /// </summary>
        private CommonSendOptions __CommonSendOptions = CommonSendOptions.sndSendScreenshot | CommonSendOptions.sndShowSendDialog;
        // tab SMTP
        private String __ProxyURL = "";
        /// <summary>
        /// This port and the SMTP port below are stored as ushort, matching ushort.Parse on load.
        /// </summary>
        private ushort __ProxyPort = 8080;
        private String __ProxyUserID = "";
        private String __ProxyPassword = "";
        private String __SMTPHost = "";
        private ushort __SMTPPort = 25;
        private String __SMTPUserID = "";
        private String __SMTPPassword = "";
        private String __SMTPFrom = "errors@mailer.example";
        // ctNEW: 6.0
        private String __SupportURL = "";
        private String __TrakerAssignTo = "";
        private String __TrakerCategory = "";
        private String __TrakerPassword = "";
        private String __TrakerProject = "";
        private String __TrakerTrialID = "";
        private String __TrakerUserID = "";
        /// <summary>
        /// Saved and loaded as plain encoded text, with no check on its value.
        /// </summary>
        private String __TextsCollection = "(none)";
        // end ctNEW: 6.0
        // ctNEW: 6.5.5
        private String __ZipPassword = "";
        // END ctNEW: 6.5.5
        //ctNEW: 6.5.5.2
        private String __HtmlLayout = @"<html>
  <head>
  </head>
  <body TopMargin=10 LeftMargin=10>
    <table width=""100%"" border=""0"">
      <tr>
        <td nowrap>
          <font face=""Lucida Console, Courier"" size=""2"">
            <%HTML_TAG%>
          </font>
        </td>
      </tr>
    </table>
  </body>
</html>";
        //ctNEW_END: 6.5.5.2
        // ctNEW: 6.5
        private List<EurekaExceptionFilter> __ExceptionFilters = new List<EurekaExceptionFilter>();
        // ctNEW_END: 6.5
        // ctNEW: 6.2
        private ShowOption __ShowOptions = (ShowOption)UInt64.MaxValue;

        /// <summary>
        /// Encrypts with DES under the fixed key and IV, and returns Base64 text. Null or empty
        /// input returns "", which DecryptPassword maps back to "".
        /// </summary>
        private String EncryptPassword(String Password)
        {
            if (String.IsNullOrEmpty(Password)) return "";
            // The encryptor's output goes into memStream through crStream.
            DESCryptoServiceProvider cryptic = new DESCryptoServiceProvider(); // will be used to perform the actual crypting
            MemoryStream memStream = new MemoryStream(); // will hold the crypted stream
            CryptoStream crStream = new CryptoStream(memStream, // will write the crypted bytes to the memStream
                                                      cryptic.CreateEncryptor(_cryptoKey, _initVector), // using my key and initial vector
                                                      CryptoStreamMode.Write); // this time we are writing to it

            // The StreamWriter's default encoding is UTF-8, which DecryptPassword's StreamReader
            // reads back.
            StreamWriter writeCrypted = new StreamWriter(crStream); // write to the stream
            writeCrypted.Write(Password); // write the message
            writeCrypted.Flush(); // just to be safe

            // FlushFinalBlock pads and writes the last DES block. Without it, the final block
            // would be missing, and decryption would fail or lose the tail.
            crStream.FlushFinalBlock(); // until the crypting done
            writeCrypted.Flush();

            // GetBuffer can return more bytes than were written, so only Length bytes are encoded.
            // An 11-byte password pads to 16 bytes, which gives 24 Base64 characters.
            return Convert.ToBase64String(memStream.GetBuffer(), 0, (int)memStream.Length); // return the crypted message
        }

        /// <summary>
        /// Reverses EncryptPassword: Base64 is decoded, then DES with the same key and IV is
        /// applied, and the text is read as UTF-8. Input that isn't Base64, or has bad padding,
        /// throws, which LoadFromStream passes on.
        /// </summary>
        private String DecryptPassword(String Password)
        {
            // Empty tags from SaveToStream come back as an empty password without touching DES.
            if (String.IsNullOrEmpty(Password)) return "";
            DESCryptoServiceProvider cryptic = new DESCryptoServiceProvider(); // will be used to perform the actual crypting
            MemoryStream memStream = new MemoryStream(Convert.FromBase64String(Password)); // will hold the crypted stream
            CryptoStream crStream = new CryptoStream(memStream, // will read the crypted bytes from the memStream
                                                      cryptic.CreateDecryptor(_cryptoKey, _initVector), // using my key and initial vector
                                                      CryptoStreamMode.Read); // we are reading from it

            StreamReader readDecrypted = new StreamReader(crStream); // read from the stream

            // The stream is read to its end, so the reader pulls every block through the
            // decryptor, including the last, padded one.
            return readDecrypted.ReadToEnd(); // read the decrypted message
        }
        #endregion
        #region Public properties
        /// <summary>
        /// Set by the file constructor only when the file exists. None of the save or load methods
        /// update it.
        /// </summary>
        public virtual String FileName
        {
            set
            {
                __FileName = value;
            }
            get
            {
                return __FileName;
            }
        }

        public virtual bool ActivateLog
        {
            set
            {
                __ActivateLog = value;
            }
            get
            {
                return __ActivateLog;
            }
        }

        public virtual bool AppendLogs
        {
            set
            {
                __AppendLogs = value;
            }
            get
            {
                return __AppendLogs;
            }
        }

        public virtual String AttachedFiles
        {
            set
            {
                __AttachedFiles = value;
            }
            get
            {
                return __AttachedFiles;
            }
        }

        public virtual int AutoCloseDialogSecs
        {
            set
            {
                __AutoCloseDialogSecs = value;
            }
            get
            {
                return __AutoCloseDialogSecs;
            }
        }

        public virtual int AutoCrashMinutes
        {
            set
            {
                __AutoCrashMinutes = value;
            }
            get
            {
                return __AutoCrashMinutes;
            }
        }

        public virtual int AutoCrashNumber
        {
            set
            {
                __AutoCrashNumber = value;
            }
            get
            {
                return __AutoCrashNumber;
            }
        }

        public virtual TerminateBtnOperation AutoCrashOperation
        {
            set
            {
                __AutoCrashOperation = value;
            }
            get
            {
                return __AutoCrashOperation;
            }
        }

        /// <summary>
        /// The setter stores the given array as is, with no length check. GetCustomText and
        /// SaveToStream then index it by MessageType value minus one, so an array shorter than the
        /// enum makes them throw.
        /// </summary>
        public virtual String[] CustomizedTexts
        {
            set
            {
                __CustomizedTexts = value;
            }
            get
            {
                return __CustomizedTexts;
            }
        }
        /// <summary>
        /// Unlike its neighbors, this property is not virtual. It is saved and loaded as encoded
        /// text.
        /// </summary>
        public String TextsCollection
        {
            set
            {
                __TextsCollection = value;
            }
            get
            {
                return __TextsCollection;
            }
        }

        public virtual CommonSendOptions CommonSendOptions
        {
            set
            {
                __CommonSendOptions = value;
            }
            get
            {
                return __CommonSendOptions;
            }
        }

        public virtual String EMailAddresses
        {
            set
            {
                __EMailAddresses = value;
            }
            get
            {
                return __EMailAddresses;
            }
        }

        public virtual String EMailMessage
        {
            set
            {
                __EMailMessage = value;
            }
            get
            {
                return __EMailMessage;
            }
        }

        public virtual EmailSendMode EMailSendMode
        {
            set
            {
                __EMailSendMode = value;
            }
            get
            {
                return __EMailSendMode;
            }
        }

        public virtual String EMailSubject
        {
            set
            {
                __EMailSubject = value;
            }
            get
            {
                return __EMailSubject;
            }
        }

        public virtual int ErrorsNumberToSave
        {
            set
            {
                __ErrorsNumberToSave = value;
            }
            get
            {
                return __ErrorsNumberToSave;
            }
        }

        public virtual int ErrorsNumberToShowTerminateBtn
        {
            set
            {
                __ErrorsNumberToShowTerminateBtn = value;
            }
            get
            {
                return __ErrorsNumberToShowTerminateBtn;
            }
        }

        public virtual ExceptionDialogOptions ExceptionDialogOptions
        {
            set
            {
                __ExceptionDialogOptions = value;
            }
            get
            {
                return __ExceptionDialogOptions;
            }
        }

        public virtual ExceptionDialogType ExceptionDialogType
        {
            set
            {
                __ExceptionDialogType = value;
            }
            get
            {
                return __ExceptionDialogType;
            }
        }

        public virtual ForegroundType ForegroundTab
        {
            set
            {
                __ForegroundTab = value;
            }
            get
            {
                return __ForegroundTab;
            }
        }

        public virtual String HtmlLayout
        {
            set
            {
                __HtmlLayout = value;
            }
            get
            {
                return __HtmlLayout;
            }
        }

        public virtual LogOptions LogOptions
        {
            set
            {
                __LogOptions = value;
            }
            get
            {
                return __LogOptions;
            }
        }

        public virtual ShowOption ShowOptions
        {
            set
            {
                __ShowOptions = value;
            }
            get
            {
                return __ShowOptions;
            }
        }

        public virtual String OutputPath
        {
            set
            {
                __OutputPath = value;
            }
            get
            {
                return __OutputPath;
            }
        }

        /// <summary>
        /// Kept as plain text in memory. Like the other passwords, it is encrypted only inside
        /// SaveToStream and decrypted inside LoadFromStream.
        /// </summary>
        public virtual String ProxyPassword
        {
            set
            {
                __ProxyPassword = value;
            }
            get
            {
                return __ProxyPassword;
            }
        }

        public virtual ushort ProxyPort
        {
            set
            {
                __ProxyPort = value;
            }
            get
            {
                return __ProxyPort;
            }
        }

        public virtual String ProxyURL
        {
            set
            {
                __ProxyURL = value;
            }
            get
            {
                return __ProxyURL;
            }
        }

        public virtual String ProxyUserID
        {
            set
            {
                __ProxyUserID = value;
            }
            get
            {
                return __ProxyUserID;
            }
        }

        public virtual bool SaveLogFile
        {
            set
            {
                __SaveLogFile = value;
            }
            get
            {
                return __SaveLogFile;
            }
        }

        public virtual String SMTPFrom
        {
            set
            {
                __SMTPFrom = value;
            }
            get
            {
                return __SMTPFrom;
            }
        }

        public virtual String SMTPHost
        {
            set
            {
                __SMTPHost = value;
            }
            get
            {
                return __SMTPHost;
            }
        }

        public virtual String SMTPPassword
        {
            set
            {
                __SMTPPassword = value;
            }
            get
            {
                return __SMTPPassword;
            }
        }

        public virtual ushort SMTPPort
        {
            set
            {
                __SMTPPort = value;
            }
            get
            {
                return __SMTPPort;
            }
        }

        public virtual String SMTPUserID
        {
            set
            {
                __SMTPUserID = value;
            }
            get
            {
                return __SMTPUserID;
            }
        }

        public virtual String SupportURL
        {
            set
            {
                __SupportURL = value;
            }
            get
            {
                return __SupportURL;
            }
        }

        public virtual bool ActivateHandle
        {
            set
            {
                __ActivateHandle = value;
            }
            get
            {
                return __ActivateHandle;
            }
        }

        /// <summary>
        /// The setter keeps the caller's list instance, and Assign and LoadFromStream both replace
        /// it whole rather than editing it.
        /// </summary>
        public virtual List<EurekaExceptionFilter> ExceptionFilters
        {
            set
            {
                __ExceptionFilters = value;
            }
            get
            {
                return __ExceptionFilters;
            }
        }

        public virtual TerminateBtnOperation TerminateBtnOperation
        {
            set
            {
                __TerminateBtnOperation = value;
            }
            get
            {
                return __TerminateBtnOperation;
            }
        }

        public virtual String TrakerAssignTo
        {
            set
            {
                __TrakerAssignTo = value;
            }
            get
            {
                return __TrakerAssignTo;
            }
        }

        public virtual String TrakerCategory
        {
            set
            {
                __TrakerCategory = value;
            }
            get
            {
                return __TrakerCategory;
            }
        }

        public virtual String TrakerPassword
        {
            set
            {
                __TrakerPassword = value;
            }
            get
            {
                return __TrakerPassword;
            }
        }

        public virtual String TrakerProject
        {
            set
            {
                __TrakerProject = value;
            }
            get
            {
                return __TrakerProject;
            }
        }

        public virtual String TrakerTrialID
        {
            set
            {
                __TrakerTrialID = value;
            }
            get
            {
                return __TrakerTrialID;
            }
        }

        public virtual String TrakerUserID
        {
            set
            {
                __TrakerUserID = value;
            }
            get
            {
                return __TrakerUserID;
            }
        }

        public virtual String WebPassword
        {
            set
            {
                __WebPassword = value;
            }
            get
            {
                return __WebPassword;
            }
        }

        public virtual ushort WebPort
        {
            set
            {
                __WebPort = value;
            }
            get
            {
                return __WebPort;
            }
        }

        public virtual WebSendMode WebSendMode
        {
            set
            {
                __WebSendMode = value;
            }
            get
            {
                return __WebSendMode;
            }
        }

        public virtual String WebURL
        {
            set
            {
                __WebURL = value;
            }
            get
            {
                return __WebURL;
            }
        }

        public virtual String WebUserID
        {
            set
            {
                __WebUserID = value;
            }
            get
            {
                return __WebUserID;
            }
        }

        public virtual String ZipPassword
        {
            set
            {
                __ZipPassword = value;
            }
            get
            {
                return __ZipPassword;
            }
        }
        #endregion
        #region Legacy "Messages" class "implementation"
        /// <summary>
        /// Looks up a text by message type. Value 1 maps to slot 0, and a value outside 1 to Length
        /// throws IndexOutOfRangeException.
        /// </summary>
        public String GetCustomText(MessageType msgType)
        {
            return __CustomizedTexts[(int)msgType - 1];
        }

        /// <summary>
        /// Writes into the current array in place. After Assign, that array is shared with the
        /// source object, so the change shows up there too.
        /// </summary>
        public void SetCustomText(MessageType msgType, String value)
        {
            __CustomizedTexts[(int)msgType - 1] = value;
        }
        #endregion
        #region Help methods
        /// <summary>
        /// Returns true only when every bit of opt is set in ShowOptions. With ShowOptions = A and
        /// opt = A|B, (A|B)&amp;A = A, which differs from A|B, so the result is false. The all-ones
        /// default makes every check true.
        /// </summary>
        public bool GetShowOption(ShowOption opt)
        {
            return (opt & ShowOptions) == opt;
        }
        #endregion
    }
    #endregion
}
