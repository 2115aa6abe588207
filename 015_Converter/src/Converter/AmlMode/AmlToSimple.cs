/*
 * Builds the same DataXmlNode tree from grammar reductions as the advanced reader, but flattens it
 * into rows where OR and AND groups become a single value expression. OR children join into one
 * value with '|', and AND children with the same name and condition join with '&'. Either result
 * is wrapped in parentheses when the group does not sit directly under an Item. Parse pops the
 * finished root, so it is called once after the last reduction.
 */
using System;
using System.Collections.Generic;
using System.Text;
using Aras.Client.Controls;
using System.Globalization;
using Converter.AdvancedMode;

namespace Converter.AmlMode
{
	internal class AmlToSimple : IOnReduceDispatcher
	{
		private Stack<int> inLastNode = new Stack<int>();
		private Stack<DataXmlNode> xmlNodes = new Stack<DataXmlNode>();
		private static string itemName = "Item";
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
		/// Escapes backslash first and '|' second, so a\b becomes a\\\\b and x|y becomes x\\|y.
		/// This keeps '|' free as the OR separator; '&amp;' is not escaped.
		/// </summary>
		private static void ByteStuffing(StringBuilder data)
		{
			data.Replace(@"\", @"\\\\");
			data.Replace(@"|", @"\\|");
		}

		/// <summary>
		/// Groups the AND children by name and condition, treating a missing condition as empty,
		/// and joins each group's values with '&amp;' in child order. When the parent is not an
		/// Item, children name=a, name=b and state=c give nodes name (a&amp;b) and state (c);
		/// directly under an Item they stay a&amp;b and c.
		/// </summary>
		private static List<DataXmlNode> ReduceANDOperation(DataXmlNode node)
		{
			Dictionary<string, DataXmlNode> result = new Dictionary<string, DataXmlNode>();
			string attr;
			string key;
			DataXmlNode reducedNode;
			DataXmlNode tmpNode;
			List<DataXmlNode> reducedNodes;

			foreach (DataXmlNode item in node.Childs)
			{
				item.Attributes.TryGetValue("condition", out attr);
				key = string.Format(CultureInfo.CurrentCulture, "{0};{1}", item.Name, (string.IsNullOrEmpty(attr) ? "" : attr));
							
				
				if (result.TryGetValue(key, out reducedNode))
				{
					reducedNode.Value = string.Format(CultureInfo.CurrentCulture, "{0}&{1}", reducedNode.Value, item.Value);
				}
				else
				{
					tmpNode = new DataXmlNode("", "");
					tmpNode.XPath = item.Name;
					tmpNode.Name = item.Name;					
					tmpNode.Attributes["condition"] = attr;
					tmpNode.Value = item.Value;
					result.Add(key, tmpNode);
				}
			}
			
			reducedNodes = new List<DataXmlNode>();
			foreach (KeyValuePair<string, DataXmlNode> item in result)
			{
				tmpNode = item.Value;
				// Reads the AND node's parent, which the caller sets before reducing.
				if (node.Parent.Name != itemName)
					tmpNode.Value = string.Format(CultureInfo.CurrentCulture, "({0})", item.Value.Value);
				
				reducedNodes.Add(tmpNode);
			}
			return reducedNodes;
		}

		/// <summary>
		/// Collapses an OR group into one node that carries the last child's name and every child's
		/// attributes. The values are joined by '|' and bracketed when the parent is not an Item,
		/// for example (a|b).
		/// </summary>
		private static DataXmlNode ReduceOROperation(DataXmlNode node)
		{
			DataXmlNode item = new DataXmlNode("", "");
			StringBuilder value = new StringBuilder();
			List<string> keys = new List<string>();

			if(node.Parent.Name != itemName)
				value.Append("(");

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
			if (node.Parent.Name != itemName)
				value.Append(")");

			item.Value = value.ToString();

			return item;
		}

		/// <summary>
		/// Emits one row per direct child of each recorded Item: XPath, name, value and condition,
		/// with the condition null when absent.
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

						// Splitting on '=' keeps only the first two pieces, so a value containing
						// '=' is truncated.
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

						// The element text is the third symbol; it is escaped, and the finished
						// element is attached to the open parent.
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

						// OR and AND nodes are popped here and not attached; other elements hang
						// under the node below or remain as the root.
						if(tmpNodeName == "OR" || tmpNodeName == "AND") break;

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

						if (xmlNodes.Count != 0)
						{
							DataXmlNode root = xmlNodes.Pop();
							// Set before the switch because both reduce methods read
							// node.Parent.Name; without it they would dereference null.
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
								case "AND":
									{
										// One node per distinct name and condition pair replaces
										// the AND element under its parent.
										List<DataXmlNode> tmpNodes = ReduceANDOperation(node);

										foreach (DataXmlNode tmpNode in tmpNodes)
										{
											tmpNode.Parent = root;
											root.Childs.Add(tmpNode);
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
							// With no parent left, the node returns to the stack as the root that
							// Parse pops.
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
