/*
 * The constructor builds the table in order: FIRST sets and nullable nonterminals, then LR(0)
 * states with their shifts and gotos, then LALR(1) lookaheads of each state's kernel items, then
 * reductions. A state is stored only as its sorted kernel, and closures are recomputed from
 * kernels whenever a stage needs them.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Xml;

namespace Aras.Client.Controls
{
	/// <summary>
	/// The LALR(1) table of a grammar:
	/// &lt;grammar&gt;&lt;rule number="n" name="symbol"&gt;symbols of the right side&lt;/rule&gt;...&lt;/grammar&gt;.
	/// The number is the Rule.State handed to the dispatcher. The first rule's name is the start
	/// symbol; a symbol that names no rule is a token type. A grammar with a conflict throws.
	/// </summary>
	internal class ParseTable
	{
		/// <summary>
		/// Seeded as the start item's lookahead, so the accept entry (-1) lies under this name.
		/// </summary>
		internal const string EndOfText = "$end";
		/// <summary>
		/// Marks propagated lookaheads in ComputeLookaheads; every # that reaches a probe closure
		/// counts as propagation, so no token type may be named #.
		/// </summary>
		private const string Probe = "#";

		/// <summary>
		/// A rule's index in Rules, not its Number, is what items and reduce entries encode.
		/// </summary>
		internal class GrammarRule
		{
			internal int Number;
			internal string Name;
			internal string[] Symbols;
		}

		/// <summary>
		/// Rule 0 is the added start rule, "$accept: start".
		/// </summary>
		internal List<GrammarRule> Rules = new List<GrammarRule>();

		/// <summary>
		/// Per state: for a token type, the state to shift to (0 or more) or the rule to reduce
		/// (-1 - its index; -1 accepts); for a nonterminal, the state to go to.
		/// </summary>
		internal List<Dictionary<string, int>> Actions = new List<Dictionary<string, int>>();

		private Dictionary<string, List<int>> rulesByName = new Dictionary<string, List<int>>();
		/// <summary>
		/// Keyed by every nonterminal, as rulesByName is; AddFirst treats any symbol missing here
		/// as a token type.
		/// </summary>
		private Dictionary<string, HashSet<string>> first = new Dictionary<string, HashSet<string>>();
		private HashSet<string> nullable = new HashSet<string>();
		private List<int[]> kernels = new List<int[]>();

		internal ParseTable(XmlElement grammar)
		{
			// Keeps index 0 for the start rule; with no rule in the grammar, Rules[1] below
			// throws.
			Rules.Add(null);
			foreach (XmlElement element in grammar.SelectNodes("rule"))
			{
				GrammarRule rule = new GrammarRule();
				rule.Number = int.Parse(element.GetAttribute("number"), CultureInfo.InvariantCulture);
				rule.Name = element.GetAttribute("name");
				rule.Symbols = element.InnerText.Split(new char[] { ' ', '\t', '\r', '\n' }, StringSplitOptions.RemoveEmptyEntries);
				Rules.Add(rule);
			}
			GrammarRule start = new GrammarRule();
			start.Number = -1;
			start.Name = "$accept";
			start.Symbols = new string[] { Rules[1].Name };
			Rules[0] = start;

			for (int i = 0; i < Rules.Count; i++)
			{
				if (!rulesByName.ContainsKey(Rules[i].Name))
				{
					rulesByName.Add(Rules[i].Name, new List<int>());
					first.Add(Rules[i].Name, new HashSet<string>());
				}
				rulesByName[Rules[i].Name].Add(i);
			}
			ComputeFirstSets();
			BuildStates();
			AddReductions(ComputeLookaheads());
		}

		private static int Item(int rule, int dot)
		{
			// The dot takes the low 8 bits, so a right side must have under 256 symbols, and item
			// + 1 moves the dot on by one symbol. Example: rule 3 with dot 2 gives 3 * 256 + 2 =
			// 770.
			return (rule << 8) | dot;
		}

		private string NextSymbol(int item)
		{
			string[] symbols = Rules[item >> 8].Symbols;
			int dot = item & 0xFF;
			return dot < symbols.Length ? symbols[dot] : null;
		}

		/// <summary>
		/// Adds the token types that can begin symbols[from..] to the set; true when that part can
		/// be empty.
		/// </summary>
		private bool AddFirst(string[] symbols, int from, HashSet<string> into)
		{
			for (int i = from; i < symbols.Length; i++)
			{
				HashSet<string> symbolFirst;
				if (!first.TryGetValue(symbols[i], out symbolFirst))
				{
					// A token type begins only with itself and is never empty, so the scan stops
					// here.
					into.Add(symbols[i]);
					return false;
				}
				into.UnionWith(symbolFirst);
				if (!nullable.Contains(symbols[i]))
					return false;
			}
			return true;
		}

		private void ComputeFirstSets()
		{
			bool changed = true;
			// Passes repeat until nothing is added, since a rule's FIRST set may rest on rules
			// later in the list.
			while (changed)
			{
				changed = false;
				foreach (GrammarRule rule in Rules)
				{
					HashSet<string> ruleFirst = new HashSet<string>();
					bool empty = AddFirst(rule.Symbols, 0, ruleFirst);
					foreach (string symbol in ruleFirst)
						changed |= first[rule.Name].Add(symbol);
					if (empty)
						changed |= nullable.Add(rule.Name);
				}
			}
		}

		private List<int> Closure(int[] kernel)
		{
			List<int> items = new List<int>(kernel);
			HashSet<int> seen = new HashSet<int>(kernel);
			// The items list grows while it is scanned, so added rules are expanded in turn; seen
			// keeps each item once.
			for (int i = 0; i < items.Count; i++)
			{
				List<int> rules;
				string next = NextSymbol(items[i]);
				if (next == null || !rulesByName.TryGetValue(next, out rules))
					continue;
				foreach (int rule in rules)
				{
					if (seen.Add(Item(rule, 0)))
						items.Add(Item(rule, 0));
				}
			}
			return items;
		}

		/// <summary>
		/// The LR(1) closure: each item with the token types that may follow it.
		/// </summary>
		private Dictionary<int, HashSet<string>> Closure(Dictionary<int, HashSet<string>> items)
		{
			Queue<int> work = new Queue<int>(items.Keys);
			while (work.Count > 0)
			{
				int item = work.Dequeue();
				List<int> rules;
				string next = NextSymbol(item);
				if (next == null || !rulesByName.TryGetValue(next, out rules))
					continue;
				// Lookaheads for the added items: FIRST of what follows the nonterminal, plus this
				// item's own lookaheads when that rest can be empty.
				HashSet<string> follow = new HashSet<string>();
				if (AddFirst(Rules[item >> 8].Symbols, (item & 0xFF) + 1, follow))
					follow.UnionWith(items[item]);
				foreach (int rule in rules)
				{
					HashSet<string> lookaheads;
					bool added = !items.TryGetValue(Item(rule, 0), out lookaheads);
					if (added)
					{
						lookaheads = new HashSet<string>();
						items.Add(Item(rule, 0), lookaheads);
					}
					int before = lookaheads.Count;
					lookaheads.UnionWith(follow);
					// An item whose set grew is rescanned so its new lookaheads reach the items it
					// added.
					if (added || lookaheads.Count > before)
						work.Enqueue(Item(rule, 0));
				}
			}
			return items;
		}

		/// <summary>
		/// The LR(0) states, each named by its kernel items; their shifts and gotos go to Actions.
		/// </summary>
		private void BuildStates()
		{
			Dictionary<string, int> stateByKernel = new Dictionary<string, int>();
			kernels.Add(new int[] { Item(0, 0) });
			Actions.Add(new Dictionary<string, int>());
			for (int state = 0; state < kernels.Count; state++)
			{
				Dictionary<string, List<int>> moves = new Dictionary<string, List<int>>();
				List<string> order = new List<string>();
				foreach (int item in Closure(kernels[state]))
				{
					string next = NextSymbol(item);
					if (next == null)
						continue;
					if (!moves.ContainsKey(next))
					{
						moves.Add(next, new List<int>());
						order.Add(next);
					}
					moves[next].Add(item + 1);
				}
				foreach (string symbol in order)
				{
					int[] kernel = moves[symbol].ToArray();
					Array.Sort(kernel);
					// Sorting lets a kernel reached by different paths give one key and one state;
					// for example, items 770 and 513 give "513,770".
					string key = string.Join(",", Array.ConvertAll(kernel, delegate(int i) { return i.ToString(CultureInfo.InvariantCulture); }));
					int target;
					if (!stateByKernel.TryGetValue(key, out target))
					{
						target = kernels.Count;
						stateByKernel.Add(key, target);
						kernels.Add(kernel);
						Actions.Add(new Dictionary<string, int>());
					}
					// This is a shift for a token type and a goto for a nonterminal; targets have
					// the dot past 0, so none is state 0.
					Actions[state][symbol] = target;
				}
			}
		}

		private static long Key(int state, int item)
		{
			return ((long)state << 32) | (uint)item;
		}

		/// <summary>
		/// The lookaheads of the kernel items, generated and propagated as in the dragon book.
		/// </summary>
		private Dictionary<long, HashSet<string>> ComputeLookaheads()
		{
			Dictionary<long, HashSet<string>> lookaheads = new Dictionary<long, HashSet<string>>();
			Dictionary<long, List<long>> propagation = new Dictionary<long, List<long>>();
			for (int state = 0; state < kernels.Count; state++)
			{
				foreach (int item in kernels[state])
				{
					lookaheads.Add(Key(state, item), new HashSet<string>());
					propagation.Add(Key(state, item), new List<long>());
				}
			}
			// This is the one lookahead no closure produces: end of text follows the start item.
			lookaheads[Key(0, Item(0, 0))].Add(EndOfText);

			for (int state = 0; state < kernels.Count; state++)
			{
				foreach (int kernelItem in kernels[state])
				{
					Dictionary<int, HashSet<string>> probe = new Dictionary<int, HashSet<string>>();
					// Closing with only the probe as lookahead splits the results: a # reaching an
					// item means it inherits this kernel item's lookaheads, and any other token
					// type is generated for it directly.
					probe.Add(kernelItem, new HashSet<string>(new string[] { Probe }));
					foreach (KeyValuePair<int, HashSet<string>> entry in Closure(probe))
					{
						string next = NextSymbol(entry.Key);
						if (next == null)
							continue;
						// The item with its dot moved past next is a kernel item of the state that
						// Actions names for next.
						long target = Key(Actions[state][next], entry.Key + 1);
						foreach (string lookahead in entry.Value)
						{
							if (lookahead == Probe)
								propagation[Key(state, kernelItem)].Add(target);
							else
								lookaheads[target].Add(lookahead);
						}
					}
				}
			}

			bool changed = true;
			// Sets only grow, so propagation stops once a pass adds nothing.
			while (changed)
			{
				changed = false;
				foreach (KeyValuePair<long, List<long>> entry in propagation)
				{
					foreach (long target in entry.Value)
					{
						if (target == entry.Key)
							continue;
						int before = lookaheads[target].Count;
						lookaheads[target].UnionWith(lookaheads[entry.Key]);
						changed |= lookaheads[target].Count > before;
					}
				}
			}
			return lookaheads;
		}

		private void AddReductions(Dictionary<long, HashSet<string>> lookaheads)
		{
			for (int state = 0; state < kernels.Count; state++)
			{
				Dictionary<int, HashSet<string>> items = new Dictionary<int, HashSet<string>>();
				foreach (int item in kernels[state])
					items.Add(item, new HashSet<string>(lookaheads[Key(state, item)]));
				foreach (KeyValuePair<int, HashSet<string>> entry in Closure(items))
				{
					if (NextSymbol(entry.Key) != null)
						continue;
					// Only completed items reduce. Example: rule index 4 gives -5, and -1 - (-5)
					// gives 4 back; rule 0 gives -1, accept.
					int rule = entry.Key >> 8;
					foreach (string lookahead in entry.Value)
					{
						int action;
						// A different action here is a conflict: 0 or more is a shift, and another
						// negative value is a reduction by another rule; the same reduction found
						// twice passes.
						if (Actions[state].TryGetValue(lookahead, out action) && action != -1 - rule)
						{
							throw new InvalidOperationException(string.Format(CultureInfo.InvariantCulture,
								"Grammar conflict on '{0}' between rule {1} ({2}) and {3}.", lookahead, Rules[rule].Number, Rules[rule].Name,
								action >= 0 ? "a shift" : "rule " + Rules[-1 - action].Number.ToString(CultureInfo.InvariantCulture)));
						}
						Actions[state][lookahead] = -1 - rule;
					}
				}
			}
		}
	}
}
