/*
 * Keeps a crash log file in memory as a list of text entries and rewrites the file on save. The
 * constructor reads the file in code page 1251, splits it on four line breaks, and keeps only
 * blocks that contain a grid marker. Save writes each entry followed by four line breaks, so the
 * next load splits it the same way. Field reads and edits find a line made of a line break, two
 * spaces, the id and a space, then work on the text after ": ". GetGeneralsEnd finds where an
 * entry's field part ends, and AddNewSectionAndField inserts a new section there.
 */
namespace PridaDex.Log
{
	using System;
	using System.IO;
	using System.Collections.Generic;
	using System.Text;
	using System.Text.RegularExpressions;

	public class LogFile
	{
		private readonly static string _new_line = Environment.NewLine;
		private readonly string _fileName;
		private readonly List<string> _items;

		public LogFile(string fileName)
		{
			this._fileName = fileName;
			this._items = new List<string>();

			if (!File.Exists(this._fileName))
				return;

			using (var sr = new StreamReader(this._fileName, Encoding.GetEncoding(1251)))
			{
				// Fix line-breaks
				String log = sr.ReadToEnd();
				// Normalises CRLF, lone CR and lone LF to Environment.NewLine, so the separator
				// and marker searches work whatever line endings the file has.
				log = Regex.Replace(log, @"(\r\n)|\r|\n", Environment.NewLine);

				// The "-" + newline + "|" test matches a dashed rule followed by a table row, as
				// written by LogBuilder.getGridSection. Blocks without one are dropped.
				string[] values = log.Split(new string[] { Environment.NewLine + Environment.NewLine + Environment.NewLine + Environment.NewLine }, StringSplitOptions.RemoveEmptyEntries);
				for (int i = 0; i < values.Length; i++)
					if (values[i].IndexOf("-" + _new_line + "|") != -1)
						this._items.Add(values[i]);
			}
		}

		public int Count
		{
			get
			{
				return this.getCount();
			}
		}

		public string Text
		{
			get
			{
				return this.getText();
			}
		}

		public void Append(string log, int maxNum)
		{
			if (maxNum != -1)
				this._items.RemoveRange(0, Math.Max(this._items.Count - maxNum + 1, 0));
			this._items.Add(log);
		}

		public void DeleteItem(int itemIndex)
		{
			this._items.RemoveAt(itemIndex);
		}

		public void Clear()
		{
			this._items.Clear();
		}

		private static bool fieldHasValue(string id, string value, string source)
		{
			// Matches the first "  id " line and compares its text after ": " up to the line
			// break, exactly and for one line only.
			int searchPos = source.IndexOf(_new_line + "  " + id + " ");
			if (searchPos == -1)
				return false;

			string buf = source.Substring(searchPos + _new_line.Length);
			int start = buf.IndexOf(": ") + 2;
			int end = buf.IndexOf(_new_line);

			return buf.Substring(start, end - start) == value;
		}

		/// <summary>
		/// ids and values are parallel arrays. Returns the first entry where any single pair
		/// matches, not all of them, or -1 if none does.
		/// </summary>
		public int FindItem(string[] ids, string[] values)
		{
			for (int i = 0; i < this._items.Count; i++)
			{
				for (int j = 0; j < ids.Length; j++)
				{
					if (fieldHasValue(ids[j], values[j], this._items[i]))
						return i;
				}
			}

			return -1;
		}

		public void Save(string fileName, int start, int end)
		{
			try
			{
				using (var sw = new StreamWriter(fileName, false, Encoding.GetEncoding(1251)))
				{
					for (int i = start; i < end; i++)
					    sw.Write(this._items[i] + _new_line + _new_line + _new_line + _new_line);
				}
			}
			catch { }
		}

		public void Save()
		{
			this.Save(this._fileName, 0, this._items.Count);
		}

		public void SaveLatest(string fileName)
		{
			// Writes only the newest entry to the given file.
			this.Save(fileName, this._items.Count - 1, this._items.Count);
		}

		public void SetSingleLineItemValue(string id, string value, int itemNumber)
		{
			// Out-of-range indexes, an empty id, or a missing field or line end all leave the
			// entry unchanged.
			if (itemNumber < 0 || itemNumber >= this._items.Count)
				return;

			if (id == null || id.Length == 0)
				return;

			string item = this._items[itemNumber];

			// Search requested item
			int searchPos = item.IndexOf(_new_line + "  " + id + " ");
			if (searchPos == -1)
				return;

			searchPos = item.IndexOf(": ", searchPos);
			if (searchPos == -1)
				return;

			searchPos += 2;
			int endPos = item.IndexOf(_new_line, searchPos);
			if (endPos == -1)
				return;

			// Fix item
			item = item.Remove(searchPos, endPos - searchPos);
			item = item.Insert(searchPos, value);

			// Fix old item
			this._items[itemNumber] = item;
		}

		public string GetItemValue(string id, int itemNumber)
		{
			if (itemNumber < 0 || itemNumber >= this._items.Count)
				return null;

			if (id.Length == 0)
				return null;

			// Save current item
			string item = this._items[itemNumber];

			// Search requested item
		    int searchPos = item.IndexOf(_new_line + "  " + id + " ");
			if (-1 == searchPos)
				return null;

			searchPos = item.IndexOf(": ", searchPos);
			if (-1 == searchPos)
				return null;

			searchPos += 2;
			int end = searchPos;
			// Extends the value over following lines. It stops at a blank line, or at a line
			// indented by exactly two spaces, which starts the next field. Lines with no indent or
			// three or more spaces count as continuation.
			do
			{
				end = item.IndexOf(_new_line, end) + _new_line.Length;
			} while (item.IndexOf(_new_line, end)      != end &&
			         (item.IndexOf("  ", end)          != end ||
			          item.IndexOf(" ", end + "  ".Length) == end + "  ".Length));

			string buf = item.Substring(searchPos, end - _new_line.Length - searchPos + 1);
			string[] lines = buf.Split(new string[] { _new_line }, StringSplitOptions.None);
			string result = "";

			Int32 index = 0;
			while (index < lines.Length)
			{
				string s = lines[index].Trim();
                // A line holding only "." becomes a blank line in the result, and ":_" is turned
                // back into ": ".
                if (s == ".")
                    result = result + " " + _new_line;
                else
					result = result + lines[index].TrimStart(new char[] { }) + _new_line;
				index++;
			}

			result = result.Replace(":_", ": ").Trim();
			return result;
		}

		private int getCount()
		{
			return this._items.Count;
		}

		private string getText()
		{
			var sb = new StringBuilder("");

			for (int i = 0; i < this._items.Count; i++)
				sb.Append(this._items[i]).Append(_new_line).Append(_new_line).Append(_new_line);

			return sb.ToString();
		}

		public string GetSingleLogText(int itemNumber)
		{
			var sb = new StringBuilder("");

			sb.Append(this._items[itemNumber]).Append(_new_line).Append(_new_line).Append(_new_line);

			return sb.ToString();
		}

		public string GetItem(int index)
		{
			// Unlike the field accessors, the list indexers here throw on a bad index.
			return this._items[index];
		}

		private static int sectionIndex(string source, int secNum, bool header)
		{
			// Starts at the first grid marker and moves secNum times, either past the next blank
			// line or to the rule after a "name:" line.
			int result = source.IndexOf("-" + _new_line + "|");
			for (int i = 0; i < secNum; i++)
				if (header)
					result = source.IndexOf(_new_line + _new_line, result) + _new_line.Length * 2;
				else
					result = source.IndexOf(":" + _new_line + "-", result) + 1 + _new_line.Length;
			return result;
		}

		public int GetGeneralsEnd(int index)
		{
			string item = this._items[index];

			// Генерируем индекс конца данных секции "общие"
			int idx = item.IndexOf("-" + _new_line + "|");
			if (-1 == idx)
				return 0;
			item = item.Substring(0, idx - 3);
			item = item.Substring(0, item.LastIndexOf(_new_line + _new_line));
			item = item.TrimEnd(new char[] { ' ', '\r', '\n' });
			return item.Length;
		}

		public string GetItemsGenerals(int index)
		{
			return this._items[index].Substring(0, this.GetGeneralsEnd(index));
		}

		public void AddNewSectionAndField(int logNumber, string sectionCaption, Dictionary<string, string> fields)
		{
			if (fields.Count == 0)
				return;

			// Создаём новый элемент для лога
			LogItem item;
			item = new LogItem(LogItem.AddedSectionFirstHeader);
			item.AddHeader(sectionCaption);

			// Добавляем в новый элемент поля
			foreach (KeyValuePair<string, string> field in fields)
				item.AddItem(field.Key, field.Value, true);

			// Добавляем элемент в лог
			this._items[logNumber] = this._items[logNumber].Insert(this.GetGeneralsEnd(logNumber) + _new_line.Length,
			                                                 _new_line + item.ValueWithoutHeader);
		}
    }
}
