/*
 * Round-trips options through a file and a stream, and checks how exception filters act. The first
 * test uses reflection to give each writable value-type or string property a non-default value. It
 * then saves the options, reloads them through the file-path constructor and compares them
 * property by property, along with the custom texts and one filter. The stream test shows that
 * missing tags keep their defaults. The filter test runs HandleException with a handler that
 * records each action and vetoes the terminate.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;
using Xunit;

namespace PridaDex.Tests
{
	public class OptionsTests
	{
		/// <summary>
		/// Every option gets a value other than its default, then goes through SaveToFile and the
		/// file constructor (LoadFromFile, LoadFromStream).
		/// </summary>
		[Fact]
		public void EveryOption_CustomTextsAndFilters_RoundTripThroughAFile()
		{
			var saved = new NorteRenOptions("");
			foreach (PropertyInfo p in Settable())
			{
				// Each property gets a value that differs from its current one. Strings get angle
				// brackets, an ampersand and quotes, so a missing escape in the file shows up as a
				// mismatch. A bool is flipped, and an int or ushort gets 7 added; a ushort wraps,
				// so 65530 becomes 1. An enum gets the last value unlike the current one: with A,
				// B, C and current C that is B, and a single-valued enum keeps its value.
				object v = p.GetValue(saved, null);
				if (p.PropertyType == typeof(string)) p.SetValue(saved, p.Name + " <&> \"x\"", null);
				else if (p.PropertyType == typeof(bool)) p.SetValue(saved, !(bool)v, null);
				else if (p.PropertyType == typeof(int)) p.SetValue(saved, (int)v + 7, null);
				else if (p.PropertyType == typeof(ushort)) p.SetValue(saved, (ushort)((ushort)v + 7), null);
				else if (p.PropertyType.IsEnum) p.SetValue(saved, Enum.GetValues(p.PropertyType).Cast<object>().Where(e => !e.Equals(v)).DefaultIfEmpty(v).Last(), null);
			}
			saved.SetCustomText(MessageType.mtDialog_Caption, "Oops & <sorry>");
			saved.ExceptionFilters.Add(new EurekaExceptionFilter { Active = false, ExceptionClassName = "System.IO.IOException", ExceptionMessage = "Disk full",
				DialogType = FilterDialogType.fdtMessageBox, ActionType = FilterActionType.fatRestart });
			string file = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".eof");
			saved.SaveToFile(file);

			var loaded = new NorteRenOptions(file);
			// object.Equals compares the boxed values, and the property name serves as the failure
			// message.
			foreach (PropertyInfo p in Settable())
				Assert.True(Equals(p.GetValue(saved, null), p.GetValue(loaded, null)), p.Name);
			Assert.Equal(saved.CustomizedTexts, loaded.CustomizedTexts);
			EurekaExceptionFilter f = Assert.Single(loaded.ExceptionFilters);
			Assert.Equal(new object[] { false, "System.IO.IOException", "Disk full", FilterDialogType.fdtMessageBox, FilterActionType.fatRestart },
				new object[] { f.Active, f.ExceptionClassName, f.ExceptionMessage, f.DialogType, f.ActionType });
		}

		private static IEnumerable<PropertyInfo> Settable()
		{
			// Only writable properties of value type or string are varied. Collections such as
			// ExceptionFilters and the custom texts are checked separately, and FileName is kept
			// out.
			return typeof(NorteRenOptions).GetProperties().Where(p => p.CanWrite && p.Name != "FileName" && (p.PropertyType.IsValueType || p.PropertyType == typeof(string)));
		}

		[Fact]
		public void MissingTags_KeepTheDefaults()
		{
			// The stream holds a single tag, so every other option must come out at its default.
			var opt = new NorteRenOptions(new MemoryStream(Encoding.UTF8.GetBytes("<NorteRenOptions><ErrorsNumberToSave>5</ErrorsNumberToSave></NorteRenOptions>")));
			Assert.Equal(5, opt.ErrorsNumberToSave);
			Assert.Equal(ExceptionDialogType.edtMSClassic, opt.ExceptionDialogType);
			Assert.Equal(LogOptions.loSaveModulesAndProcessesSections, opt.LogOptions);
			Assert.Equal("Error occurred", opt.GetCustomText(MessageType.mtDialog_Caption));
		}

		/// <summary>
		/// The dialog is MSClassic (closed after 1 s); a filter for the exact type turns it off,
		/// sets the message and asks to terminate. A derived type does not match.
		/// </summary>
		[Fact]
		public void Filter_PicksDialogMessageAndTerminate_ForTheExactTypeOnly()
		{
			NorteRenOptions opt = Report.Fresh();
			opt.LogOptions = 0;
			opt.ExceptionDialogType = ExceptionDialogType.edtMSClassic;
			opt.AutoCloseDialogSecs = 1;
			opt.ExceptionFilters.Add(new EurekaExceptionFilter { ExceptionClassName = "System.InvalidOperationException",
				DialogType = FilterDialogType.fdtNone, ExceptionMessage = "Please try again later", ActionType = FilterActionType.fatTerminate });
			var actions = new List<EurekaActionType>();
			using (var comp = new NorteRen())
			{
				// The terminate is vetoed so the test process stays.
				comp.ExceptionActionNotify += (Exception e, NorteRenOptions o, EurekaActionType a, ref bool run) => { actions.Add(a); run = a != EurekaActionType.atTerminating; };
				ExceptionHandler.HandleException(Report.Thrown("matched"));
				// The matching filter's message ends up in the _ExceptMsg environment variable,
				// and with fdtNone no exception info is shown.
				Assert.Equal("Please try again later", Environment.GetEnvironmentVariable("_ExceptMsg"));
				Assert.Contains(EurekaActionType.atTerminating, actions);
				Assert.DoesNotContain(EurekaActionType.atShowedExceptionInfo, actions);

				actions.Clear();
				// ObjectDisposedException derives from InvalidOperationException, yet the filter
				// does not apply to it. Its own message comes back, the dialog is shown and
				// nothing terminates.
				ExceptionHandler.HandleException(new ObjectDisposedException(null, "derived"));
				Assert.Equal("derived", Environment.GetEnvironmentVariable("_ExceptMsg"));
				Assert.DoesNotContain(EurekaActionType.atTerminating, actions);
				Assert.Contains(EurekaActionType.atShowedExceptionInfo, actions);
			}
		}
	}
}
