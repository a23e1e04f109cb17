/*
 * String helpers used through an instance of the internal Utility class: expanding %NAME%
 * environment references, splitting text into a trimmed or separator-keeping list, and flattening
 * text onto one line.
 */
namespace PridaDex {
    using System.Text.RegularExpressions;
    using System.Collections.Generic;
    using System;

    #region Utility class
    internal class Utility {
        internal string ExpandEnvVars(string text) {
            if(text == null || text == "") {
                return "";
            }
            // Each %NAME% match is replaced by that variable's value. When the variable is unset,
            // GetEnvironmentVariable returns null, and String.Replace then removes the reference.
            foreach(Match match in Regex.Matches(text, @"%[A-Za-z0-9_]*%")) {
                text = text.Replace(
                    match.Value,
                    Environment.GetEnvironmentVariable(
                        match.Value.Substring(1, match.Value.Length - 2)
                    )
                );
            }
            return text;
        }

        /// <summary>
        /// A null source yields an empty list; otherwise the list is rebuilt from Split. pos tracks
        /// where each piece ends in source, so the separator that followed it can be read back.
        /// </summary>
        internal void ExtractList(string source, ref List<string> list, char[] separators, bool includeEmpty, bool includeSeparator) {
            if(source == null) {
                list = new List<string>();
            }
            else {
                if(separators == null) {
                    throw new ArgumentNullException("separators");
                }
                if(separators.Length == 0) {
                    throw new ArgumentException("No separator is defined", "separators");
                }
                if(!includeSeparator) {
                    source = source.Trim();
                }
                list = new List<string>(source.Split(separators));
                int pos = 0;
                for(int i = 0; i < list.Count; i++) {
                    pos += list[i].Length + 1;
                    // Example with separators ',' and ';': "a,b;c" with includeSeparator gives
                    // "a,", "b;", "c", because the last piece has no following character. Without
                    // includeSeparator each piece is trimmed instead, and empty pieces are dropped
                    // unless includeEmpty is set.
                    list[i] = !includeSeparator ? list[i].Trim() : list[i] + (pos - 1 < source.Length ? "" + source[pos - 1] : "");
                    if(!includeEmpty && list[i] == "") {
                        list.RemoveAt(i);
                        i--;
                    }
                }
            }
        }

        internal string OneString(string text) {
            if(text == null) {
                return "";
            }
            else {
                // Every character from \0 to space becomes a space, then whitespace runs collapse
                // to one space; for example, "a\r\n\tb" becomes "a b".
                return Regex.Replace(Regex.Replace(text, @"[\0- ]", " "), @"\s+", " ");
            }
        }

        internal string SimpleOneString(string text) {
            if(text == null) {
                return "";
            }
            else {
                // CRLF becomes one space, then every other control character becomes a space, with
                // no collapsing: "a\r\nb" gives "a b", but "a\n\tb" gives "a  b".
                return Regex.Replace(text.Replace("\r\n", " "), @"[\0- ]", " ");
            }
        }
    }
    #endregion
}
