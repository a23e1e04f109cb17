using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.Drawing.Printing;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net.NetworkInformation;
using System.Net.Sockets;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Security.Principal;
using System.Text;
using System.Windows.Forms;
using Microsoft.Win32;

namespace PridaDex
{
	/// <summary>
	/// Values of this machine, this program and the current exception for the log and the
	/// reports. On Linux the memory, uptime, processor and user ID come from /proc; elsewhere
	/// from the Windows calls.
	/// </summary>
	public static class SystemInfo
	{
		#region Program

		/// <summary>
		/// The program's assembly; null inside ASP.NET, where there is no entry assembly.
		/// </summary>
		private static Assembly ProgramAssembly()
		{
			return Assembly.GetEntryAssembly();
		}

		public static DateTime GetProgramStartTime()
		{
			return Process.GetCurrentProcess().StartTime;
		}

		public static TimeSpan GetProgramUpTime()
		{
			TimeSpan t = DateTime.Now - GetProgramStartTime();
			return new TimeSpan(t.Ticks - t.Ticks % TimeSpan.TicksPerSecond);
		}

		public static string GetProgramName()
		{
			Assembly asm = ProgramAssembly();
			return asm != null ? asm.ManifestModule.Name : AppDomain.CurrentDomain.FriendlyName;
		}

		public static string GetProgramVersion()
		{
			Assembly asm = ProgramAssembly();
			return asm != null ? asm.GetName().Version.ToString() : "";
		}

		/// <summary>
		/// Arguments after the program itself, joined by spaces.
		/// </summary>
		public static string GetProgramParameters()
		{
			return string.Join(" ", Environment.GetCommandLineArgs().Skip(1));
		}

		/// <summary>
		/// The write time of the program file. The PE header's time stamp is not used, because
		/// deterministic builds put a hash there instead of a time. MinValue without a program file.
		/// </summary>
		public static DateTime GetProgramCompilationTime()
		{
			Assembly asm = ProgramAssembly();
			return asm != null ? File.GetLastWriteTime(asm.Location) : DateTime.MinValue;
		}

		/// <summary>
		/// The date in UTC as RFC 1123 text, e.g. "Mon, 15 Dec 2025 04:09:13 GMT"; "" for MinValue.
		/// </summary>
		public static string GetGMTDate(DateTime date)
		{
			return date == DateTime.MinValue ? "" : date.ToUniversalTime().ToString("r");
		}

		public static string GetAssemblyName(Assembly assembly)
		{
			return assembly.ManifestModule.Name;
		}

		public static string GetAssemblyDescription(Assembly assembly)
		{
			AssemblyDescriptionAttribute attr = (AssemblyDescriptionAttribute)Attribute.GetCustomAttribute(assembly, typeof(AssemblyDescriptionAttribute));
			return attr != null ? attr.Description : "";
		}

		public static ProcessModuleCollection GetLoadedModulesInfo()
		{
			return Process.GetCurrentProcess().Modules;
		}

		/// <summary>
		/// Processes that have ended since the list was taken (zombies too) are left out, as reading
		/// them throws.
		/// </summary>
		public static Process[] GetProcessesInfo()
		{
			return Process.GetProcesses().Where(p => { try { return p.ProcessName != null; } catch (InvalidOperationException) { return false; } }).ToArray();
		}

		#endregion

		#region Exception

		/// <summary>
		/// The time the report is built, which follows the catch at once; an exception carries no
		/// time of its own.
		/// </summary>
		public static DateTime GetExceptionTime(Exception exc)
		{
			return DateTime.Now;
		}

		/// <summary>
		/// IL offset of the frame that threw, as 8 hex digits like the call stack's address column;
		/// "" when the exception has no trace.
		/// </summary>
		public static string GetExceptionAddress(Exception exc)
		{
			StackFrame frame = new StackTrace(exc, false).GetFrame(0);
			return frame != null ? frame.GetILOffset().ToString("X8") : "";
		}

		/// <summary>
		/// The module is the assembly recorded by the handler, as SendHandler's _ExceptModule*
		/// variables use it.
		/// </summary>
		public static string GetExceptionModuleName(ExceptionData exceptData)
		{
			return GetAssemblyName(exceptData.InData.ExceptionAssembly);
		}

		public static string GetExceptionModuleVersion(ExceptionData exceptData)
		{
			return exceptData.InData.ExceptionAssembly.GetName().Version.ToString();
		}

		public static string GetExceptionType(ExceptionData exceptData)
		{
			return exceptData.InData.Error.GetType().ToString();
		}

		public static string GetExceptionMessage(ExceptionData exceptData)
		{
			return exceptData.InData.Error.Message;
		}

		/// <summary>
		/// 8 hex digits from a 32-bit FNV-1a hash of the exception type and of each frame's method
		/// and IL offset. The same fault at the same place gives the same ID in every run; the log
		/// finds duplicates by it and the trackers search for it.
		/// </summary>
		public static string GetExceptionID(ExceptionData exceptData)
		{
			Exception exc = exceptData.InData.Error;
			StringBuilder sb = new StringBuilder(exc.GetType().ToString());
			StackFrame[] frames = new StackTrace(exc, false).GetFrames();
			if (frames != null)
				foreach (StackFrame frame in frames)
				{
					MethodBase mb = frame.GetMethod();
					// Mono gives frames whose method it cannot resolve no method at all.
					if (mb == null) continue;
					sb.Append('|').Append(mb.DeclaringType).Append('.').Append(mb).Append('@').Append(frame.GetILOffset());
				}
			uint hash = 2166136261;
			foreach (char c in sb.ToString())
				hash = (hash ^ c) * 16777619;
			return hash.ToString("X8");
		}

		#endregion

		#region User and active controls

		public static string GetUserName()
		{
			return Environment.UserName;
		}

		/// <summary>
		/// The numeric user ID on Linux, the user's SID on Windows.
		/// </summary>
		public static string GetUserId()
		{
			string uid = ProcValue("/proc/self/status", "Uid");
			return uid != null ? uid.Split('\t')[0] : WindowsIdentity.GetCurrent().User.Value;
		}

		/// <summary>
		/// The organization registered with the system; Mono's registry has none on Linux, so "".
		/// </summary>
		public static string GetCompanyName()
		{
			return Registry.GetValue(@"HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows NT\CurrentVersion", "RegisteredOrganization", null) as string ?? "";
		}

		public static string GetUserRole()
		{
			bool admin = new WindowsPrincipal(WindowsIdentity.GetCurrent()).IsInRole(WindowsBuiltInRole.Administrator);
			return (admin ? WindowsBuiltInRole.Administrator : WindowsBuiltInRole.User).ToString();
		}

		/// <summary>
		/// Null when no form is open; Form.ActiveForm is then not touched, as it needs a display.
		/// </summary>
		private static Form ActiveForm()
		{
			return Application.OpenForms.Count == 0 ? null : Form.ActiveForm;
		}

		public static string GetActiveFormClass()
		{
			Form f = ActiveForm();
			return f != null ? f.GetType().ToString() : "";
		}

		public static string GetActiveFormText()
		{
			Form f = ActiveForm();
			return f != null ? f.Text : "";
		}

		/// <summary>
		/// The class of the focused control, for the log's control class row.
		/// </summary>
		public static string GetActiveControlName()
		{
			Form f = ActiveForm();
			return f != null && f.ActiveControl != null ? f.ActiveControl.GetType().ToString() : "";
		}

		public static string GetActiveControlText()
		{
			Form f = ActiveForm();
			return f != null && f.ActiveControl != null ? f.ActiveControl.Text : "";
		}

		#endregion

		#region Computer and operating system

		/// <summary>
		/// The text after the colon of the first line of a /proc file that starts with key; null
		/// when the file (that is, Linux) or the line is missing.
		/// </summary>
		private static string ProcValue(string file, string key)
		{
			if (!File.Exists(file)) return null;
			foreach (string line in File.ReadAllLines(file))
				if (line.StartsWith(key))
					return line.Substring(line.IndexOf(':') + 1).Trim();
			return null;
		}

		[StructLayout(LayoutKind.Sequential)]
		private class MEMORYSTATUSEX
		{
			public uint dwLength = 64;
			public uint dwMemoryLoad;
			public ulong ullTotalPhys, ullAvailPhys, ullTotalPageFile, ullAvailPageFile, ullTotalVirtual, ullAvailVirtual, ullAvailExtendedVirtual;
		}

		[DllImport("kernel32.dll")]
		private static extern bool GlobalMemoryStatusEx([In, Out] MEMORYSTATUSEX buffer);

		[DllImport("kernel32.dll")]
		private static extern ulong GetTickCount64();

		private static ulong MemorySizeMB(string procKey, bool total)
		{
			string kb = ProcValue("/proc/meminfo", procKey);
			if (kb != null) return ulong.Parse(kb.Split(' ')[0]) / 1024;
			MEMORYSTATUSEX status = new MEMORYSTATUSEX();
			GlobalMemoryStatusEx(status);
			return (total ? status.ullTotalPhys : status.ullAvailPhys) / (1024 * 1024);
		}

		public static string GetMachineName()
		{
			return Environment.MachineName;
		}

		/// <summary>
		/// Physical memory in MB.
		/// </summary>
		public static ulong GetTotalMemorySize()
		{
			return MemorySizeMB("MemTotal", true);
		}

		/// <summary>
		/// Memory available to programs in MB.
		/// </summary>
		public static ulong GetFreeMemorySize()
		{
			return MemorySizeMB("MemAvailable", false);
		}

		/// <summary>
		/// The drive or mount that holds the program's folder.
		/// </summary>
		private static DriveInfo ProgramDrive()
		{
			string dir = AppDomain.CurrentDomain.BaseDirectory;
			return DriveInfo.GetDrives().Where(d => dir.StartsWith(d.RootDirectory.FullName.TrimEnd('/', '\\') + Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase))
				.OrderByDescending(d => d.RootDirectory.FullName.Length).First();
		}

		/// <summary>
		/// Size in MB of the drive that holds the program.
		/// </summary>
		public static long GetTotalDriveSize()
		{
			return ProgramDrive().TotalSize / (1024 * 1024);
		}

		/// <summary>
		/// Free space in MB for the current user on the drive that holds the program.
		/// </summary>
		public static long GetFreeDriveSize()
		{
			return ProgramDrive().AvailableFreeSpace / (1024 * 1024);
		}

		/// <summary>
		/// Time since the system started, to the second, e.g. "2.03:04:05".
		/// </summary>
		public static string GetOsUptime()
		{
			TimeSpan t = File.Exists("/proc/uptime")
				? TimeSpan.FromSeconds(double.Parse(File.ReadAllText("/proc/uptime").Split(' ')[0], CultureInfo.InvariantCulture))
				: TimeSpan.FromMilliseconds(GetTickCount64());
			return new TimeSpan(t.Days, t.Hours, t.Minutes, t.Seconds).ToString();
		}

		/// <summary>
		/// Number of logical processors and the processor's name, e.g. "4 x Intel(R) Core(TM) ...".
		/// </summary>
		public static string GetProcessorInfo()
		{
			string name = ProcValue("/proc/cpuinfo", "model name")
				?? Registry.GetValue(@"HKEY_LOCAL_MACHINE\HARDWARE\DESCRIPTION\System\CentralProcessor\0", "ProcessorNameString", null) as string
				?? "";
			return Environment.ProcessorCount + " x " + name.Trim();
		}

		/// <summary>
		/// Primary screen as width x height and color depth, e.g. "1920x1080, 32 bit".
		/// </summary>
		public static string GetScreenSize()
		{
			Screen s = Screen.PrimaryScreen;
			return string.Format("{0}x{1}, {2} bit", s.Bounds.Width, s.Bounds.Height, s.BitsPerPixel);
		}

		/// <summary>
		/// Horizontal x vertical DPI of the screen, e.g. "96x96".
		/// </summary>
		public static string GetScreenDpi()
		{
			using (Graphics g = Graphics.FromHwnd(IntPtr.Zero))
				return string.Format("{0}x{1}", g.DpiX, g.DpiY);
		}

		/// <summary>
		/// Name of the default printer; "" when there is none.
		/// </summary>
		public static string GetDefaultPrinter()
		{
			return new PrinterSettings().PrinterName;
		}

		public static string GetOsVersion()
		{
			return Environment.OSVersion.VersionString;
		}

		public static string GetOsBuild()
		{
			return Environment.OSVersion.Version.Build.ToString();
		}

		public static string GetOsServicePack()
		{
			return Environment.OSVersion.ServicePack;
		}

		public static string GetOsLanguage()
		{
			return CultureInfo.InstalledUICulture.EnglishName;
		}

		public static string GetOsCharset()
		{
			return Encoding.Default.WebName;
		}

		#endregion

		#region Network

		/// <summary>
		/// Interfaces that are up, loopback left out, in the system's order.
		/// </summary>
		private static List<NetworkInterface> ActiveInterfaces()
		{
			return NetworkInterface.GetAllNetworkInterfaces().Where(ni =>
				ni.OperationalStatus == OperationalStatus.Up && ni.NetworkInterfaceType != NetworkInterfaceType.Loopback).ToList();
		}

		private static IEnumerable<UnicastIPAddressInformation> IPv4Addresses()
		{
			return ActiveInterfaces().SelectMany(ni => ni.GetIPProperties().UnicastAddresses)
				.Where(a => a.Address.AddressFamily == AddressFamily.InterNetwork);
		}

		/// <summary>
		/// The n-th DNS server of the active interfaces, duplicates counted once; "" when there is
		/// none.
		/// </summary>
		private static string DnsAddress(int n)
		{
			return ActiveInterfaces().SelectMany(ni => ni.GetIPProperties().DnsAddresses)
				.Select(a => a.ToString()).Distinct().ElementAtOrDefault(n) ?? "";
		}

		/// <summary>
		/// IPv4 addresses of the active interfaces, joined by ", ".
		/// </summary>
		public static string GetIpAddresses()
		{
			return string.Join(", ", IPv4Addresses().Select(a => a.Address));
		}

		/// <summary>
		/// Subnet masks in the order of GetIpAddresses.
		/// </summary>
		public static string GetIpSubMasks()
		{
			return string.Join(", ", IPv4Addresses().Select(a => a.IPv4Mask));
		}

		public static string GetGateWaysAddresses()
		{
			return string.Join(", ", ActiveInterfaces().SelectMany(ni => ni.GetIPProperties().GatewayAddresses).Select(g => g.Address));
		}

		public static string GetDns1Addresses()
		{
			return DnsAddress(0);
		}

		public static string GetDns2Addresses()
		{
			return DnsAddress(1);
		}

		/// <summary>
		/// "True" or "False" for each active interface, joined by ", ".
		/// </summary>
		public static string GetDhcpEnabled()
		{
			return string.Join(", ", ActiveInterfaces().Select(ni => ni.GetIPProperties().GetIPv4Properties().IsDhcpEnabled));
		}

		#endregion
	}
}
