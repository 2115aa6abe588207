using System;
using System.Collections.Generic;
using System.Reflection;
using System.IO;
using Aras.Client.Controls;

using Converter;

namespace Converter.AmlMode
{
	/// <summary>
	/// Turns criteria written as XML queries into the flat lists used by the advanced and simple
	/// search screens.
	/// </summary>
	internal class AmlModeCriteriaConverter
	{
		private ISyntaxAnalyzer bison_convertToAdvenced;
		private ISyntaxAnalyzer bison_convertToSimple;
		private static ISyntaxAnalyzerFactory factory = new BaseSyntaxAnalyzerFactory();

		public AmlModeCriteriaConverter()
		{
			// One tokenizer is shared by both grammars; its token list is cleared on every
			// Analyze, so the two must not run at once.
			XmlParser lex_xmlParser = new XmlParser();

			Assembly assembly = System.Reflection.Assembly.GetExecutingAssembly();

			using (Stream graStream = assembly.GetManifestResourceStream("Converter.Grammars.AmlMode.grammar_toAdvanced.xml"))
			{
				bison_convertToAdvenced =
					factory.CreateInstance(
						lex_xmlParser,
						graStream,
						(typeof(AmlToAdvanced)),
						false
					);
			}
			using (Stream graStream = assembly.GetManifestResourceStream("Converter.Grammars.AmlMode.grammar_toSimple.xml"))
			{
				bison_convertToSimple =
					factory.CreateInstance(
						lex_xmlParser,
						graStream,
						(typeof(AmlToSimple)),
						false
					);
			}
		}
		/// <summary>
		/// Parse criteria data AML style in order to get Advanced representation
		/// </summary>
		/// <param name="data">criteria data that needs to be converted.</param>
		/// <returns>JSON array of the following structures: [XPath, NODE, VALUE, CONDITION]</returns>
		public string ToAdvancedMode(string data)
		{
			AmlToAdvanced converter = new AmlToAdvanced();

			// Input the grammar rejects gives null; an XmlException from malformed XML is rethrown
			// by the tokenizer instead.
			if (!bison_convertToAdvenced.Parse(converter, data)) 
                return null;

			List<string[]> result = (List<string[]>)converter.Parse();
			// An input with no criteria under any Item gives null rather than an empty JSON array.
			if (result.Count == 0) 
                return null;

			return Json.Serialize(result);
		}

		/// <summary>
		/// Parse criteria data AML style in order to get Simple representation
		/// </summary>
		/// <param name="data">criteria data that needs to be converted.</param>
		/// <returns>JSON array of the following structures: [XPath, NODE, VALUE, CONDITION]</returns>
		public string ToSimpleMode(string data)
		{
			AmlToSimple converter = new AmlToSimple();

			if (!bison_convertToSimple.Parse(converter, data)) 
                return null;

			List<string[]> result = (List<string[]>)converter.Parse();
			if (result.Count == 0) 
                return null;

			return Json.Serialize(result);			
		}		
	}
}
