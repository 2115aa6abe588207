/*
 * Loads the languages into a fixed array and exposes them by index, by enumeration, as XML
 * elements and as cache dependency ids. Create first probes the Language table for any row. An
 * empty table yields a one-entry list holding a placeholder English default language. Otherwise
 * every language row is read together with a flag that is 1 when the DefaultLanguage variable's
 * value equals that language's name. Each entry is an immutable LanguageInfo built from one row.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Xml;
using Aras.IOME;
using Aras.VisualBasic.CompilerServices;

namespace Aras.Server.Core
{   
    [Serializable]
    internal class LanguagesList : ICacheable, IEnumerable<LanguagesList.LanguageInfo>
    {
        // Languages array is always non null, but it's length may be equal to zero.
        [NonSerialized]
        internal static string LanguagesListFromCacheId = "E1D3E4EDDF954A9880136036745D2676";

        /// <summary>
        /// This initial empty array is replaced by the only constructor, which always allocates a
        /// new one.
        /// </summary>
        private readonly LanguageInfo[] _list = new LanguageInfo[0];

        private LanguagesList(int count)
        {
            // count is the highest index, not the entry count: Create passes rows minus one, so 3
            // rows give count 2 and an array of length 3.
            _list = new LanguageInfo[count + 1];
        }

        internal LanguageInfo this[int index] => _list[index];

        internal int Length => _list.Length;

        internal static LanguagesList Create(InnovatorDatabase connection)
        {
            var isEmpty = false;

            //Check whether table is empty.
            var sql = "SELECT TOP 1 [ID] FROM " + connection.GetTableName("Language");
            var languagesDs = connection.ExecuteSelectCommand(sql);
            // Eof on the probe result means the table has no rows.
            if (languagesDs.Eof)
            {
                isEmpty = true;
            }

            LanguagesList returnValue = null;
            LanguageInfo defaultLanguage = null;
            if (isEmpty)
            {
                // add fake language if table is empty
                const string strCode = "";
                const string strSuffix = "database_default";
                // The placeholder's code is empty and its suffix is database_default, and it is
                // marked as the default.
                defaultLanguage = new LanguageInfo("FAKEDLANGUAGEIDFAKEDLANGUAGEID32", "English", "en", strCode, strSuffix, true);
                // Passing 0 allocates one slot, which the placeholder fills.
                returnValue = new LanguagesList(0);
                returnValue._list[0] = defaultLanguage;
            }
            else
            {
                // add languages from the table of languages
                var commandParamCollection = new InnovatorDBCommandParameterCollection();
                commandParamCollection.Add("@deflang", InnovatorDataType.string_, "DefaultLanguage");
                // The left join keeps every language row. IS_DEFAULT is '1' only for the language
                // whose name equals the DefaultLanguage variable's value.
                sql =
                    "SELECT [Item].[ID] [id]," + 
                    "       [Item].[NAME] [name]," + 
                    "       [Item].[CODE] [code]," + 
                    "       [Item].[SUFFIX] [suffix]," + 
                    "       [Item].[COLLATION] [collation]," +
                    "       (CASE WHEN [v].[NAME]=@deflang THEN '1' ELSE '0' END) [IS_DEFAULT] " + 
                    "FROM   " + connection.GetTableName("Language") + " [Item] " + 
                    "       LEFT OUTER JOIN " + connection.GetTableName("Variable") + " [v] " + 
                    "                    ON [Item].[NAME] = [v].[VALUE] " + 
                    "                       AND [v].[NAME] = @deflang";
                languagesDs = connection.ExecuteSelectCommand(sql, commandParamCollection);

                // If this query returns no rows, returnValue stays null and Create returns null
                // instead of an empty list.
                if (languagesDs.RowsNumber > 0)
                {
                    returnValue = new LanguagesList(languagesDs.RowsNumber - 1);
                    var index = 0;
                    while (!languagesDs.Eof)
                    {
                        // Rows fill the array in query order, and index never passes RowsNumber
                        // minus one.
                        returnValue._list[index] = new LanguageInfo(languagesDs);
                        index++;
                        languagesDs.MoveNext();
                    }
                }
            }
            return returnValue;
        }

        public string[] GetGuidsItemDependsOn()
        {
            // This returns an empty array for an empty list; otherwise there is one id per
            // language, in array order.
            if (_list.Length == 0)
            {
                return new string[0];
            }

            var guids = new string[_list.Length];
            for (var i = 0; i <= _list.Length - 1; i++)
            {
                guids[i] = _list[i].Id;
            }
            return guids;
        }

        internal ArrayList ToArrayList()
        {
            // A fresh document only acts as the factory for the elements. They are not appended to
            // it, and each one goes into the list as a detached Item element.
            var doc = XML.CreateNewXMLDocument();

            var ar = new ArrayList(_list.Length);
            for (var i = 0; i <= _list.Length - 1; i++)
            {
                ar.Add(_list[i].ToXml(doc));
            }
            return ar;
        }

        #region IEnumerable<LanguageInfo>

        public IEnumerator<LanguageInfo> GetEnumerator()
        {
            return new LanguagesListEnumerator(_list);
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }

        /// <summary>
        /// Walks the array from the start. The position begins before the first element, so Current
        /// is valid only after MoveNext has returned true.
        /// </summary>
        private sealed class LanguagesListEnumerator : IEnumerator<LanguageInfo>
        {
            private int _position = -1;
            private bool _disposedValue;
            private LanguageInfo[] _languages;

            public LanguagesListEnumerator(LanguageInfo[] languages)
            {
                _languages = languages;
            }

            public LanguageInfo Current
            {
                get
                {
                    try
                    {
                        // Reading Current before the first MoveNext or past the end hits index -1
                        // or Length. That error is turned into InvalidOperationException, which is
                        // what enumerator callers expect.
                        return _languages[_position];
                    }
                    catch (IndexOutOfRangeException)
                    {
                        throw new InvalidOperationException();
                    }
                }
            }

            object IEnumerator.Current => Current;

            public bool MoveNext()
            {
                _position++;
                // Each call moves the position by one; once it reaches Length, false is returned.
                return _position < _languages.Length;
            }

            public void Reset()
            {
                _position = -1;
            }

            /// <summary>
            /// The first call releases the array reference, and later calls do nothing.
            /// </summary>
            private void Dispose(bool disposing)
            {
                if (!_disposedValue)
                {
                    _languages = null;
                }
                _disposedValue = true;
            }

            public void Dispose()
            {
                Dispose(true);
                GC.SuppressFinalize(this);
            }
        }

        #endregion

        [Serializable]
        internal class LanguageInfo
        {
            private const string StrTrue = "1";
            private const string StrFalse = "0";
            private readonly string _id;
            private readonly string _name;
            private readonly string _code;
            private readonly string _suffix;
            private readonly string _collation;
            private readonly bool _isDefault;

            /// <summary>
            /// Reads one row's columns; a missing is_default counts as false.
            /// </summary>
            internal LanguageInfo(IInnovatorDataSet rs)
                : this(Conversions.ToString(rs["id", null]), Conversions.ToString(rs["name", null]), Conversions.ToString(rs["code", null]), Conversions.ToString(rs["suffix", null]), Conversions.ToString(rs["collation", null]), Conversions.ToBoolean(rs["is_default", false]))
            { }

            internal LanguageInfo(string id, string name, string code, string suffix, string collation, bool isDefault)
            {
                _id = id;
                _name = name;
                _suffix = suffix;
                _isDefault = isDefault;
                _code = code;
                _collation = collation;
            }

            internal string Id => _id;

            internal string Name => _name;

            internal string Code => _code;

            internal string Suffix => _suffix;

            internal string Collation => _collation;

            internal bool IsDefault => _isDefault;

            internal XmlElement ToXml(XmlDocument doc)
            {
                XmlElement lang = doc.CreateElement("Item");
                lang.SetAttribute("id", _id);
                lang.SetAttribute("name", _name);
                lang.SetAttribute("code", _code);
                lang.SetAttribute("suffix", _suffix);
                lang.SetAttribute("collation", _collation);
                // The boolean is written as "1" or "0", not as "True" or "False".
                AddAttribute(lang, "is_default", _isDefault);

                return lang;
            }

            private static void AddAttribute(XmlElement lang, string name, bool field)
            {
                if (!field)
                {
                    lang.SetAttribute(name, "0");
                }
                else
                {
                    lang.SetAttribute(name, "1");
                }
            }
        }
    }
}
