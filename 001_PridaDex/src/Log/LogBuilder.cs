/*
 * Builds one crash report entry from an exception and the reporting options, adds it to the log
 * file and saves it. GenerateLogEntries opens the log and fills a LogItem with labelled fields,
 * grouped under headers. It then turns the exception chain into call stack rows and, when the
 * option is set, lists the loaded modules and running processes. getGridSection renders each of
 * these tables as fixed-width text. The finished entry is appended, the whole log is saved, and
 * the LogFile is handed back through exceptData.InData.Log. LogFile's constructor reloads only
 * blocks that contain a grid marker, and the call stack table always supplies one.
 */
namespace PridaDex.Log
{
	using System;
	using System.IO;
	using System.Collections.Generic;
	using System.Diagnostics;
	using System.Reflection;
	using System.Text.RegularExpressions;
	using System.Windows.Forms;

	internal class LogBuilder
	{
		/// <summary>
		/// Entries are laid out with the same Environment.NewLine that LogFile splits and searches
		/// on, so saved text and parsing stay in step.
		/// </summary>
		private static readonly string _new_line = Environment.NewLine;

		/// <summary>
		/// The exceptData is passed by ref, and the result goes back by storing the updated LogFile
		/// in exceptData.InData.Log at the end.
		/// </summary>
		public static void GenerateLogEntries(ref ExceptionData exceptData)
		{
			NorteRenOptions opt = exceptData.InData.Options;
			Exception exc = exceptData.InData.Error;

			// Loads any existing entries from the configured file, or starts empty if the file
			// does not exist.
			LogFile log = new LogFile(opt.LogFileName());

			string curVer, oldVer;
			// Check deletion of log at version change
			if ((exceptData.InData.Options.LogOptions & LogOptions.loDeleteLogAtVersionChange) != 0)
			{
				curVer = SystemInfo.GetProgramVersion();
				// Reads field "1.3" from the newest entry. On an empty log the index is -1,
				// GetItemValue returns null, the values differ, and the file is deleted and
				// recreated.
				oldVer = log.GetItemValue("1.3", log.Count - 1);
				if (curVer != oldVer)
				{
					// Delete file and create new one
					File.Delete(opt.LogFileName());
					// A LogFile on the just-deleted path starts with no items, so the new entry
					// becomes the only one.
					log = new LogFile(opt.LogFileName());
				}
			}

			LogItem item;
			// Each AddItem takes a caption from the custom texts, a value, and the matching show
			// option, in the order the fields appear in the entry.
			item = new LogItem(LogItem.ReportFirstHeader);
			
			item.AddHeader(opt.GetCustomText(MessageType.mtLog_AppHeader));
			item.AddItem(opt.GetCustomText(MessageType.mtLog_AppStartDate), SystemInfo.GetProgramStartTime().ToString(), opt.GetShowOption(ShowOption.soAppStartDate));
			item.AddItem(opt.GetCustomText(MessageType.mtLog_AppName), SystemInfo.GetProgramName(), opt.GetShowOption(ShowOption.soAppName));
			item.AddItem(opt.GetCustomText(MessageType.mtLog_AppVersionNumber), SystemInfo.GetProgramVersion(), opt.GetShowOption(ShowOption.soAppVersionNumber));
			item.AddItem(opt.GetCustomText(MessageType.mtLog_AppParameters), SystemInfo.GetProgramParameters(), opt.GetShowOption(ShowOption.soAppParameters));
			item.AddItem(opt.GetCustomText(MessageType.mtLog_AppCompilationDate), SystemInfo.GetGMTDate(SystemInfo.GetProgramCompilationTime()), opt.GetShowOption(ShowOption.soAppCompilationDate));
			item.AddItem(opt.GetCustomText(MessageType.mtLog_AppUpTime), SystemInfo.GetProgramUpTime().ToString(), opt.GetShowOption(ShowOption.soAppUpTime));

			item.AddHeader(opt.GetCustomText(MessageType.mtLog_ExcHeader));
			item.AddItem(opt.GetCustomText(MessageType.mtLog_ExcDate), SystemInfo.GetExceptionTime(exc).ToString(), opt.GetShowOption(ShowOption.soExcDate));
			item.AddItem(opt.GetCustomText(MessageType.mtLog_ExcAddress), SystemInfo.GetExceptionAddress(exc), opt.GetShowOption(ShowOption.soExcAddress));
			item.AddItem(opt.GetCustomText(MessageType.mtLog_ExcModuleName), SystemInfo.GetExceptionModuleName(exceptData), opt.GetShowOption(ShowOption.soExcModuleName));
			item.AddItem(opt.GetCustomText(MessageType.mtLog_ExcModuleVersion), SystemInfo.GetExceptionModuleVersion(exceptData), opt.GetShowOption(ShowOption.soExcModuleVersion));
			item.AddItem(opt.GetCustomText(MessageType.mtLog_ExcType), SystemInfo.GetExceptionType(exceptData), opt.GetShowOption(ShowOption.soExcType));
			item.AddItem(opt.GetCustomText(MessageType.mtLog_ExcMessage), SystemInfo.GetExceptionMessage(exceptData), opt.GetShowOption(ShowOption.soExcMessage));
			item.AddItem(opt.GetCustomText(MessageType.mtLog_ExcID), exceptData.InData.BugID, opt.GetShowOption(ShowOption.soExcID));
			// A new entry always starts with count "1", status "New" and an empty note. These are
			// single-line values that LogFile.SetSingleLineItemValue can later rewrite in place.
			item.AddItem(opt.GetCustomText(MessageType.mtLog_ExcCount), "1", opt.GetShowOption(ShowOption.soExcCount));
			item.AddItem(opt.GetCustomText(MessageType.mtLog_ExcStatus), "New", opt.GetShowOption(ShowOption.soExcStatus));
			item.AddItem(opt.GetCustomText(MessageType.mtLog_ExcNote), "", opt.GetShowOption(ShowOption.soExcNote));

			item.AddHeader(opt.GetCustomText(MessageType.mtLog_UserHeader));
			item.AddItem(opt.GetCustomText(MessageType.mtLog_UserID), SystemInfo.GetUserId(), opt.GetShowOption(ShowOption.soUserID));
			item.AddItem(opt.GetCustomText(MessageType.mtLog_UserName), SystemInfo.GetUserName(), opt.GetShowOption(ShowOption.soUserName));

			// The user email comes from the "UserEmail" key of Advanced.xml rather than from
			// SystemInfo.
			XmlFileData advanced = new XmlFileData(NorteRenMisc.GetRealFileName("Advanced.xml"));

			item.AddItem(opt.GetCustomText(MessageType.mtLog_UserEmail), advanced["UserEmail"], opt.GetShowOption(ShowOption.soUserEmail));
			item.AddItem(opt.GetCustomText(MessageType.mtLog_UserCompany), SystemInfo.GetCompanyName(), opt.GetShowOption(ShowOption.soUserCompany));
			item.AddItem(opt.GetCustomText(MessageType.mtLog_UserPrivileges), SystemInfo.GetUserRole(), opt.GetShowOption(ShowOption.soUserPrivileges));

			item.AddHeader(opt.GetCustomText(MessageType.mtLog_ActCtrlsHeader));
			item.AddItem(opt.GetCustomText(MessageType.mtLog_ActCtrlsFormClass), SystemInfo.GetActiveFormClass(), opt.GetShowOption(ShowOption.soActCtlsFormClass));
			item.AddItem(opt.GetCustomText(MessageType.mtLog_ActCtrlsFormText), SystemInfo.GetActiveFormText(), opt.GetShowOption(ShowOption.soActCtlsFormText));
			item.AddItem(opt.GetCustomText(MessageType.mtLog_ActCtrlsControlClass), SystemInfo.GetActiveControlName(), opt.GetShowOption(ShowOption.soActCtlsControlClass));
			item.AddItem(opt.GetCustomText(MessageType.mtLog_ActCtrlsControlText), SystemInfo.GetActiveControlText(), opt.GetShowOption(ShowOption.soActCtlsControlText));

			item.AddHeader(opt.GetCustomText(MessageType.mtLog_CmpHeader));
			item.AddItem(opt.GetCustomText(MessageType.mtLog_CmpName), SystemInfo.GetMachineName(), opt.GetShowOption(ShowOption.soCmpName));
			item.AddItem(opt.GetCustomText(MessageType.mtLog_CmpTotalMemory), SystemInfo.GetTotalMemorySize().ToString(), opt.GetShowOption(ShowOption.soCmpTotalMemory));
			item.AddItem(opt.GetCustomText(MessageType.mtLog_CmpFreeMemory), SystemInfo.GetFreeMemorySize().ToString(), opt.GetShowOption(ShowOption.soCmpFreeMemory));
			item.AddItem(opt.GetCustomText(MessageType.mtLog_CmpTotalDisk), SystemInfo.GetTotalDriveSize().ToString(), opt.GetShowOption(ShowOption.soCmpTotalDisk));
			item.AddItem(opt.GetCustomText(MessageType.mtLog_CmpFreeDisk), SystemInfo.GetFreeDriveSize().ToString(), opt.GetShowOption(ShowOption.soCmpFreeDisk));
			item.AddItem(opt.GetCustomText(MessageType.mtLog_CmpSystemUpTime), SystemInfo.GetOsUptime(), opt.GetShowOption(ShowOption.soCmpSysUpTime));
			item.AddItem(opt.GetCustomText(MessageType.mtLog_CmpProcessor), SystemInfo.GetProcessorInfo(), opt.GetShowOption(ShowOption.soCmpProcessor));
			item.AddItem(opt.GetCustomText(MessageType.mtLog_CmpDisplayMode), SystemInfo.GetScreenSize(), opt.GetShowOption(ShowOption.soCmpDisplayMode));
			item.AddItem(opt.GetCustomText(MessageType.mtLog_CmpDisplayDPI), SystemInfo.GetScreenDpi(), opt.GetShowOption(ShowOption.soCmpDisplayDPI));
			// The video card field is always written with an empty value.
			item.AddItem(opt.GetCustomText(MessageType.mtLog_CmpVideoCard), "", opt.GetShowOption(ShowOption.soCmpVideoCard));
			item.AddItem(opt.GetCustomText(MessageType.mtLog_CmpPrinter), SystemInfo.GetDefaultPrinter(), opt.GetShowOption(ShowOption.soCmpPrinter));

			item.AddHeader(opt.GetCustomText(MessageType.mtLog_OSHeader));
			item.AddItem(opt.GetCustomText(MessageType.mtLog_OSType), SystemInfo.GetOsVersion(), opt.GetShowOption(ShowOption.soOSType));
			item.AddItem(opt.GetCustomText(MessageType.mtLog_OSBuildN), SystemInfo.GetOsBuild(), opt.GetShowOption(ShowOption.soOSBuildN));
			item.AddItem(opt.GetCustomText(MessageType.mtLog_OSUpdate), SystemInfo.GetOsServicePack(), opt.GetShowOption(ShowOption.soOSUpdate));
			item.AddItem(opt.GetCustomText(MessageType.mtLog_OSLanguage), SystemInfo.GetOsLanguage(), opt.GetShowOption(ShowOption.soOSLanguage));
			item.AddItem(opt.GetCustomText(MessageType.mtLog_OSCharset), SystemInfo.GetOsCharset(), opt.GetShowOption(ShowOption.soOSCharset));

			item.AddHeader(opt.GetCustomText(MessageType.mtLog_NetHeader));
			item.AddItem(opt.GetCustomText(MessageType.mtLog_NetIP), SystemInfo.GetIpAddresses().ToString(), opt.GetShowOption(ShowOption.soNetIP));
			item.AddItem(opt.GetCustomText(MessageType.mtLog_NetSubmask), SystemInfo.GetIpSubMasks().ToString(), opt.GetShowOption(ShowOption.soNetSubmask));
			item.AddItem(opt.GetCustomText(MessageType.mtLog_NetGateway), SystemInfo.GetGateWaysAddresses().ToString(), opt.GetShowOption(ShowOption.soNetGateway));
			item.AddItem(opt.GetCustomText(MessageType.mtLog_NetDNS1), SystemInfo.GetDns1Addresses().ToString(), opt.GetShowOption(ShowOption.soNetDNS1));
			item.AddItem(opt.GetCustomText(MessageType.mtLog_NetDNS2), SystemInfo.GetDns2Addresses().ToString(), opt.GetShowOption(ShowOption.soNetDNS2));
			item.AddItem(opt.GetCustomText(MessageType.mtLog_NetDHCP), SystemInfo.GetDhcpEnabled().ToString(), opt.GetShowOption(ShowOption.soNetDHCP));


			// The six column captions match, in order, the six cells built for each stack frame
			// below.
			string[] callStackCols =
				new string[6] { opt.GetCustomText(MessageType.mtCallStack_Address),
				                opt.GetCustomText(MessageType.mtCallStack_Name),
				                opt.GetCustomText(MessageType.mtCallStack_Unit),
				                opt.GetCustomText(MessageType.mtCallStack_Class),
				                opt.GetCustomText(MessageType.mtCallStack_Procedure),
				                opt.GetCustomText(MessageType.mtCallStack_Line) };

			// Rows are either one cell (an exception's type and message) or six cells (a frame).
			// getGridSection draws one-cell rows as a full-width banner.
			List<string[]> callStackRows = new List<string[]>();

			exc = exceptData.InData.Error;
			// Walks from the outer exception inward, so each exception's banner is followed by its
			// own frames.
			while (exc != null)
			{
				// ----------------------------- exc message
				callStackRows.Add(new string[] { exc.GetType() + " - " + exc.Message.Trim() });

				//--------------------------------- calls
				System.Diagnostics.StackTrace trace = new System.Diagnostics.StackTrace(exc, true);
				// GetFrames can return null, for example when the exception was never thrown. The
				// exception then gets only its banner row.
				if (trace.GetFrames() != null)
					foreach (System.Diagnostics.StackFrame frame in trace.GetFrames())
					{
						//Unit, Class, Procedure
						MethodBase mb = frame.GetMethod();
						// A frame whose method the runtime cannot resolve (Mono) has no row.
						if (mb == null) continue;

						string procName = mb.Name;
						// Methods with no declaring type are labelled "[External]"; otherwise the
						// label is namespace plus type name.
						string className = (mb.DeclaringType == null) ? "[External]" : mb.DeclaringType.Namespace + "." + mb.DeclaringType.Name;

						ParameterInfo[] parameters = mb.GetParameters();
						bool first = true;

						// Builds a signature such as "Run(String path, Int32 count)". The first
						// flag keeps the separator off the first parameter.
						procName += "(";
						foreach (ParameterInfo param in parameters)
						{
							if (!first)
							{
								procName += ", ";
							}
							first = false;
							procName += param.ParameterType.Name + " " + param.Name;
						}
						procName += ")";

						//Unit
						string unitName = Path.GetFileName(frame.GetFileName());
						// Without source file information the unit falls back to the module path.
						// The greedy regex keeps the text after the last backslash, so
						// "C:\app\lib.dll" becomes "lib.dll", and a path with no backslash gives
						// "".
						if (string.IsNullOrEmpty(unitName))
						{
							unitName = mb.Module.FullyQualifiedName;
							if (unitName != null)
								unitName = Regex.Match(unitName, @".+\\(.+)").Groups[1].Value;
						}

						// A line number of 0 means no debug information; the last cell is then
						// left empty.
						string line = frame.GetFileLineNumber().ToString();
						string column = frame.GetFileColumnNumber().ToString();
						string exceptionSource = exc.Source;
						// An empty Source is replaced by the app domain's friendly name, cut at
						// the first ", ". For example, "app.exe, x" becomes "app.exe".
						if (exceptionSource == "")
						{
							exceptionSource = Path.GetFileName(AppDomain.CurrentDomain.FriendlyName);
							int index = exceptionSource.IndexOf(", ");
							if (index >= 0)
								exceptionSource = exceptionSource.Remove(index, exceptionSource.Length - index);
						}
						string[] newItem = new string[6] { frame.GetILOffset().ToString("X8"),
						                                   exceptionSource,
						                                   unitName,
						                                   className,
						                                   procName,
						                                   (line != "0" ? line + "[" + column + "]" : "") };

						callStackRows.Add(newItem);
					}
					// This runs after the if/foreach whether or not there were frames, so the loop
					// always advances and ends at a null inner exception.
					exc = exc.InnerException;
			}

			string modulesAndProcessesSections = "";
			if ((exceptData.InData.Options.LogOptions & LogOptions.loSaveModulesAndProcessesSections) != 0)
			{
				// Сохранять все загруженные модули в лог?
				string[] headersMod = new string[7] { opt.GetCustomText(MessageType.mtModules_Handle),
				                                      opt.GetCustomText(MessageType.mtModules_Name),
				                                      opt.GetCustomText(MessageType.mtModules_Description),
				                                      opt.GetCustomText(MessageType.mtModules_Version),
				                                      opt.GetCustomText(MessageType.mtModules_Size),
				                                      opt.GetCustomText(MessageType.mtModules_LastModified),
				                                      opt.GetCustomText(MessageType.mtModules_Path) };

				ProcessModuleCollection modColl = SystemInfo.GetLoadedModulesInfo();
				// The jagged array is sized by the module count, and i fills it in enumeration
				// order.
				string[][] cols = new string[modColl.Count][];
				int i = 0;
				foreach (ProcessModule mod in modColl)
				{
					cols[i] = new string[7];

					// The seven cells follow the order of headersMod.
					cols[i][0] = mod.BaseAddress.ToString();
					cols[i][1] = mod.ModuleName;
					if (mod.FileVersionInfo != null)
					{
						cols[i][2] = mod.FileVersionInfo.FileDescription;
						if (cols[i][2] == null) cols[i][2] = "";
						cols[i][3] = mod.FileVersionInfo.FileVersion;
						if (cols[i][3] == null) cols[i][3] = "";
						// Keeps only the text before the last " (" of the version, so "1.2.3
						// (build)" becomes "1.2.3".
						if (cols[i][3].Contains("("))
							cols[i][3] = Regex.Match(cols[i][3], @"(.+) \(").Groups[1].Value;
					}
					else
					{
						cols[i][2] = "";
						cols[i][3] = "";
					}

					cols[i][4] = mod.ModuleMemorySize.ToString();
					cols[i][5] = File.GetLastWriteTime(mod.FileVersionInfo.FileName).ToString();
					cols[i][6] = mod.FileName;
					i++;
				}

				string modulesSection = getGridSection(opt.GetCustomText(MessageType.mtDialog_ModulesHeader), headersMod, cols);

				// Сохранять все запущенные процессы?
				string[] headersPro = new string[8] { opt.GetCustomText(MessageType.mtProcesses_ID),
				                                      opt.GetCustomText(MessageType.mtProcesses_Name),
				                                      opt.GetCustomText(MessageType.mtProcesses_Description),
				                                      opt.GetCustomText(MessageType.mtProcesses_Version),
				                                      opt.GetCustomText(MessageType.mtProcesses_Memory),
				                                      opt.GetCustomText(MessageType.mtProcesses_Priority),
				                                      opt.GetCustomText(MessageType.mtProcesses_Threads),
				                                      opt.GetCustomText(MessageType.mtProcesses_Path) };

				// The same cols and i are reused for the process table once the modules section
				// has been rendered.
				Process[] procArr = SystemInfo.GetProcessesInfo();
				cols = new string[procArr.Length][];
				i = 0;
				foreach (Process p in procArr)
				{
					cols[i] = new string[8];

					cols[i][0] = p.Id.ToString();

					cols[i][1] = p.ProcessName;
					// Reading MainModule can throw for processes this one cannot open, so each of
					// the three reads has its own fallback to "".
					try
					{
						if (p.MainModule != null)
							cols[i][2] = p.MainModule.FileVersionInfo.FileDescription ?? "";
					}
					catch
					{
						cols[i][2] = "";
					}
					try
					{
						if (p.MainModule != null)
							cols[i][3] = p.MainModule.FileVersionInfo.FileVersion ?? "";
					}
					catch
					{
						cols[i][3] = "";
					}

					if (cols[i][3].Contains("("))
						cols[i][3] = Regex.Match(cols[i][3], @"(.+) \(").Groups[1].Value;

					// Memory is the working set in bytes.
					cols[i][4] = p.WorkingSet64.ToString();
					// Base priorities 6, 8, 10, 13 and 24 get their own names. Every other value,
					// including 4, is shown as "Idle".
					switch (p.BasePriority)
					{
					case 6: cols[i][5] = "Below Normal";
						break;
					case 8: cols[i][5] = "Normal";
						break;
					case 10: cols[i][5] = "Above Normal";
						break;
					case 13: cols[i][5] = "High";
						break;
					case 24: cols[i][5] = "Real Time";
						break;
					default: cols[i][5] = "Idle";
						break;
					}

					// The thread count is taken from the Threads collection.
					cols[i][6] = p.Threads.Count.ToString();

					try
					{
						if (p.MainModule != null)
							cols[i][7] = p.MainModule.FileName ?? "";
					}
					catch
					{
						cols[i][7] = "";
					}
					i++;
				}

				string processesSection = getGridSection(opt.GetCustomText(MessageType.mtDialog_ProcessesHeader), headersPro, cols);

				// Modules come before processes, and both follow the call stack in the entry.
				modulesAndProcessesSections = modulesSection + processesSection;
			}

			// The call stack section is always written, even with no rows, so every entry carries
			// the grid marker that LogFile looks for on reload.
			string callStackSection = getGridSection(opt.GetCustomText(MessageType.mtDialog_CallStackHeader), callStackCols, callStackRows.ToArray());

			// The field part and the call stack table are separated by one line break.
			string entry = item.Value + _new_line + callStackSection + modulesAndProcessesSections;
			// ErrorsNumberToSave caps how many entries are kept: the oldest are dropped first, and
			// -1 keeps all.
			log.Append(entry, opt.ErrorsNumberToSave);
			// Rewrites the whole file from the in-memory list, not only the new entry.
			log.Save();

			exceptData.InData.Log = log;
		}

		/// <summary>
		/// Renders a titled table. Each column is as wide as its longest header or cell, columns
		/// are separated by "|", and dashed rules go above the header, below it and at the end.
		/// One-cell rows span the full width between dash lines. The output ends with two line
		/// breaks.
		/// </summary>
		private static string getGridSection(string name, string[] columnsHeader, string[][] data)
		{
			string result = "";
			result = result + name + ":" + _new_line;
			int[] colsWidth = new int[columnsHeader.Length];
			int i;
			for (i = 0; i < columnsHeader.Length; i++) colsWidth[i] = columnsHeader[i].Length;
			for (i = 0; i < data.Length; i++)
			{
				if (data[i] == null) continue;
				// One-cell banner rows are skipped when measuring, so a long exception message
				// does not widen the columns.
				if (data[i].Length == 1) continue;
				for (int j = 0; j < data[i].Length; j++)
					if (data[i][j].Length > colsWidth[j])
						colsWidth[j] = data[i][j].Length;
			}
			int length = 0;
			// The full width is each column plus its "|", plus the closing "|". For widths 3 and 5
			// that is 4 + 6 + 1 = 11, the length of "|abc|defgh|".
			for (i = 0; i < columnsHeader.Length; i++) length += colsWidth[i] + 1;
			length += 1;
			for (i = 0; i < length; i++) result += "-";
			result += _new_line;
			for (i = 0; i < columnsHeader.Length; i++)
			{
				result = result + "|" + columnsHeader[i];
				for (int x = columnsHeader[i].Length; x < colsWidth[i]; x++)
				{ result += " "; };
			}
			result = result + "|" + _new_line;
			for (i = 0; i < length; i++)
			{
				result += "-";
			}
			result += _new_line;
			for (i = 0; i < data.Length; i++)
			{
				if (data[i] == null) continue;
				if (data[i].Length == 1)
				{
					// Each banner line is length characters, for example "|---------|" for length
					// 11. A message longer than length - 2 makes its line wider than the table.
					result = result + "|".PadRight(length - 1, '-') + "|" + _new_line;
					result = result + "|" + data[i][0].PadRight(length - 2, ' ') + "|" + _new_line;
					result = result + "|".PadRight(length - 1, '-') + "|" + _new_line;
				}
				else
				{
					for (int x = 0; x < data[i].Length; x++)
					{
						result = result + "|" + data[i][x];
						for (int j = data[i][x].Length; j < colsWidth[x]; j++)
						{ result += " "; };
					}
					result = result + "|" + _new_line;
				}
			}
			for (i = 0; i < length; i++)
			{
				result += "-";
			}
			result = result + _new_line + _new_line;

			return result;
		}
	}
}
