/*
 * Turns a list of string arrays into JSON-style text: an array of arrays, with each value written
 * as a quoted string.
 */
using System;
using System.Text;
using System.Collections.Generic;

namespace Aras.Client.Controls
{
    class Json
    {
        private Json()
        {
        }

        /// <summary>
        /// Replaces the quote and a fixed set of control characters with backslash escapes, one
        /// character kind per pass over the whole buffer.
        /// </summary>
        static string Escape(string value)
        {
            char[] toEscape = new char[] { '\"', '\n', '\r', '\a', '\b', '\f', '\t', '\v' };
            StringBuilder builder = new StringBuilder(value);
            string replace;
            foreach (char ch in toEscape)
            {
                replace = ch.ToString();
                // Characters with no letter mapping in JSON (\a, \v) become a \u escape.
                if (ch == '\n') replace = "n";
                else if (ch == '\r') replace = "r";
                else if (ch == '\t') replace = "t";
                else if (ch == '\f') replace = "f";
                else if (ch == '\b') replace = "b";
                else if (ch == '\a') replace = "u0007";
                else if (ch == '\v') replace = "u000b";
                // The quote becomes \" and a newline becomes \n, because replace holds the bare
                // letter (or "u" code) that follows the backslash.
                builder.Replace(ch.ToString(), "\\" + replace);
            }
            return builder.ToString();
        }

        /// <summary>
        ///        Input:                  Output: 
        /// a list of string arrays { { 1, 2, 3}, {1, 2, 3} }      [["1","2","3"], ["1","2","3"]]
        /// </summary>        
        static public string Serialize(List<string[]> list)
        {
            StringBuilder stringBuilder = new StringBuilder();
            stringBuilder.Append("[");
            foreach (var values in list)
            {
                stringBuilder.Append("[");
                foreach (var value in values)
                {
                    stringBuilder.Append("\"");
                    // A null value gives an empty quoted string, because appending null to a
                    // StringBuilder adds nothing.
                    if (value != null)
                    {
                        stringBuilder.Append(Escape(value));
                    }
                    else
                    {
                        stringBuilder.Append(value);
                    }
                    stringBuilder.Append("\",");
                }
                // Drops the comma after the last value of the inner array.
                stringBuilder = stringBuilder.Remove(stringBuilder.Length - 1, 1);
                stringBuilder.Append("], ");
            }
            // Removes only the comma of the trailing ", " and leaves its space, so {{"1","2"}}
            // comes out as [["1","2"] ].
            stringBuilder = stringBuilder.Remove(stringBuilder.Length - 2, 1);
            stringBuilder.Append("]");
            return stringBuilder.ToString();
        }
    }
}
