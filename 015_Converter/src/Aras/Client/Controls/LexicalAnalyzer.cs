using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Text.RegularExpressions;
using System.Xml;

namespace Aras.Client.Controls
{
	public interface ILexicalAnalyzer
	{
		/// <summary>
		/// Splits the text into tokens; throws ParseException where no token type fits.
		/// </summary>
		List<Token> Analyze(string chain);

		/// <summary>
		/// The tokens of the last Analyze.
		/// </summary>
		List<Token> Tokens { get; }
	}

	/// <summary>
	/// Splits text into tokens by a vocabulary:
	/// &lt;vocabulary&gt;&lt;token type="name" [skip="true"]&gt;regular expression&lt;/token&gt;...&lt;/vocabulary&gt;.
	/// At each position the longest match wins, and of equal ones the first listed; a skipped
	/// type (such as white space) yields no token.
	/// </summary>
	public class LexicalAnalyzer : ILexicalAnalyzer
	{
		private class TokenType
		{
			internal string Name;
			internal Regex Pattern;
			internal bool Skip;
		}

		private List<TokenType> vocabulary = new List<TokenType>();
		private List<Token> tokens = new List<Token>();

		public LexicalAnalyzer(Stream vocabulary)
		{
			XmlDocument doc = Aras.Net.WindowsAuthenticationHelper.CreateXmlDocument();
			doc.Load(vocabulary);
			foreach (XmlElement token in doc.DocumentElement.SelectNodes("token"))
			{
				TokenType type = new TokenType();
				type.Name = token.GetAttribute("type");
				type.Pattern = new Regex(@"\G(?:" + token.InnerText + ")", RegexOptions.CultureInvariant);
				type.Skip = token.GetAttribute("skip") == "true";
				this.vocabulary.Add(type);
			}
		}

		public List<Token> Analyze(string chain)
		{
			List<Token> result = new List<Token>();
			int position = 0;
			while (position < chain.Length)
			{
				TokenType found = null;
				int length = 0;
				foreach (TokenType type in vocabulary)
				{
					Match match = type.Pattern.Match(chain, position);
					if (match.Success && match.Length > length)
					{
						found = type;
						length = match.Length;
					}
				}
				if (found == null)
					throw new ParseException(string.Format(CultureInfo.InvariantCulture, "Unexpected character '{0}' at position {1}.", chain[position], position));
				if (!found.Skip)
					result.Add(new Token(found.Name, chain.Substring(position, length)));
				position += length;
			}
			tokens = result;
			return result;
		}

		public List<Token> Tokens
		{
			get { return tokens; }
		}
	}
}
