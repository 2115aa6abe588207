/*
 * Loads every row of the Locale table into a fixed array of LocaleInfo records for the cache and
 * exposes them through a hand-written enumerator. Create sizes the array from the row count and
 * fills it in row order. The cache dependency list holds the id of each locale.
 * LocalesListFromCacheId is a fixed key string that other code can read.
 */
using Aras.IOME;
using Aras.VisualBasic.CompilerServices;
using System;
using System.Collections.Generic;

namespace Aras.Server.Core
{
	[Serializable]
	internal class LocalesList : ICacheable, IEnumerable<LocalesList.LocaleInfo>
	{
		[NonSerialized]
		internal static string LocalesListFromCacheId = "60266B82BA1A4CBF877AD5F956165037";

		private readonly LocaleInfo[] _list = new LocaleInfo[0];

		private LocalesList(int count)
		{
			// The count + 1 here matches Create, which passes RowsNumber - 1: 4 rows give an array
			// of 4, and zero rows give an array of 0.
			_list = new LocaleInfo[count + 1];
		}

		internal static LocalesList Create(InnovatorDatabase connection)
		{
			// There is no WHERE clause, so all locales are read. The columns are aliased to the
			// names that LocaleInfo reads.
			var sql = "SELECT loc.id id, loc.name name, loc.language language, loc.code code " 
							+	"FROM " + connection.GetTableName("Locale") + " loc";

			var rs = connection.ExecuteSelectCommand(sql);
			var result = new LocalesList(rs.RowsNumber - 1);
			// With no rows the loop is skipped and the empty list is returned.
			if (rs.RowsNumber != 0)
			{
				int i = 0;
				while (!rs.Eof)
				{
					result._list[i] = new LocaleInfo(rs);

					i++;
					rs.MoveNext();
				}
			}
			return result;
		}

		[Serializable]
		internal class LocaleInfo
		{
			private readonly string _id;
			private readonly string _name;
			private readonly string _code;
			private readonly string _language;

			/// <summary>
			/// Each column reads as null if absent. The arguments are passed in the order id, name,
			/// code, language to match the other constructor.
			/// </summary>
			internal LocaleInfo(InnovatorDataSet rs) : this(Conversions.ToString(rs["id", null]), Conversions.ToString(rs["name", null]),
																								Conversions.ToString(rs["code", null]), Conversions.ToString(rs["language", null])) 
			{			
			}

			internal LocaleInfo(string id, string name, string code, string language)
			{
				this._id = id;
				this._name = name;
				this._language = language;
				this._code = code;
			}

			
			internal string Id
			{
				get
				{
					return this._id;
				}
			}

			internal string Name
			{
				get
				{
					return this._name;
				}
			}

			internal string Language
			{
				get
				{
					return this._language;
				}
			}

			internal string Code
			{
				get
				{
					return this._code;
				}
			}
		}

		#region IEnumerator Internal Interface

		public IEnumerator<LocaleInfo> GetEnumerator()
		{
			return new LocalesListEnumerator(_list);
		}

		/// <summary>
		/// Returns the same typed enumerator; the non-generic IEnumerable.GetEnumerator below
		/// forwards here.
		/// </summary>
		public System.Collections.IEnumerator GetEnumerator1()
		{
			return GetEnumerator();
		}

		#endregion IEnumerator Internal Interface

		// Needed to implement IEnumerable
		System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
		{
			return GetEnumerator1();
		}

		#region ICachable interface implementation

		public string[] GetGuidsItemDependsOn()
		{
			// An empty list returns an empty array; otherwise the result holds one id per locale,
			// in array order.
			if (_list.Length == 0)
			{
				return new string[0];
			}
			else
			{
				string[] result = new string[_list.Length];

				for (int i = 0; i <= _list.Length - 1; i++)
				{
					result[i] = _list[i].Id;
				}

				return result;
			}
		}

		#endregion ICachable interface implementation

		/// <summary>
		/// Steps over the array passed in, starting one position before the first element.
		/// </summary>
		private sealed class LocalesListEnumerator : IEnumerator<LocalesList.LocaleInfo>
		{
			private LocalesList.LocaleInfo[] _locales;

			private int _position = -1;

			public LocalesListEnumerator(LocalesList.LocaleInfo[] locales)
			{
				this._locales = locales;
			}

			// Declare the MoveNext method required by IEnumerator:
			public bool MoveNext()
			{
				this._position = this._position + 1;
				// Returns false once the position reaches the array length; the position keeps
				// growing on further calls.
				return this._position < this._locales.Length;
			}

			// Declare the Reset method required by IEnumerator:
			public void Reset()
			{
				this._position = -1;
			}

			// Declare the Current property required by IEnumerator:
			public LocalesList.LocaleInfo Current
			{
				get
				{
					// Reading Current before the first MoveNext, or after the end, hits an
					// out-of-range index, which is rethrown as InvalidOperationException.
					try
					{
						return _locales[_position];
					}
					catch (IndexOutOfRangeException)
					{
						throw new InvalidOperationException();
					}
				}
			}

			// Needed to implement the IEnumerator interface
			#region IEnumerator Members

			#region IEnumerator Private Members

			object System.Collections.IEnumerator.Current
			{
				get
				{
					return Current;
				}
			}

			#endregion IEnumerator Private Members

			#endregion IEnumerator Members

			#region IDisposable Support

			private bool _disposedValue;

			private void Dispose(bool disposing)
			{
				// Dispose drops the array reference the first time; later calls only set the flag
				// again.
				if (!_disposedValue)
				{
					this._locales = null;
				}

				this._disposedValue = true;
			}

			public void Dispose()
			{
				// Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
				Dispose(true);
				GC.SuppressFinalize(this);
			}

			#endregion IDisposable Support

		}
	}
}
