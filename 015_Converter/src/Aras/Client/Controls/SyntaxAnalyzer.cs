/*
 * Parses text with a shift-reduce loop driven by a table built from a grammar XML, after the
 * lexical analyzer has turned the text into tokens. The factory makes the analyzer, and its
 * constructor loads the grammar, builds the table and takes the dispatcher type it was given, or
 * else compiles one from the grammar's dispatcher code. Parse runs the loop and turns a
 * ParseException from either the lexer or the loop into false, unless throwOnError was set. Each
 * reduce hands the rule to the dispatcher and pushes a token named after the rule, so later
 * reduces see it as one symbol.
 */
using System;
using System.CodeDom.Compiler;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Text;
using System.Xml;
using Microsoft.CSharp;

namespace Aras.Client.Controls
{
	public interface ISyntaxAnalyzer
	{
		/// <summary>
		/// Parses the text, handing every reduced rule to the dispatcher. Text that does not fit
		/// the vocabulary or the grammar gives false, or a ParseException from an analyzer made to
		/// throw.
		/// </summary>
		bool Parse(IOnReduceDispatcher dispatcher, string chain);

		/// <summary>
		/// A new dispatcher of ExecutableType.
		/// </summary>
		IOnReduceDispatcher CreateOnReduceDispatcher();

		/// <summary>
		/// The dispatcher type given to the factory, else the one compiled from the grammar's
		/// &lt;dispatcher&gt; code.
		/// </summary>
		Type ExecutableType { get; }
	}

	public interface ISyntaxAnalyzerFactory
	{
		ISyntaxAnalyzer CreateInstance(ILexicalAnalyzer lexicalAnalyzer, Stream grammar, Type dispatcherType, bool throwOnError);
	}

	public class BaseSyntaxAnalyzerFactory : ISyntaxAnalyzerFactory
	{
		public ISyntaxAnalyzer CreateInstance(ILexicalAnalyzer lexicalAnalyzer, Stream grammar, Type dispatcherType, bool throwOnError)
		{
			return new SyntaxAnalyzer(lexicalAnalyzer, grammar, dispatcherType, throwOnError);
		}
	}

	/// <summary>
	/// An LALR(1) parser driven by the table built from a grammar (see ParseTable).
	/// </summary>
	internal class SyntaxAnalyzer : ISyntaxAnalyzer
	{
		private ILexicalAnalyzer lexicalAnalyzer;
		private ParseTable table;
		private Type executableType;
		private bool throwOnError;

		internal SyntaxAnalyzer(ILexicalAnalyzer lexicalAnalyzer, Stream grammar, Type dispatcherType, bool throwOnError)
		{
			XmlDocument doc = Aras.Net.WindowsAuthenticationHelper.CreateXmlDocument();
			doc.Load(grammar);
			this.lexicalAnalyzer = lexicalAnalyzer;
			this.table = new ParseTable(doc.DocumentElement);
			this.throwOnError = throwOnError;
			this.executableType = dispatcherType;
			XmlNode code = doc.DocumentElement.SelectSingleNode("dispatcher");
			// A given dispatcher type wins, and the grammar's code is compiled only when none is
			// given, so a non-compiling dispatcher then fails construction with
			// InvalidOperationException.
			if (dispatcherType == null && code != null)
				this.executableType = CompileDispatcher(code.InnerText);
		}

		private static Type CompileDispatcher(string code)
		{
			// The dispatcher code can reference System.dll and this assembly, which holds Rule and
			// Token.
			CompilerParameters parameters = new CompilerParameters(new string[] { "System.dll", typeof(Rule).Assembly.Location });
			parameters.GenerateInMemory = true;
			CompilerResults results;
			using (CSharpCodeProvider provider = new CSharpCodeProvider())
			{
				results = provider.CompileAssemblyFromSource(parameters, code);
			}
			if (results.Errors.HasErrors)
				throw new InvalidOperationException("The grammar's dispatcher does not compile: " + results.Errors[0]);
			// The first compiled type that can be assigned to IOnReduceDispatcher is used, and any
			// others are ignored.
			foreach (Type type in results.CompiledAssembly.GetTypes())
			{
				if (typeof(IOnReduceDispatcher).IsAssignableFrom(type))
					return type;
			}
			throw new InvalidOperationException("The grammar's dispatcher holds no IOnReduceDispatcher.");
		}

		public Type ExecutableType
		{
			get { return executableType; }
		}

		public IOnReduceDispatcher CreateOnReduceDispatcher()
		{
			// The true argument lets Activator use a non-public parameterless constructor.
			return (IOnReduceDispatcher)Activator.CreateInstance(executableType, true);
		}

		public bool Parse(IOnReduceDispatcher dispatcher, string chain)
		{
			try
			{
				Run(dispatcher, chain);
				return true;
			}
			catch (ParseException)
			{
				if (throwOnError)
					throw;
				return false;
			}
		}

		private void Run(IOnReduceDispatcher dispatcher, string chain)
		{
			List<Token> input = lexicalAnalyzer.Analyze(chain);
			// states and values are parallel stacks. State 0 starts with no value, and each shift
			// or goto pushes one of each, so a rule of n symbols pops n from both.
			List<int> states = new List<int>();
			List<Token> values = new List<Token>();
			int position = 0;
			states.Add(0);
			while (true)
			{
				Token next = position < input.Count ? input[position] : new Token(ParseTable.EndOfText, "");
				int action;
				if (!table.Actions[states[states.Count - 1]].TryGetValue(next.Type, out action))
				{
					throw new ParseException(position < input.Count
						? string.Format(CultureInfo.InvariantCulture, "Unexpected {0} '{1}' at token {2}.", next.Type, next.Text, position + 1)
						: "Unexpected end of text.");
				}
				// An action of zero or more shifts to that state, -1 accepts, and any other
				// negative value reduces Rules[-1 - action]; for example, -3 reduces Rules[2].
				if (action >= 0)
				{
					states.Add(action);
					values.Add(next);
					position++;
					continue;
				}
				// Reducing the added start rule accepts the text.
				if (action == -1)
					return;
				ParseTable.GrammarRule rule = table.Rules[-1 - action];
				int count = rule.Symbols.Length;
				// A rule with no symbols has count 0, so it gives an empty chain and "" as its
				// text.
				List<Token> ruleChain = values.GetRange(values.Count - count, count);
				values.RemoveRange(values.Count - count, count);
				states.RemoveRange(states.Count - count, count);
				// The dispatcher sees the rule before the rule's own token is pushed.
				dispatcher.DispatchReducedRule(new Rule(rule.Number, ruleChain));
				StringBuilder text = new StringBuilder();
				foreach (Token token in ruleChain)
					text.Append(token.Text);
				// Only kept tokens are joined, so when spaces are a skipped type, "a + b" becomes
				// "a+b".
				values.Add(new Token(rule.Name, text.ToString()));
				// Goto step: the state now on top, looked up with the rule's name as the symbol,
				// gives the state that follows the nonterminal.
				states.Add(table.Actions[states[states.Count - 1]][rule.Name]);
			}
		}
	}
}
