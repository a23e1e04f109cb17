/*
 * Declares the enumerations and the progress delegate shared by PridaDex's options, dialogs, log
 * and senders. Most are plain counters starting at 0. MessageType starts at 1 so that it lines up
 * with the custom text slots. ShowOption, ExceptionDialogOptions, CommonSendOptions and LogOptions
 * are bit flags that are combined with | and tested with &. Several flag members are second names
 * for the same bit, so one value can carry two names. Values come from declaration order, so
 * inserting or moving a member renumbers every member after it, which shifts text slots and
 * changes which EmailSendMode values show the send dialog.
 */
using System;

namespace PridaDex
{
    /// <summary>
    /// One name per customized text, numbered from 1 in the order of NorteRenOptions' default
    /// texts; GetCustomText reads slot value - 1.
    /// </summary>
    public enum MessageType
    {
        /// <summary>
        /// Because the first value is 1, a member's slot index is its value minus 1. For example,
        /// mtQuestionMsgCaption (2) reads slot 1, and mtInvalidEmailMsg, the 158th and last member,
        /// reads slot 157. Adding a member anywhere except the end moves the slot of every member
        /// after it.
        /// </summary>
        mtInformationMsgCaption = 1,
        mtQuestionMsgCaption,
        mtErrorMsgCaption,
        mtDialog_Caption,
        mtDialog_ErrorMsgCaption,
        mtDialog_GeneralCaption,
        mtDialog_GeneralHeader,
        mtDialog_CallStackCaption,
        mtDialog_CallStackHeader,
        mtDialog_ModulesCaption,
        mtDialog_ModulesHeader,
        mtDialog_ProcessesCaption,
        mtDialog_ProcessesHeader,
        mtDialog_AsmCaption,
        mtDialog_AsmHeader,
        mtDialog_CPUCaption,
        mtDialog_CPUHeader,
        mtDialog_OKButtonCaption,
        mtDialog_TerminateButtonCaption,
        mtDialog_RestartButtonCaption,
        mtDialog_DetailsButtonCaption,
        mtDialog_CustomButtonCaption,
        mtDialog_SendMessage,
        mtDialog_ScreenshotMessage,
        mtDialog_CopyMessage,
        mtDialog_SupportMessage,
        mtMSDialog_ErrorMsgCaption,
        mtMSDialog_RestartCaption,
        mtMSDialog_TerminateCaption,
        mtMSDialog_PleaseCaption,
        mtMSDialog_DescriptionCaption,
        mtMSDialog_SeeDetailsCaption,
        mtMSDialog_SeeClickCaption,
        mtMSDialog_HowToReproduceCaption,
        mtMSDialog_EmailCaption,
        mtMSDialog_SendButtonCaption,
        mtMSDialog_NoSendButtonCaption,
        /// <summary>
        /// The members from mtSendDialog_Login to mtSendDialog_Disconnected are in the same order
        /// as SendState's members. mtSendDialog_Resolving has no SendState counterpart.
        /// </summary>
        mtSendDialog_Caption,
        mtSendDialog_Message,
        mtSendDialog_Resolving,
        mtSendDialog_Login,
        mtSendDialog_Connecting,
        mtSendDialog_Connected,
        mtSendDialog_Sending,
        mtSendDialog_Sent,
        mtSendDialog_SelectProject,
        mtSendDialog_Searching,
        mtSendDialog_Modifying,
        mtSendDialog_Disconnecting,
        mtSendDialog_Disconnected,
        mtReproduceDialog_Caption,
        mtReproduceDialog_Request,
        mtReproduceDialog_OKButtonCaption,
        /// <summary>
        /// The mtLog_ names list each log section's header and then its fields, in the same order
        /// as ShowOption's bits. For example, mtLog_AppStartDate to mtLog_AppUpTime line up with
        /// soAppStartDate to soAppUpTime. ShowOption has no bits for the headers or for
        /// mtLog_CustInfoHeader.
        /// </summary>
        mtLog_AppHeader,
        mtLog_AppStartDate,
        mtLog_AppName,
        mtLog_AppVersionNumber,
        mtLog_AppParameters,
        mtLog_AppCompilationDate,
        mtLog_AppUpTime,
        mtLog_ExcHeader,
        mtLog_ExcDate,
        mtLog_ExcAddress,
        mtLog_ExcModuleName,
        mtLog_ExcModuleVersion,
        mtLog_ExcType,
        mtLog_ExcMessage,
        mtLog_ExcID,
        mtLog_ExcCount,
        mtLog_ExcStatus,
        mtLog_ExcNote,
        mtLog_UserHeader,
        mtLog_UserID,
        mtLog_UserName,
        mtLog_UserEmail,
        mtLog_UserCompany,
        mtLog_UserPrivileges,
        mtLog_ActCtrlsHeader,
        mtLog_ActCtrlsFormClass,
        mtLog_ActCtrlsFormText,
        mtLog_ActCtrlsControlClass,
        mtLog_ActCtrlsControlText,
        mtLog_CmpHeader,
        mtLog_CmpName,
        mtLog_CmpTotalMemory,
        mtLog_CmpFreeMemory,
        mtLog_CmpTotalDisk,
        mtLog_CmpFreeDisk,
        mtLog_CmpSystemUpTime,
        mtLog_CmpProcessor,
        mtLog_CmpDisplayMode,
        mtLog_CmpDisplayDPI,
        mtLog_CmpVideoCard,
        mtLog_CmpPrinter,
        mtLog_OSHeader,
        mtLog_OSType,
        mtLog_OSBuildN,
        mtLog_OSUpdate,
        mtLog_OSLanguage,
        mtLog_OSCharset,
        mtLog_NetHeader,
        mtLog_NetIP,
        mtLog_NetSubmask,
        mtLog_NetGateway,
        mtLog_NetDNS1,
        mtLog_NetDNS2,
        mtLog_NetDHCP,
        mtLog_CustInfoHeader,
        mtCallStack_Address,
        mtCallStack_Name,
        mtCallStack_Unit,
        mtCallStack_Class,
        mtCallStack_Procedure,
        mtCallStack_Line,
        mtCallStack_MainThread,
        mtCallStack_ExceptionThread,
        mtCallStack_RunningThread,
        mtCallStack_CallingThread,
        mtCallStack_ThreadID,
        mtCallStack_ThreadPriority,
        mtCallStack_ThreadClass,
        mtCallStack_LeakCaption,
        mtCallStack_LeakData,
        mtCallStack_LeakType,
        mtCallStack_LeakSize,
        mtCallStack_LeakCount,
        mtModules_Handle,
        mtModules_Name,
        mtModules_Description,
        mtModules_Version,
        mtModules_Size,
        mtModules_LastModified,
        mtModules_Path,
        mtProcesses_ID,
        mtProcesses_Name,
        mtProcesses_Description,
        mtProcesses_Version,
        mtProcesses_Memory,
        mtProcesses_Priority,
        mtProcesses_Threads,
        mtProcesses_Path,
        mtCPU_Registers,
        mtCPU_Stack,
        mtCPU_MemoryDump,
        /// <summary>
        /// The members from mtSend_BugClosedMsg to mtSend_InvalidModifyMsg are in the same order as
        /// SendResult's failures, BugClosed (-1) to InvalidModify (-7).
        /// </summary>
        mtSend_SuccessMsg,
        mtSend_FailureMsg,
        mtSend_BugClosedMsg,
        mtSend_UnknownErrorMsg,
        mtSend_InvalidLoginMsg,
        mtSend_InvalidSearchMsg,
        mtSend_InvalidSelectionMsg,
        mtSend_InvalidInsertMsg,
        mtSend_InvalidModifyMsg,
        mtFileCrackedMsg,
        mtException_LeakMultiFree,
        mtException_LeakMemoryOverrun,
        mtException_AntiFreeze,
        mtInvalidEmailMsg
    }

    /// <summary>
    /// One bit per general log field; the default is every bit set.
    /// </summary>
    [Flags]
    public enum ShowOption : ulong
    {
        /// <summary>
        /// Each member is a single bit, numbered 0 to 46, so the whole set fits in the 64-bit base
        /// type. soAppStartDate is 1 and soNetDHCP is 2^46, and all bits together give 2^47 - 1.
        /// </summary>
        soAppStartDate = 1UL << 0,
        soAppName = 1UL << 1,
        soAppVersionNumber = 1UL << 2,
        soAppParameters = 1UL << 3,
        soAppCompilationDate = 1UL << 4,
        soAppUpTime = 1UL << 5,
        soExcDate = 1UL << 6,
        soExcAddress = 1UL << 7,
        soExcModuleName = 1UL << 8,
        soExcModuleVersion = 1UL << 9,
        soExcType = 1UL << 10,
        soExcMessage = 1UL << 11,
        soExcID = 1UL << 12,
        soExcCount = 1UL << 13,
        soExcStatus = 1UL << 14,
        soExcNote = 1UL << 15,
        soUserID = 1UL << 16,
        soUserName = 1UL << 17,
        soUserEmail = 1UL << 18,
        soUserCompany = 1UL << 19,
        soUserPrivileges = 1UL << 20,
        soActCtlsFormClass = 1UL << 21,
        soActCtlsFormText = 1UL << 22,
        soActCtlsControlClass = 1UL << 23,
        soActCtlsControlText = 1UL << 24,
        soCmpName = 1UL << 25,
        soCmpTotalMemory = 1UL << 26,
        soCmpFreeMemory = 1UL << 27,
        soCmpTotalDisk = 1UL << 28,
        soCmpFreeDisk = 1UL << 29,
        soCmpSysUpTime = 1UL << 30,
        soCmpProcessor = 1UL << 31,
        /// <summary>
        /// From bit 32 on, the 1UL literal is required. An int shifted by 32 has its shift count
        /// masked to 0, which gives 1, the same value as soAppStartDate.
        /// </summary>
        soCmpDisplayMode = 1UL << 32,
        soCmpDisplayDPI = 1UL << 33,
        soCmpVideoCard = 1UL << 34,
        soCmpPrinter = 1UL << 35,
        soOSType = 1UL << 36,
        soOSBuildN = 1UL << 37,
        soOSUpdate = 1UL << 38,
        soOSLanguage = 1UL << 39,
        soOSCharset = 1UL << 40,
        soNetIP = 1UL << 41,
        soNetSubmask = 1UL << 42,
        soNetGateway = 1UL << 43,
        soNetDNS1 = 1UL << 44,
        soNetDNS2 = 1UL << 45,
        soNetDHCP = 1UL << 46
    }

    /// <summary>
    /// Some bits have two names: the "...Checked" names and edoSendErrorReport / edoSendScreenshot
    /// set the default tick, the "Show...Option" names show the control, eo... are older names.
    /// </summary>
    [Flags]
    public enum ExceptionDialogOptions
    {
        /// <summary>
        /// The bits run from 1 to 256, so any mix of options is their sum. For example,
        /// edoSendErrorReportChecked | edoShowDetailsButton | edoShowInDetailedMode is 1 + 8 + 128
        /// = 137.
        /// </summary>
        edoSendErrorReportChecked = 1,
        /// <summary>
        /// An alias has the same value as its partner. Enum.ToString on such a value therefore
        /// shows only one of the two names, and a switch cannot use both as case labels.
        /// </summary>
        edoSendErrorReport = edoSendErrorReportChecked,
        edoAttachScreenshotChecked = 2,
        edoSendScreenshot = edoAttachScreenshotChecked,
        edoShowCopyToClipOption = 4,
        edoShowCopyErrorOption = edoShowCopyToClipOption,
        edoShowDetailsButton = 8,
        eoShowDetailsButton = edoShowDetailsButton,
        edoShowSendErrorReportOption = 16,
        edoShowAttachErrorOption = edoShowSendErrorReportOption,
        edoShowAttachScreenshotOption = 32,
        edoShowCustomButton = 64,
        /// <summary>
        /// In the dialog tests, setting this bit makes the NorteRen dialog type open on its tabbed
        /// NorteRenDialog first. Without it, the compact MessageBoxDialog appears first.
        /// </summary>
        edoShowInDetailedMode = 128,
        eoShowInDetailedMode = edoShowInDetailedMode,
        edoShowInTopMostMode = 256
    }

    [Flags]
    public enum CommonSendOptions
    {
        /// <summary>
        /// 0 sets none of these options; the dialog tests start from 0. A combination such as
        /// sndShowSendDialog | sndSendScreenshot is 1 + 16 = 17.
        /// </summary>
        sndShowSendDialog = 1,
        sndShowSuccessFailureMsg = 2,
        sndSendEntireLog = 4,
        sndSendXMLLogCopy = 8,
        sndSendScreenshot = 16,
        sndUseOnlyActiveWindow = 32,
        sndSendInSeparatedThread = 64,
        sndAddDateInFileName = 128,
        sndAddComputerNameInFileName = 256
    }

    /// <summary>
    /// loReproduceSteps and loProcessesInfo are second names of loAppendReproduceText and
    /// loSaveModulesAndProcessesSections.
    /// </summary>
    [Flags]
    public enum LogOptions
    {
        /// <summary>
        /// The bits run from 1 to 32. loReproduceSteps and loProcessesInfo add no new values, so
        /// there are six distinct bits.
        /// </summary>
        loNoDuplicateErrors = 1,
        loAppendReproduceText = 2,
        loReproduceSteps = loAppendReproduceText,
        loDeleteLogAtVersionChange = 4,
        loAddMachineName = 8,
        loSaveModulesAndProcessesSections = 16,
        loProcessesInfo = loSaveModulesAndProcessesSections,
        loEventLog = 32
    }

    public enum TerminateBtnOperation
    {
        /// <summary>
        /// tbNone is 0, the value left when nothing else is set. In the dialog tests, a dialog's
        /// OutData.TerminateOrRestart records tbTerminate or tbRestart.
        /// </summary>
        tbNone = 0,
        tbTerminate,
        tbRestart
    }

    /// <summary>
    /// SendHandler shows the send dialog for every mode declared after esmEmailClient.
    /// </summary>
    public enum EmailSendMode
    {
        /// <summary>
        /// Values run from 0 to 4. By the rule above, only esmSMTPClient (2), esmSMTPSSLClient (3)
        /// and esmSMTPServer (4) show the send dialog, and any mode added after esmEmailClient
        /// would join them.
        /// </summary>
        esmNoSend = 0,
        esmEmailClient,
        esmSMTPClient,
        esmSMTPSSLClient,
        esmSMTPServer
    }

    public enum WebSendMode
    {
        wsmNoSend = 0,
        wsmHTTP,
        wsmHTTPS,
        wsmFTP,
        wsmBugZilla,
        wsmFogBugz,
        wsmMantis
    }

    public enum ExceptionDialogType
    {
        /// <summary>
        /// The dialog tests expect edtMSClassic for a freshly built NorteRenOptions. With edtNone
        /// the report is sent at once, and no atShowedExceptionInfo action is raised.
        /// </summary>
        edtNone = 0,
        edtMessageBox,
        edtMSClassic,
        edtNorteRen
    }

    public enum FilterDialogType
    {
        /// <summary>
        /// fdtUnchanged takes 0, so each dialog here is one higher than its ExceptionDialogType
        /// counterpart. For example, fdtMSClassic is 3 while edtMSClassic is 2.
        /// </summary>
        fdtUnchanged = 0,
        fdtNone,
        fdtMessageBox,
        fdtMSClassic,
        fdtNorteRen
    }

    public enum FilterActionType
    {
        fatNone = 0,
        fatTerminate,
        fatRestart
    }

    public enum FilterExceptionType
    {
        /// <summary>
        /// The only member, so every value of this type that is declared is 0.
        /// </summary>
        fetUnhandled = 0
    }

    public enum FilterHandlerType
    {
        fhtNorteRen = 0
    }

    /// <summary>
    /// Index of the tab NorteRenDialog opens on.
    /// </summary>
    public enum ForegroundType
    {
        /// <summary>
        /// The dialog tests see the tabs in the order General, Call Stack, Modules, Processes, so
        /// ftGeneral (0) selects the first tab.
        /// </summary>
        ftGeneral = 0
    }

    public enum EurekaActionType
    {
        /// <summary>
        /// Values run from 0 for atShowingExceptionInfo to 8 for atTerminating. The host's
        /// ExceptionActionNotify receives one action per step with a ref flag. Clearing that flag
        /// vetoes the step, as the dialog tests do for atSendingEmail and atTerminating.
        /// </summary>
        atShowingExceptionInfo,
        atShowedExceptionInfo,
        atSavingLogFile,
        atSavedLogFile,
        atSendingEmail,
        atSentEmail,
        atSendingWebMessage,
        atSentWebMessage,
        atTerminating
    }

    public enum RequestMethod
    {
        Get,
        Post,
        BinaryPost
    }

    /// <summary>
    /// OK is 0 and the failures are negative; Ignored counts as a success.
    /// </summary>
    public enum SendResult
    {
        /// <summary>
        /// Ignored is declared first but is positive, so a check such as result &gt;= 0 accepts
        /// both OK and Ignored, and any negative value is a failure.
        /// </summary>
        Ignored = 1,
        OK = 0,
        BugClosed = -1,
        UnknownError = -2,
        InvalidLogin = -3,
        InvalidSearch = -4,
        InvalidSelection = -5,
        InvalidInsert = -6,
        InvalidModify = -7
    }

    public enum SendState
    {
        Login,
        Connecting,
        Connected,
        Sending,
        Sent,
        SelectProject,
        Searching,
        Modifying,
        Disconnecting,
        Disconnected
    }

    public enum SmtpStatus
    {
        Init,
        MxRecordResolving,
        Connecting,
        Connected,
        StartTls,
        Authentication,
        Sending,
        Completed
    }

    public enum ConnectionType
    {
        /// <summary>
        /// Passed as the first argument of InternetProgressFunction, together with the total size
        /// and the bytes sent so far.
        /// </summary>
        Connection,
        Connected,
        Sending
    }

    /// <summary>
    /// Upload progress: the state, the total size and the bytes sent so far.
    /// </summary>
    public delegate void InternetProgressFunction(ConnectionType connectionType, long totalSize, long bytesSent);
}
