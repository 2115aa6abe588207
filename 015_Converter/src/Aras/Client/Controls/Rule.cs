using System;
using System.Collections.Generic;

namespace Aras.Client.Controls
{
	/// <summary>
	/// A rule the parser has just reduced: the number the grammar gives it and the symbols of its
	/// right side as read. A nonterminal of the chain is a token named after it, holding the
	/// joined text of its own chain.
	/// </summary>
	public class Rule
	{
		private int state;
		private List<Token> chain;

		internal Rule(int state, List<Token> chain)
		{
			this.state = state;
			this.chain = chain;
		}

		public int State
		{
			get { return state; }
		}

		public List<Token> Chain
		{
			get { return chain; }
		}
	}

	/// <summary>
	/// Receives every rule the parser reduces, innermost first and left to right.
	/// </summary>
	public interface IOnReduceDispatcher
	{
		void DispatchReducedRule(Rule rule);
	}
}
