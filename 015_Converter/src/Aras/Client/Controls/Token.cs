using System;

namespace Aras.Client.Controls
{
	/// <summary>
	/// A piece of parsed text: its type (a vocabulary token type, or the grammar symbol a rule
	/// reduced to) and its text.
	/// </summary>
	public class Token
	{
		private string type;
		private string text;

		public Token(string type, string text)
		{
			this.type = type;
			this.text = text;
		}

		public string Type
		{
			get { return type; }
		}

		public string Text
		{
			get { return text; }
			set { text = value; }
		}
	}
}
