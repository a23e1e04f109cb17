/*
 * Converts one report of a LogFile, picked by index, into an XML file. SaveAsXml cuts the report
 * text into a general part and three table sections (call stack, modules, processes), each found
 * by its title line. Each Read*Section splits its part into a queue of lines and consumes it
 * strictly in order, writing one element per group, item or table row. The general part is read in
 * the layout LogItem writes: a version line, blank lines between sections, 'Title:' with a dash
 * line, and items numbered 'h.i'. A part that is not found comes back as "" and adds nothing.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Security;

namespace PridaDex.Log
{
	internal class LogFileConverter
	{
		/// <summary>
		/// Counts exception captions in the current call-stack table; GetCallStackLine uses zero to
		/// tell the first caption, which has no open Exception element to close.
		/// </summary>
		private static int _exception_counter;
		/// <summary>
		/// Line break used to build the search strings in GetTableSection and GetItemGeneral; it
		/// matches the break LogItem writes.
		/// </summary>
		private static readonly string _new_line = Environment.NewLine;

		/// <summary>
		/// All arguments are checked before the file is opened, so a bad index creates no file;
		/// FileMode.Create overwrites an existing one.
		/// </summary>
		public static void SaveAsXml(LogFile logFile, int index, string xmlFile)
		{
			if (logFile == null)
				throw new ArgumentNullException("logFile");
			if ((index < 0) || (index >= logFile.Count))
				throw new ArgumentOutOfRangeException("index");
			if (xmlFile == null)
				throw new ArgumentNullException("xmlFile");

			using (StreamWriter sw = new StreamWriter(new FileStream(xmlFile, FileMode.Create)))
			{
				string item = logFile.GetItem(index);

				sw.WriteLine("<Doc>");

				// Sections are written in this fixed order; a missing part comes back as "" and
				// its Read*Section returns at once.
				ReadGeneralSection(sw, GetItemGeneral(item));
				ReadCallStackSection(sw, GetItemCallStack(item));
				ReadModulesSection(sw, GetItemModules(item));
				ReadProcessesSection(sw, GetItemProcesses(item));

				sw.WriteLine("</Doc>");
			}
		}

		/// <summary>
		/// Replaces the leading word and its space with the start of a tab-indented Log element, so
		/// a header line ending in '6.5.9' becomes &lt;Log Version="6.5.9"/&gt;.
		/// </summary>
		private static string GetLogTag(string line)
		{
			return line.Replace("NorteRen ", "\t<Log Version=\"") + "\"/>";
		}

		private static void ReadGeneralSection(StreamWriter sw, string data)
		{
			if (data == "")
				return;

			Queue<string> lines = new Queue<string>(data.Split(new[] { Environment.NewLine }, StringSplitOptions.None));

			// The line after the version line and each line between groups is blank; the Dequeue
			// in the loop drops it, because ReadGroup stops at that blank line without consuming
			// it.
			sw.WriteLine(GetLogTag(lines.Dequeue()));
			sw.WriteLine("\t<General>");

			while (lines.Count > 0)
			{
				lines.Dequeue();
				ReadGroup(sw, lines);
			}

			sw.WriteLine("\t</General>");
		}

		/// <summary>
		/// Reads one 'Title:' line, its dash underline and the item lines after it, up to the next
		/// blank line or the end of the queue.
		/// </summary>
		private static void ReadGroup(StreamWriter sw, Queue<string> lines)
		{
			if ((lines == null) || (lines.Count == 0))
				return;

			// Lines before the next title (one ending in ':') are dropped; AddItem rewrites such
			// colons inside multi-line values as ':_', so value lines are not taken for titles.
			while (!lines.Peek().EndsWith(":"))
				lines.Dequeue();

			string groupTitle = SecurityElement.Escape(lines.Dequeue().TrimEnd(new[] { ':' }).Trim());
			lines.Dequeue();

			string groupID = "";
			// The group ID is the header number of the first item: '3.1 Name: x' gives "3".
			string id = lines.Peek().Trim();
			if (id != "")
				groupID = id.Substring(0, id.IndexOf("."));

			sw.WriteLine(string.Format("\t\t<Group ID=\"{0}\" Label=\"{1}\">", groupID, groupTitle));

			while ((lines.Count > 0) && (lines.Peek().Trim() != ""))
				ReadGroupLine(sw, lines);

			sw.WriteLine("\t\t</Group>");
		}

		/// <summary>
		/// Splits at the first ':' and then the first space: '1.4 Version   : 6.5' gives ID "1.4",
		/// label "Version" and value "6.5"; Trim removes normalizeSpaces' padding.
		/// </summary>
		private static void ReadGroupLine(StreamWriter sw, Queue<string> lines)
		{
			string line = lines.Dequeue().Trim();

			int splitIndex = line.IndexOf(":");
			string title = line.Substring(0, splitIndex);

			int splitTitleIndex = title.IndexOf(" ");
			string lineID = title.Substring(0, splitTitleIndex).Trim();
			string lineLabel = SecurityElement.Escape(title.Substring(splitTitleIndex).Trim());

			string lineValue = SecurityElement.Escape(line.Substring(splitIndex + 1).Trim());

			// A following line whose third character is not a digit continues this value, since
			// item lines start with two spaces and a header number; the CR and LF character
			// references are added after escaping, so their '&' stays as written.
			while (lines.Count > 0 && IsValuePart(lines.Peek()))
				lineValue = lineValue + "&#013;&#010;" + SecurityElement.Escape(lines.Dequeue().Trim());

			sw.WriteLine(string.Format("\t\t\t<Line ID=\"{0}\" Label=\"{1}\" Value=\"{2}\"/>", lineID, lineLabel, lineValue));
		}

		private static bool IsValuePart(string line)
		{
			return line.Length > 2 && !char.IsDigit(line[2]);
		}

		private static void ReadCallStackSection(StreamWriter sw, string data)
		{
			if (data == "")
				return;

			Queue<string> lines =
				new Queue<string>(data.Split(new[] { Environment.NewLine }, StringSplitOptions.None));

			sw.WriteLine("\t<CallStack>");

			// Drops the title line and the three lines after it, which are not converted.
			lines.Dequeue();
			lines.Dequeue();
			lines.Dequeue();
			lines.Dequeue();

			// An optional thread line starting with '|*Exception' is converted, and the line after
			// it is consumed before the rows.
			if (lines.Peek().StartsWith("|*Exception"))
			{
				sw.WriteLine(GetExceptionThreadLine(lines.Dequeue()));
				lines.Dequeue();
			}

			// Reset for every table, so its first caption opens an Exception without closing one.
			_exception_counter = 0;
			// Rows end at the first line not starting with '|', which is consumed and must exist.
			// The dashed bands around each exception caption hold no data and are skipped.
			while (lines.Peek().StartsWith("|"))
			{
				string row = lines.Dequeue();
				if (row.Trim('|', '-') != "")
					sw.WriteLine(GetCallStackLine(row));
			}

			lines.Dequeue();

			// Closes the Exception element left open by the last caption row.
			sw.WriteLine("\t\t</Exception>\r\n\t</CallStack>");
		}

		/// <summary>
		/// Reads the text from the first ':', split on ';': parts one to three give their text
		/// after '=' (' ID=12' gives "12"), and the fourth sets MainThread to True when it starts
		/// with '[Main]'.
		/// </summary>
		private static string GetExceptionThreadLine(string line)
		{
			string info = line.Substring(line.IndexOf(":"));
			string[] infos = info.Split(new[] { ';' });
			string id = infos[0].Substring(infos[0].IndexOf('=') + 1).Trim();
			string priority = infos[1].Substring(infos[1].IndexOf('=') + 1).Trim();
			string threadClass = infos[2].Substring(infos[2].IndexOf('=') + 1).Trim();
			string isMainThread = infos[3].Trim().StartsWith("[Main]") ? "True" : "False";

			return string.Format("\t\t<ExceptionThread ID=\"{0}\" Priority=\"{1}\" Class=\"{2}\" MainThread=\"{3}\"/>",
				id, priority, threadClass, isMainThread);
		}

		private static string GetCallStackLine(string line)
		{
			// Splitting '|a|b|c|d|e|f|' on '|' yields an empty piece before the first bar, so the
			// columns start at values[1].
			string[] values = line.Split(new[] { '|' });

			for (int i = 0; i < values.Length; i++)
				values[i] = SecurityElement.Escape(values[i].Trim());

			// Rows with fewer than six pieces are exception captions; the name is their first
			// non-empty cell.
			if (values.Length < 6)
			{
				// Exception Class

				string exceptionName = "";
				for (int i = 0; i < values.Length; i++)
					if (values[i] != "")
					{
						exceptionName = values[i];
						break;
					}

				// Every caption after the first also closes the previous Exception.
				return string.Format(
					"{0}\t\t<Exception Name=\"{1}\">",
					_exception_counter++ == 0 ? "" : "\t\t</Exception>\r\n", exceptionName);
			}
			// Call Stack

			string[] codeLine = {"", ""};
			// The sixth column holds line number and offset: '57[12]' splits on the brackets into
			// "57", "12" and "", giving Number 57 and Offset 12; an empty column gives two empty
			// attributes.
			if (values[6].Trim() != "")
				codeLine = values[6].Split(new[] { '[', ']' });

			return string.Format(
				"\t\t\t<Line Address=\"{0}\" Module=\"{1}\" Unit=\"{2}\" Class=\"{3}\" Procedure=\"{4}\" Number=\"{5}\" Offset=\"{6}\"/>",
				values[1], values[2], values[3], values[4], values[5], codeLine[0], codeLine[1]);
		}

		private static void ReadModulesSection(StreamWriter sw, string data)
		{
			if (data == "")
				return;

			Queue<string> lines =
				new Queue<string>(data.Split(new[] { Environment.NewLine }, StringSplitOptions.None));

			sw.WriteLine("\t<Modules>");

			// Drops the title line and the three lines after it; rows follow until the first line
			// not starting with '|', which is then consumed.
			lines.Dequeue();
			lines.Dequeue();
			lines.Dequeue();
			lines.Dequeue();

			while (lines.Peek().StartsWith("|"))
				sw.WriteLine(GetModuleLine(lines.Dequeue()));

			lines.Dequeue();

			sw.WriteLine("\t</Modules>");
		}

		private static string GetModuleLine(string line)
		{
			// Columns one to seven map to the attributes, so a row needs at least eight pieces
			// after splitting.
			string[] values = line.Split(new[] { '|' });
			for (int i = 0; i < values.Length; i++)
				values[i] = SecurityElement.Escape(values[i].Trim());

			return
				string.Format(
					"\t\t<Module Handle=\"{0}\" Name=\"{1}\" Description=\"{2}\" Version=\"{3}\" Size=\"{4}\" Modified=\"{5}\" Path=\"{6}\"/>",
					values[1], values[2], values[3], values[4], values[5], values[6], values[7]);
		}

		private static void ReadProcessesSection(StreamWriter sw, string data)
		{
			if (data == "")
				return;

			Queue<string> lines =
				new Queue<string>(data.Split(new[] { Environment.NewLine }, StringSplitOptions.None));

			sw.WriteLine("\t<Processes>");

			lines.Dequeue();
			lines.Dequeue();
			lines.Dequeue();
			lines.Dequeue();

			while (lines.Peek().StartsWith("|"))
				sw.WriteLine(GetProcessLine(lines.Dequeue()));

			lines.Dequeue();

			sw.WriteLine("\t</Processes>");
		}

		private static string GetProcessLine(string line)
		{
			// Same layout as GetModuleLine with eight columns, so a row needs at least nine
			// pieces.
			string[] values = line.Split(new[] { '|' });
			for (int i = 0; i < values.Length; i++)
				values[i] = SecurityElement.Escape(values[i].Trim());

			return string.Format(
				"\t\t<Process ID=\"{0}\" Name=\"{1}\" Description=\"{2}\" Version=\"{3}\" Memory=\"{4}\" Priority=\"{5}\" Threads=\"{6}\" Path=\"{7}\"/>",
				values[1], values[2], values[3], values[4], values[5], values[6], values[7], values[8]);
		}

		private static string GetItemProcesses(string item)
		{
			return GetTableSection(item, "Processes Information:");
		}

		private static string GetItemModules(string item)
		{
			return GetTableSection(item, "Modules Information:");
		}

		private static string GetItemCallStack(string item)
		{
			return GetTableSection(item, "Call Stack Information:");
		}

		/// <summary>
		/// Returns the text from the title line through the next blank line, or through the last
		/// '-' of the item when none follows. A match without two consecutive '|' rows is passed
		/// over and the search resumes from its end; when IndexOf gives -1, continue jumps to the
		/// loop test, which ends the loop and returns "".
		/// </summary>
		private static string GetTableSection(string item, string sectionTitle)
		{
			int startIndex = 0;
			do
			{
				startIndex = item.IndexOf(_new_line + _new_line + sectionTitle + _new_line, startIndex);
				if (startIndex == -1) continue;

				// Steps over the two leading line breaks so the result starts at the title line.
				startIndex += 2 * _new_line.Length;

				int endIndex = item.IndexOf(_new_line + _new_line, startIndex);
				if (endIndex == -1)
					endIndex = item.LastIndexOf("-");

				// The +1 keeps the character at endIndex, which is the last '-' when that fallback
				// was used.
				string result = item.Substring(startIndex, endIndex - startIndex + 1);

				if (result.Contains("|" + Environment.NewLine + "|"))
					return result;
				startIndex = endIndex;
			} while (startIndex > 0);

			return "";
		}

		/// <summary>
		/// Returns the text before the first table: finds the first line ending in '-' that is
		/// followed by a '|' line, then cuts at the last blank line before it, dropping that
		/// table's title. With no table the whole item minus trailing line breaks is returned; with
		/// no blank line before the table, "".
		/// </summary>
		private static string GetItemGeneral(string item)
		{
			int index = item.IndexOf("-" + _new_line + "|");

			if (index == -1) return item.TrimEnd('\r', '\n');

			string result = item.Substring(0, index);

			index = result.LastIndexOf(_new_line + _new_line);
			return index == -1 ? "" : result.Substring(0, index);
		}
	}
}
