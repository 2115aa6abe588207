using System;

namespace Aras.Client.Controls
{
	/// <summary>
	/// The text does not fit the vocabulary or the grammar.
	/// </summary>
	public class ParseException : Exception
	{
		public ParseException(string message) : base(message) { }
	}
}
