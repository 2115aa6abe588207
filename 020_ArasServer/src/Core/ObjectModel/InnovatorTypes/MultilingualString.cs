/*
 * Maps language codes to strings in a struct whose dictionary is created on first use. Codes are
 * compared ordinally ignoring case, so "EN" and "en" share one entry. The copy constructor copies
 * every pair into a new dictionary, making the copy independent. Plain struct assignment after
 * initialization shares one dictionary.
 */
using System;
using System.Collections.Generic;
using System.Collections;
using System.Linq;
using System.Diagnostics.CodeAnalysis;

namespace Aras.Server.Core.ObjectModel.InnovatorTypes
{
    [SuppressMessage("Microsoft.Performance", "CA1815:OverrideEqualsAndOperatorEqualsOnValueTypes")]
    internal struct MultilingualString
    {
        private IDictionary<string, string> _dictionary;

        private void Init()
        {
            if (_dictionary == null)
            {
                _dictionary = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            }
        }

        public MultilingualString(MultilingualString obj)
        {
            _dictionary = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            foreach (string code in obj.LanguageCodes)
            {
                this.SetString(code, obj[code]);
            }
        }

        public IEnumerable<string> LanguageCodes
        {
            get
            {
                Init();
                return _dictionary.Keys.Cast<string>();
            }
        }

        public void SetString(string code, string value)
        {
            // Empty or whitespace codes are rejected with the same ArgumentNullException as null,
            // e.g. " " throws.
            if (string.IsNullOrWhiteSpace(code))
            {
                throw new ArgumentNullException("code");
            }

            Init();
            _dictionary[code] = value;
        }

        public string GetString(string code)
        {
            Init();
            // A code with no entry throws KeyNotFoundException; there is no fallback language.
            return _dictionary[code];
        }

        public string this[string code]
        {
            get { return GetString(code); }
            set { SetString(code, value); }
        }
    }
}
