/*
 * Builds the plain-text form of a report one section at a time: AddHeader starts a 'Title:' block
 * underlined by a single '-', and AddItem appends lines numbered 'header.item'. GetString splits
 * the text into lines, drops sections without items, lines up the ':' of item lines and widens
 * each underline to the longest line. Value adds the version line that LogFileConverter reads
 * back. Clear empties the text and restarts numbering at the constructor's base.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Text.RegularExpressions;

namespace PridaDex.Log
{
	internal class LogItem
	{
		private readonly static string _new_line = Environment.NewLine;
		/// <summary>
		/// Numbering bases: a report's general sections start at 1, so "1.3" is the version and
		/// "2.7" the ID; a section added later follows the seven general ones as 8.
		/// </summary>
		public const int ReportFirstHeader = 0;
		public const int AddedSectionFirstHeader = 7;
		private readonly int _firstHeader;
		private int _headerNo;
		private int _itemNo;
		private StringBuilder _string;

		public LogItem(int firstHeader)
		{
			_firstHeader = firstHeader;
			Clear();
		}

		public string Value
		{
			get { return GetString(true); }
		}

		public string ValueWithoutHeader
		{
			get { return GetString(false); }
		}

		public void AddHeader(string header)
		{
			_headerNo++;
			_itemNo = 0;
			if (_string.Length != 0)
				_string.Append(_new_line).Append(_new_line);
			_string.Append(header).Append(':').Append(_new_line).Append('-');
		}

		public void Clear()
		{
			_string = new StringBuilder("");
			_headerNo = _firstHeader;
			_itemNo = 0;
		}

		/// <summary>
		/// Hidden items still advance _itemNo, so numbers stay fixed: hiding 2.2 leaves 2.1 and
		/// 2.3.
		/// </summary>
		public void AddItem(string label, string value, bool show)
		{
			_itemNo++;
			if (!show)
				return;

			StringBuilder currentItem =
				new StringBuilder("  ").Append(_headerNo.ToString()).Append('.').Append(_itemNo.ToString()).Append(" ")
					.Append(label).Append(": ");

			value = Regex.Replace(value, @"(\r\n)|\r|\n", _new_line);

			if (!value.Contains(Environment.NewLine))
			{
				_string.Append(_new_line).Append(currentItem).Append(value);
				return;
			}

			// In multi-line values ': ' and a ':' ending a line become ':_', so only the label
			// keeps ': ' and no value line looks like a title; blank lines become '.' so they
			// don't end the section, and later lines get a leading space.
			string s = Regex.Replace(value, ": ", ":_");
			s = Regex.Replace(s, ":" + _new_line, ":_" + _new_line);

			string[] lines = s.Split(new[] { Environment.NewLine }, StringSplitOptions.None);

			StringBuilder valueBuffer = new StringBuilder("");
			for (int i = 0; i < lines.Length; i++)
			{
				if (lines[i].Trim().Length == 0)
					lines[i] = ".";
				if (i > 0)
					lines[i] = " " + lines[i];
				valueBuffer.AppendLine(lines[i]);
			}

			_string = new StringBuilder(_string.ToString())
				.Append(_new_line + currentItem + valueBuffer.ToString().TrimEnd('\r', '\n'));
		}

		protected string GetString(bool withHeader)
		{
			string[] values = _string.ToString().Split(new[] { _new_line }, StringSplitOptions.None);
			List<string> stringList = new List<string>();
			stringList.AddRange(values);

			removeEmptySections(stringList);
			normalizeSpaces(stringList);
			normalizeLines(stringList);

			// The result is built apart, so the items stay as added and each call gives the same text.
			StringBuilder result = new StringBuilder("");
			for (int i = 0; i < stringList.Count; i++)
			{
				result.Append(stringList[i] + _new_line);
			}

			return withHeader ? string.Concat("NorteRen 6.5.9", _new_line, _new_line, result) : result.ToString();
		}

		/// <summary>
		/// A title has its underline at i+1 and, when it has items, a non-empty line at i+2;
		/// otherwise title, underline and the following blank line are removed and i stays to test
		/// the line that moved up.
		/// </summary>
		private static void removeEmptySections(List<string> stringList)
		{
			int i = 0;
			while (i < stringList.Count)
			{
				if (stringList[i].Length == 0 || !stringList[i].EndsWith(":"))
				{
					i++;
					continue;
				}

				if (i + 2 < stringList.Count && stringList[i + 2].Length != 0)
				{
					i = i + 3;
					continue;
				}

				try
				{
					stringList.RemoveRange(i, Math.Min(3, stringList.Count - i));
				}
				catch (ArgumentException)
				{
				}
			}
		}

		/// <summary>
		/// Pads each item line before its first ': ' so colons line up: positions 7 and 10 put
		/// three spaces before the first. Continuation lines, having no ': ', get the column width
		/// plus one space at their start.
		/// </summary>
		private static void normalizeSpaces(List<string> stringList)
		{
			int i = 0;
			while (i < stringList.Count)
			{
				if (stringList[i].Length == 0 || !stringList[i].EndsWith(":"))
				{
					i++;
					continue;
				}

				int j = i + 2;
				int spacesCount = 0;
				while (j < stringList.Count && stringList[j].Length > 0)
				{
					spacesCount = Math.Max(stringList[j].IndexOf(": "), spacesCount);
					j++;
				}

				j = i + 2;
				while (j < stringList.Count && stringList[j].Length > 0)
				{
					int index = stringList[j].IndexOf(": ");
					stringList[j] = stringList[j].Insert(Math.Max(index, 0), new string(' ', spacesCount - index));
					j++;
				}

				i = j;
			}
		}

		/// <summary>
		/// Runs after normalizeSpaces so widths include padding; inserting j-1 dashes after the
		/// first makes the underline as long as the longest item line.
		/// </summary>
		private static void normalizeLines(List<string> stringList)
		{
			int i = 0;
			while (i < stringList.Count)
			{
				if (stringList[i].Length == 0 || !stringList[i].EndsWith(":"))
				{
					i++;
					continue;
				}

				int j = 0;
				int k = i + 2;
				while (k < stringList.Count && stringList[k].Length > 0)
				{
					if (stringList[k].Length > j)
						j = stringList[k].Length;
					k++;
				}

				stringList[i + 1] = stringList[i + 1].Insert(1, new string('-', Math.Max(j - 1, 0)));
				i = i + 3;
			}
		}
	}
}
