/*
 * Converts one criteria value and its operation into an AML element string, with one converter
 * class for each group of operations. Callers reach the untyped params ToAml of the base class,
 * which forwards the call by reflection to the typed ToAml(string, Operation, string) that each
 * subclass declares. The sets converter parses the value with a grammar and can wrap the result in
 * a NOT element; the other two build the element directly.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.IO;
using System.Reflection;
using System.Globalization;
using System.Xml;
using Aras.Client.Controls;

namespace Converter.AdvancedMode
{
	internal abstract class OperationConverter : IOperationConverter
	{
		#region IOperationConverter Members

		/// <summary>
		/// Invokes the first public ToAml whose parameter types equal the runtime types of the
		/// leading arguments. Matching is exact, not by inheritance, and extra trailing arguments
		/// are dropped. A null argument throws on GetType, and when nothing matches a
		/// MissingMethodException is thrown.
		/// </summary>
		public string ToAml(params object[] parameters)
		{
			MemberInfo[] matches = GetType().GetMember("ToAml");

			foreach (MethodInfo method in matches)
			{
				ParameterInfo[] methodParameters = method.GetParameters();

				if (parameters.Length < methodParameters.Length)
					continue;

				List<object> invokeParameter = new List<object>();
				bool isMathcingParameter = true;

				for (int i = 0; i < methodParameters.Length; i++)
				{
					if (methodParameters[i].ParameterType != parameters[i].GetType())
					{
						isMathcingParameter = false;
						break;
					}

					invokeParameter.Add(parameters[i]);
				}

				if (isMathcingParameter)
				{
					return (string)GetType().InvokeMember("ToAml", BindingFlags.InvokeMethod, null, this, invokeParameter.ToArray(), CultureInfo.CurrentCulture);
				}
			}

			throw new MissingMethodException(GetType().Name, "ToAml");
		}
		#endregion
	}


	internal class UnaryOperationConverter : OperationConverter
	{
		#region IOperationConverter Members

		/// <summary>
		/// Builds an element named nodeName that carries only the condition attribute; the criteria
		/// text is set and then cleared again, so the element has no text content.
		/// </summary>
		[SuppressMessage("Microsoft.Performance", "CA1822")]
		public string ToAml(string criteria, Operation operation, string nodeName)
		{
			System.Xml.XmlDocument doc = Aras.Net.WindowsAuthenticationHelper.CreateXmlDocument();

			doc.LoadXml(string.Format(CultureInfo.CurrentCulture, "<{0}/>", nodeName));
			doc.DocumentElement.SetAttribute("condition", AdvancedModeCriteriaConverter.GetOperationName(operation));
			doc.DocumentElement.InnerText = criteria;
			doc.DocumentElement.InnerText = "";

			return doc.OuterXml;
		}
		#endregion
	}



	internal class ConstantOperationConverter : OperationConverter
	{
		/// <summary>
		/// Builds the same element as the unary case, but keeps the criteria as its text, which
		/// XmlDocument escapes.
		/// </summary>
		[SuppressMessage("Microsoft.Performance", "CA1822")]
		public string ToAml(string criteria, Operation operation, string nodeName)
		{
			System.Xml.XmlDocument doc = Aras.Net.WindowsAuthenticationHelper.CreateXmlDocument();

			doc.LoadXml(string.Format(CultureInfo.CurrentCulture, "<{0}/>", nodeName));
			doc.DocumentElement.SetAttribute("condition", AdvancedModeCriteriaConverter.GetOperationName(operation));
			doc.DocumentElement.InnerText = criteria;

			return doc.OuterXml;
		}

	}

	internal class SetsOperationConverter : OperationConverter
	{
		private ILexicalAnalyzer lex_convertToAml;
		private ISyntaxAnalyzer bison_convertToAml;
		private static ISyntaxAnalyzerFactory factory = new BaseSyntaxAnalyzerFactory();
		
		#region Converter

		/// <summary>
		/// Builds the lexer from the embedded vocabulary and the parser from the embedded grammar;
		/// the parser reports its reductions to SetsCriteriaConverter.
		/// </summary>
		private void InitializeConverter()
		{
			Assembly assembly = System.Reflection.Assembly.GetExecutingAssembly();

			using (Stream vocStream = assembly.GetManifestResourceStream("Converter.Grammars.AdvancedMode.vocabulary_sets.xml"))
			{
				lex_convertToAml = new LexicalAnalyzer(vocStream);
			}

			using (Stream graStream = assembly.GetManifestResourceStream("Converter.Grammars.AdvancedMode.grammar_sets.xml"))
			{
				bison_convertToAml = factory.CreateInstance(lex_convertToAml, graStream, (typeof(SetsCriteriaConverter)), false);
			}
		}

		#endregion

		public SetsOperationConverter() { InitializeConverter(); }

		#region IOperationConverter Members

		public string ToAml(string criteria, Operation operation, string nodeName)
		{
			SetsCriteriaConverter criteriaConverter = new SetsCriteriaConverter();

			if (!bison_convertToAml.Parse(criteriaConverter, criteria)) 
                return null;

			bool useNOT = false;
			// Ne and NotLike are written as their bitwise complement inside a NOT element; every
			// other operation is written as given.
			switch (operation)
			{
				case Operation.Ne:
				case Operation.NotLike:
					useNOT = true;
					operation = ~operation;
					break;
			}

			// For node "name" and Operation.Eq the template is <name condition="eq"/>, which
			// SetsCriteriaConverter.Parse turns into the result node.
			string xmlTemplate = string.Format(CultureInfo.CurrentCulture, "<{0} condition=\"{1}\"/>", nodeName, Converter.AdvancedMode.AdvancedModeCriteriaConverter.GetOperationName(operation));

			System.Xml.XmlNode root = criteriaConverter.Parse(xmlTemplate);
			if (useNOT)
			{
				XmlElement node = root.OwnerDocument.CreateElement("NOT");
				node.AppendChild(root);
				root = node;
			}
			return root.OuterXml;
		}

		#endregion
	}
}
