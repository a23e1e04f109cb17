/*
 * Stores string fields that are loaded from and saved to a simple XML-like file with one element
 * per line. Loading splits lines on angle brackets instead of parsing XML, and Save rewrites the
 * whole file.
 */
using System;
using System.IO;
using System.Collections.Generic;

namespace PridaDex
{
	public class XmlFileData
	{
	    private string fileName;
		private Dictionary<string, string> data = new Dictionary<string, string>();

        public XmlFileData(string fileName)
        {
            this.fileName = fileName;
            if (!File.Exists(fileName))
                return;

		    string[] lines = File.ReadAllLines(fileName);
            for (int i = 0; i < lines.Length; i++)
            {
                string[] parts = lines[i].Split(new char[] { '<', '>' });
                // For example, <Width>300</Width> splits into five parts, with the key Width at
                // index 1 and the value 300 at index 2; lines with three or fewer parts, such as
                // the header and root tags, are skipped.
                if (parts.Length > 3)
                    data[parts[1]] = parts[2];
            }
        }

        public string this[string fieldName]
        {
            // Unknown fields read as an empty string.
            get { return data.ContainsKey(fieldName) ? data[fieldName] : ""; }
            set { data[fieldName] = value; }
        }

		public void Save()
        {
            using (StreamWriter w = new StreamWriter(fileName))
            {
                w.WriteLine("<?xml version=\"1.0\" ?>");
                w.WriteLine("<AdvancedDialogLayout xmlns:xsi=\"http://www.w3.org/2001/XMLSchema-instance\" xmlns:xsd=\"http://www.w3.org/2001/XMLSchema\" xmlns=\"AdvancedDialogLayout\">");
                foreach (string key in data.Keys)
                    w.WriteLine("\t<{0}>{1}</{0}>", key, data[key]);
                w.WriteLine("</AdvancedDialogLayout>");
            }
        }
	}
}
