/*
 * Checks what a handled exception leaves in the log of the options from Report.Fresh: each entry's
 * machine values and message, the modules and processes sections that follow LogOptions, the cap
 * on kept entries, the wipe when the recorded version changes, the XML copy of an entry and the
 * exception ID. Each test reports through ExceptionHandler.HandleException and reads the result
 * back with Report.Log, where item 0 is the oldest entry kept.
 */
using System;
using System.IO;
using System.Text.RegularExpressions;
using System.Xml;
using PridaDex.Log;
using Xunit;

namespace PridaDex.Tests
{
	public class LogTests
	{
		[Fact]
		public void Entry_HoldsThisMachinesValues_CallStackAndGridsAsTheOptionsSay()
		{
			NorteRenOptions opt = Report.Fresh();
			ExceptionHandler.HandleException(Report.Thrown("with grids"));
			// The options object is changed between the two reports and the second entry follows
			// the change, so the test relies on it being the object HandleException reads.
			opt.LogOptions = 0;
			ExceptionHandler.HandleException(Report.Thrown("without grids"));

			LogFile log = Report.Log();
			Assert.Equal(2, log.Count);
			Assert.Equal(SystemInfo.GetProgramName(), log.GetItemValue("1.2", 0));
			Assert.Equal("with grids", log.GetItemValue("2.6", 0));
			Assert.Equal(SystemInfo.GetUserId(), log.GetItemValue("3.1", 0));
			Assert.Equal(SystemInfo.GetUserName(), log.GetItemValue("3.2", 0));
			Assert.Equal(SystemInfo.GetMachineName(), log.GetItemValue("5.1", 0));
			Assert.Equal(SystemInfo.GetProcessorInfo(), log.GetItemValue("5.7", 0));
			Assert.Equal(SystemInfo.GetOsVersion(), log.GetItemValue("6.1", 0));
			Assert.Equal(SystemInfo.GetIpAddresses(), log.GetItemValue("7.1", 0));
			// The first entry's call-stack grid shows the reporting helper's frame as
			// pipe-separated cells, with the class name padded by spaces.
			Assert.Matches(@"\|PridaDex\.Tests\.Report *\|Thrown\(String message\)", log.GetItem(0));
			Assert.Contains("Modules Information:", log.GetItem(0));
			Assert.Contains("Processes Information:", log.GetItem(0));
			Assert.DoesNotContain("Modules Information:", log.GetItem(1));
		}

		[Fact]
		public void Log_KeepsAtMostErrorsNumberToSave()
		{
			NorteRenOptions opt = Report.Fresh();
			opt.LogOptions = 0;
			opt.ErrorsNumberToSave = 2;
			foreach (string m in new[] { "one", "two", "three" })
				ExceptionHandler.HandleException(Report.Thrown(m));
			LogFile log = Report.Log();
			Assert.Equal(2, log.Count);
			// Three reports with a cap of 2: the oldest, "one", is dropped, so the count stays 2
			// and item 0 is "two".
			Assert.Equal("two", log.GetItemValue("2.6", 0));
		}

		[Fact]
		public void Log_IsDeletedAtVersionChange()
		{
			NorteRenOptions opt = Report.Fresh();
			opt.LogOptions = LogOptions.loDeleteLogAtVersionChange;
			ExceptionHandler.HandleException(Report.Thrown("old version"));
			string file = opt.LogFileName();
			// This rewrites the version recorded in the first entry, so the next report sees a
			// different version and empties the log before adding "new version". The third report
			// has the same version and is appended, which gives a count of 2 with "new version" at
			// index 0.
			File.WriteAllText(file, Regex.Replace(File.ReadAllText(file), @"(1\.3 Version Number *: ).*", "${1}0.0.0.1"));
			ExceptionHandler.HandleException(Report.Thrown("new version"));
			ExceptionHandler.HandleException(Report.Thrown("same version"));
			LogFile log = Report.Log();
			Assert.Equal(2, log.Count);
			Assert.Equal("new version", log.GetItemValue("2.6", 0));
		}

		[Fact]
		public void XmlCopy_IsWellFormedAndHoldsTheEntry()
		{
			Report.Fresh();
			ExceptionHandler.HandleException(Report.Thrown("a <b> & \"c\""));
			LogFile log = Report.Log();
			string xml = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".xml");
			LogFileConverter.SaveAsXml(log, log.Count - 1, xml);
			var doc = new XmlDocument();
			doc.Load(xml);
			// The message holds XML special characters, so getting it back unchanged shows that
			// the writer escaped them.
			Assert.Equal("a <b> & \"c\"", doc.SelectSingleNode("//General/Group/Line[@ID='2.6']/@Value").Value);
			XmlNode exc = doc.SelectSingleNode("/Doc/CallStack/Exception");
			Assert.StartsWith("System.InvalidOperationException", exc.Attributes["Name"].Value);
			Assert.Equal("Thrown(String message)", exc.SelectSingleNode("Line/@Procedure").Value);
			Assert.NotEmpty(doc.SelectNodes("/Doc/Modules/Module"));
			Assert.NotEmpty(doc.SelectNodes("/Doc/Processes/Process"));
		}

		[Fact]
		public void ExceptionId_IsStableForTheSamePlace()
		{
			Func<Exception, string> id = e => SystemInfo.GetExceptionID(new ExceptionData { InData = new ExceptionInData { Error = e } });
			Exception elsewhere;
			try { throw new InvalidOperationException("x"); } catch (Exception e) { elsewhere = e; }
			Assert.Matches("^[0-9A-F]{8}$", id(Report.Thrown("a")));
			// Report.Thrown gives the same ID for different messages, so the ID follows the place
			// of the throw and not the message; a throw in this method gets a different ID.
			Assert.Equal(id(Report.Thrown("a")), id(Report.Thrown("b")));
			Assert.NotEqual(id(Report.Thrown("a")), id(elsewhere));
		}
	}
}
