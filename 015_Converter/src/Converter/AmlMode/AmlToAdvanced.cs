/*
 * Receives grammar reductions from a parser fed by XML tokens, rebuilds the criteria document as a
 * DataXmlNode tree, and flattens it into rows of XPath, element name, value and condition.
 * DispatchReducedRule keeps open elements on the xmlNodes stack: an opening tag pushes a node,
 * attribute rules annotate the top node, and closing rules pop it and hang it under the node
 * beneath. OR groups collapse into one node with '|'-joined values, and NOT groups lift their leaf
 * children with the complemented condition. Parse pops the finished root, so it runs once after
 * the last reduction.
 */
using System;
using System.Collections.Generic;
using System.Text;
using Aras.Client.Controls;
using System.Globalization;
using Converter.AdvancedMode;

namespace Converter.AmlMode
{
	internal class AmlToAdvanced : IOnReduceDispatcher
	{
		private Stack<int> inLastNode = new Stack<int>();
		private Stack<DataXmlNode> xmlNodes = new Stack<DataXmlNode>();
		private const string itemName = "Item";
		/// <summary>
		/// Every Item element opened, in document order; Parse emits rows only for their direct
		/// children.
		/// </summary>
		private List<DataXmlNode> itemsList = new List<DataXmlNode>();

		public void BuildXPath(DataXmlNode root)
		{
			foreach (DataXmlNode item in root.Childs)
			{
				for (DataXmlNode node = (DataXmlNode)item.Parent; node != null; node = (DataXmlNode)node.Parent)
				{

					#region Putting type in mandatory power trio
                    string type;
                    node.Attributes.TryGetValue("type", out type);

					if (node.Name == itemName && !string.IsNullOrEmpty(type))
						item.XPath = item.XPath.Insert(0, node.Name + "[@type='" + type + "']/");
					else
						item.XPath = item.XPath.Insert(0, node.Name + "/");
					#endregion
				}
				BuildXPath(item);
			}
		}


		#region IOnReduceDispatcher Members

		public void Clear()
		{
			inLastNode.Clear();
			xmlNodes.Clear();
			itemsList.Clear();
		}

		/// <summary>
		/// Backslashes are doubled before '|' is escaped; in the other order the backslashes added
		/// for '|' would be doubled too. For example, a|b becomes a\\|b, which leaves '|' free as
		/// the OR separator.
		/// </summary>
		static private void ByteStuffing(StringBuilder data)
		{
			data.Replace(@"\", @"\\\\");
			data.Replace(@"|", @"\\|");
		}

		/// <summary>
		/// Takes the name and XPath of the last child and the union of all children's attributes,
		/// with later children overwriting earlier keys, and joins the values with '|'. For
		/// example, children a and b of name give name with value a|b. An empty group gives an
		/// empty name and value.
		/// </summary>
		private static DataXmlNode ReduceOROperation(DataXmlNode node)
		{
			DataXmlNode item = new DataXmlNode("", "");
			StringBuilder value = new StringBuilder();
			List<string> keys = new List<string>();

			for (int i = 0; i < node.Childs.Count; i++)
			{
				item.Name = node.Childs[i].Name;
				item.XPath = item.Name;

				DataXmlNode curItem = node.Childs[i] as DataXmlNode;
				if (curItem != null)
				{
					foreach (KeyValuePair<string, string> attr in curItem.Attributes)
					{
						item.Attributes[attr.Key] = attr.Value;
					}
				}

				keys.Add(node.Childs[i].Value);
			}

			value.Append(string.Join("|", keys.ToArray()));

			item.Value = value.ToString();

			return item;
		}

		/// <summary>
		/// The condition entry is null when a child has none.
		/// </summary>
		public IList<string[]> Parse()
		{
			DataXmlNode rootNode = xmlNodes.Pop();
			BuildXPath(rootNode);

			IList<string[]> result = new List<string[]>();

			foreach (DataXmlNode item in itemsList)
			{
				foreach (DataXmlNode child in item.Childs)
				{
                    string attributeValue;

                    child.Attributes.TryGetValue("condition", out attributeValue);

					string[] element = new string[] { child.XPath, child.Name, child.Value, attributeValue };
					result.Add(element);
				}
			}

			return result;
		}

		public void DispatchReducedRule(Rule rule)
		{
			switch (rule.State)
			{
				#region Item

				case 1://<Item>\n
					{
						inLastNode.Push(0);
						DataXmlNode node = new DataXmlNode(rule.Chain[0].Text, "");
						node.XPath = node.Name;

						if (rule.Chain[0].Text == itemName) itemsList.Add(node);

						xmlNodes.Push(node);
						break;
					}
				#endregion

				#region </[name]>Item

				case 3://</Criteria>
					{
						int count = inLastNode.Pop();
						count++;
						inLastNode.Push(count);
						break;
					}
				#endregion

				#region </Item>

				case 4://</Item>
					{
						int count = inLastNode.Pop();
						count++;
						inLastNode.Push(count);
					}
					break;
				#endregion

				#region [ATTRIBUTE]

				case 5://<Criteria_Name> [ATTRIBUTE]> <DATA> </Criteria> \n
					{
						DataXmlNode node = xmlNodes.Pop();

						// Only the text before the first '=' and between the first and second '='
						// is kept, so a value containing '=' is cut short.
						string[] attributeValue = rule.Chain[1].Text.Split("=".ToCharArray());
						node.Attributes.Add(attributeValue[0], attributeValue[1]);

						xmlNodes.Push(node);
						break;
					}
				#endregion

				#region [ATTRIBUTE] >CONDITION

				case 6://<Item type='part' [ATTRIBUTE]> <condition><NOT_op></condition> <Criteria>  \n   	
					{
						DataXmlNode node = xmlNodes.Pop();

						string[] attributeValue = rule.Chain[0].Text.Split("=".ToCharArray());
						node.Attributes.Add(attributeValue[0], attributeValue[1]);

						xmlNodes.Push(node);						
						break;
					}
				#endregion

				#region <[name]>
				case 8://<Criteria_Name/> \n
					//<DATA>\n									
					{
						DataXmlNode node = xmlNodes.Pop();

						// The third symbol holds the element text. The finished element leaves the
						// stack and joins its parent, or stays as the root when nothing is below
						// it.
						StringBuilder sb = new StringBuilder(rule.Chain[2].Text);
						ByteStuffing(sb);
						node.Value = sb.ToString();

						if (xmlNodes.Count != 0)
						{
							DataXmlNode root = xmlNodes.Pop();
							node.Parent = root;
							root.Childs.Add(node);
							xmlNodes.Push(root);
						}
						else
						{
							node.Parent = null;
							xmlNodes.Push(node);
						}
					}
					break;
				#endregion

				#region <Item>
				case 9://<Item type="part">\n 
					{						
						DataXmlNode node = xmlNodes.Pop();

						node.Value = "";

						string tmpNodeName = node.Name.ToUpper(CultureInfo.CurrentCulture);

						// An OR node is dropped from the stack here without being attached.
						if(tmpNodeName == "OR") break;

						if (xmlNodes.Count != 0)
						{
							DataXmlNode root = xmlNodes.Pop();
							node.Parent = root;
							root.Childs.Add(node);
							xmlNodes.Push(root);
						}
						else
						{
							node.Parent = null;
							xmlNodes.Push(node);
						}
					}
					break;
				#endregion

				#region <[name] condition="eq">
				case 10://<Criteria_Name><condition><eq_op> </condition> \n
					//<DATA> </Criteria>\n								
					{
						DataXmlNode node = xmlNodes.Pop();

						StringBuilder sb = new StringBuilder(rule.Chain[2].Text);
						ByteStuffing(sb);
						node.Value = sb.ToString();

						if (xmlNodes.Count != 0)
						{
							DataXmlNode root = xmlNodes.Pop();
							node.Parent = root;
							root.Childs.Add(node);
							xmlNodes.Push(root);
						}
						else
						{
							node.Parent = null;
							xmlNodes.Push(node);
						}
					}
					break;
				#endregion

				#region NODE
				case 11://<Criteria_Name>\n 
					//<DATA>\n 
					//</Criteria>\n
					{
						DataXmlNode node = xmlNodes.Pop();

						// The parent is popped so the child or its replacement can be added, then
						// pushed back to stay open. With nothing below, the node returns to the
						// stack as the root for Parse.
						if (xmlNodes.Count != 0)
						{
							DataXmlNode root = xmlNodes.Pop();
							node.Parent = root;

							string operationName = node.Name.ToUpper(CultureInfo.CurrentCulture);

							switch (operationName)
							{
								case "OR":
									{
										DataXmlNode tmpNode = ReduceOROperation(node);
										tmpNode.Parent = root;
										root.Childs.Add(tmpNode);
										break;
									}
								case "NOT":
									{
										// Only leaf children move up, and a child without a
										// condition gets a null condition. A condition missing
										// from the table throws from the dictionary lookup, as
										// does a complement that GetOperationName cannot name.
										foreach (DataXmlNode newNode in node.Childs)
										{
											if (newNode.Childs.Count == 0)
											{
												string operation;
												if (newNode.Attributes.TryGetValue("condition", out operation))
												{
													Operation op = AdvancedModeCriteriaConverter.Operations[operation];
													operation = AdvancedModeCriteriaConverter.GetOperationName(~op);
												}
												newNode.Attributes["condition"] = operation;
												newNode.Parent = root;
												root.Childs.Add(newNode);
											}
										}

										break;
									}
								default:
									{
										node.Parent = root;
										root.Childs.Add(node);
									}
									break;
							}

							xmlNodes.Push(root);
						}
						else
						{
							xmlNodes.Push(node);
						}

					}
					break;
					#endregion
			}
		}

		#endregion
	}
}
