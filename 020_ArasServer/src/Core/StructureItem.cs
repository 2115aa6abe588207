/*
 * Builds a tree of items and serializes it to XML, either through the XmlSerializer attributes or
 * by hand in ToString. Each item keeps its children in the internal _children array, and
 * _childCount gives how many slots are in use. StructureItemCollection writes into that array and
 * sets each child's _parent and _index, and NextNode and PrevNode use those two fields to walk
 * between siblings. CompareTo with withChildItems matches the children of two trees by
 * relationship type, id and config id, then sets each node's TextColor to one of three static
 * colors. Those colors are shared, so changing one affects every tree in the process.
 */
using System;
using System.Collections.Generic;
using System.Security;
using System.Text;
using System.Xml;
using System.Xml.Serialization;

namespace Aras.Server.Core
{
	[Serializable()]
	[XmlRoot("Item")]
	public class StructureItem
	{
		private string _id;
		private string _icon;
		private string _major_rev;
		private string _config_id;
		private string _source_id;
		private string _generation;
		private string _keyed_name;
		private string _text_color;
		private string _type;
		private string _item_type_label;
		private string _rel_type_name;
		private bool _loaded = false;
		private StructureItemCollection _nodes = null;
		/// <summary>
		/// The backing array can be longer than needed. Only the first _childCount slots hold
		/// children, and StructureItemCollection.AddInternal fills them.
		/// </summary>
		internal StructureItem[] _children = null;
		internal int _childCount = 0;
		/// <summary>
		/// Holds this node's position in its parent's _children array, set when the node is added.
		/// NextNode and PrevNode are correct only while this matches the real slot.
		/// </summary>
		internal int _index = 0;
		internal StructureItem _parent = null;

		/// <summary>
		/// These colors are static, so a change through ColorsEqual, ColorsDifferent or
		/// ColorsDifferentRevisions applies to every item that CompareTo colors afterwards.
		/// </summary>
		private static string _colorsEqual = "";
		private static string _colorsDifferent = "#0000FF";
		private static string _colorsDifferentRevisions = "#FF0000";

		// Constructor.
		public StructureItem()
		{
		}

		public StructureItem(InnovatorDataSet rs)
		{
			// A null or exhausted data set leaves every field unset, the same as the parameterless
			// constructor.
			if (rs == null || rs.Eof) return;

			// Only these five columns are read. Type, icon, label, relationship name and source id
			// have to be set afterwards through the properties.
			_id = Convert.ToString(rs["id", ""]);
			_major_rev = Convert.ToString(rs["major_rev", ""]);
			_config_id = Convert.ToString(rs["config_id", ""]);
			_generation = Convert.ToString(rs["generation", ""]);
			_keyed_name = Convert.ToString(rs["keyed_name", ""]);
		}

		[System.Xml.Serialization.XmlIgnore]
		public int Index
		{
			get
			{
				return _index;
			}
		}

		[XmlArrayItem("Item", Type = typeof(StructureItem), IsNullable = false)]
		[XmlArray("relatedItems")]
		public StructureItemCollection Nodes
		{
			get
			{
				// The collection is created on first access. It stores nothing itself and writes
				// straight into this item's _children and _childCount.
				if (_nodes == null) _nodes = new StructureItemCollection(this);
				return _nodes;
			}
		}

		[XmlIgnore]
		public StructureItem FirstNode
		{
			get
			{
				// After EnsureCapacity, _children can exist with only empty slots, so emptiness is
				// decided by the count and not by the array.
				if (_childCount == 0) return null;
				return _children[0];
			}
		}

		[XmlIgnore]
		public StructureItem LastNode
		{
			get
			{
				if (_childCount == 0) return null;
				return _children[_childCount - 1];
			}
		}

		[XmlIgnore]
		public StructureItem NextNode
		{
			get
			{
				// Precondition: the node must have a parent, because Parent is read without a null
				// check. The next sibling is found through this node's _index.
				return Index + 1 < Parent.Nodes.Count ? Parent.Nodes[Index + 1] : null;
			}
		}

		[XmlIgnore]
		public StructureItem PrevNode
		{
			get
			{
				var index = Index;
				// The first child, at index 0, gets null. Like NextNode, this needs a parent.
				return index > 0 && index <= Parent.Nodes.Count ? Parent.Nodes[index - 1] : null;
			}
		}

		[XmlIgnore]
		public StructureItem Parent
		{
			get
			{
				return _parent;
			}
		}

		[XmlAttribute()]
		public virtual string Id
		{
			get
			{
				return _id;
			}
			set
			{
				_id = value;
			}
		}

		[XmlAttribute()]
		public virtual bool Loaded
		{
			get
			{
				return _loaded;
			}
			set
			{
				_loaded = value;
			}
		}

		[XmlIgnore()]
		public virtual string ConfigId
		{
			get
			{
				return _config_id;
			}
			set
			{
				_config_id = value;
			}
		}

		[XmlIgnore()]
		public virtual string SourceId
		{
			get
			{
				return _source_id;
			}
			set
			{
				_source_id = value;
			}
		}

		[XmlIgnore()]
		public virtual string Generation
		{
			get
			{
				return _generation;
			}
			set
			{
				_generation = value;
			}
		}

		[XmlAttribute()]
		public virtual string KeyedName
		{
			get
			{
				// Builds a display string rather than returning the stored value. Example: label
				// 'Part', keyed name 'P-1', major rev 'A' and generation '3' give 'Part - P-1 -
				// A.3'. The label takes precedence over the type name when it is set.
				var name = "";

				if (!String.IsNullOrEmpty(ItemTypeLabel))
				{
					name += ItemTypeLabel;
				}
				else
				{
					name += ItemTypeName;
				}

				name += " - " + _keyed_name;

				if (!String.IsNullOrEmpty(MajorRev))
					name += " - " + MajorRev;
				// Generation is appended even when MajorRev is empty; with generation '3' and no
				// revision the result is 'Part - P-1.3'.
				if (!String.IsNullOrEmpty(Generation))
					name += "." + Generation;
				// XML special characters are escaped so that ToString can put the value straight
				// into an attribute. The setter stores the raw text, so a value read here and set
				// back gets escaped a second time.
				return SecurityElement.Escape(name);
			}
			set
			{
				this._keyed_name = value;
			}
		}

		[XmlIgnore()]
		public virtual string MajorRev
		{
			get
			{
				return _major_rev;
			}
			set
			{
				_major_rev = value;
			}
		}

		[XmlAttribute()]
		public virtual string Icon
		{
			get
			{
				return _icon;
			}
			set
			{
				_icon = value;
			}
		}

		[XmlAttribute()]
		public virtual string TextColor
		{
			get
			{
				return _text_color;
			}
			set
			{
				_text_color = value;
				// Only the ColorsDifferent value spreads to children. Each child's setter runs
				// this same loop, so the color reaches every level of the subtree. Any other color
				// stays on this node alone.
				if (String.Compare(value, ColorsDifferent, StringComparison.Ordinal) == 0)
				{
					StructureItem node = this.FirstNode;
					while (node != null)
					{
						node.TextColor = value;
						node = node.NextNode;
					}
				}
			}
		}

		[XmlIgnore()]
		public virtual string ItemTypeLabel
		{
			get
			{
				return _item_type_label;
			}
			set
			{
				_item_type_label = value;
			}
		}

		/// <summary>
		/// Physical typename of item.
		/// </summary>
		/// <returns></returns>
		[XmlAttribute("type")]
		public virtual string ItemTypeName
		{
			get
			{
				return _type;
			}
			set
			{
				_type = value;
			}
		}

		[XmlIgnore()]
		public virtual string RelationshipTypeName
		{
			get
			{
				return _rel_type_name;
			}
			set
			{
				_rel_type_name = value;
			}
		}

		public static string ColorsEqual
		{
			get
			{
				return _colorsEqual;
			}
			set
			{
				_colorsEqual = value;
			}
		}

		public static string ColorsDifferent
		{
			get
			{
				return _colorsDifferent;
			}
			set
			{
				_colorsDifferent = value;
			}
		}

		public static string ColorsDifferentRevisions
		{
			get
			{
				return _colorsDifferentRevisions;
			}
			set
			{
				_colorsDifferentRevisions = value;
			}

		}

		/// <summary>
		/// Gets a count of the nodes in this subtree
		/// </summary>
		/// <param name="includeSubtrees">Include child items in the count.</param>
		/// <returns>The number of nodes in this subtree.</returns>
		public int GetItemCount(System.Boolean includeSubtrees)
		{
			// Example: a node with 2 children, one of which has 3 children, returns 2 without
			// subtrees and 5 with them.
			int count = _childCount;
			if (includeSubtrees)
			{
				int i = 0;
				for (i = 0; i <= _childCount - 1; i++)
				{
					count += _children[i].GetItemCount(true);
				}
			}
			return count;
		}

		/// <summary>
		/// Makes room for num more children. The first allocation holds at least 4. Later, when one
		/// more item does not fit, the array doubles; when several do not fit, it grows to exactly
		/// _childCount + num. Example: 4 of 4 used plus 1 gives length 8; 4 used plus 3 gives 7.
		/// </summary>
		internal void EnsureCapacity(int num)
		{
			int capacity = num;
			if (capacity < 4)
				capacity = 4;

			if (_children == null)
			{
				_children = new StructureItem[capacity];
			}
			else if ((_childCount + num) > _children.Length)
			{
				int newCount = _childCount + num;
				if (num == 1)
					newCount = _childCount * 2;

				StructureItem[] newChildren = new StructureItem[newCount];
				Array.Copy(_children, 0, newChildren, 0, _childCount);
				_children = newChildren;
			}
		}

		/// <summary>
		/// Generates a deep copy of the StructureItem object, including its children. Return type is <see cref="System.Object"/>.
		/// </summary>
		public virtual object Clone()
		{
			StructureItem si = new StructureItem();
			// Raw fields are copied rather than properties, so the copy gets the unformatted keyed
			// name. The new item has no parent.
			si._id = _id;
			si._config_id = _config_id;
			si._generation = _generation;
			si._item_type_label = _item_type_label;
			si._keyed_name = _keyed_name;
			si._loaded = _loaded;
			si._major_rev = _major_rev;
			si._icon = _icon;
			si._rel_type_name = _rel_type_name;
			si._text_color = _text_color;
			si._type = _type;

			if (_childCount > 0)
			{
				// The array is sized to the exact child count, so the Add calls below fill it
				// without reallocating. Each child is cloned recursively and gets its own _parent
				// and _index.
				si._children = new StructureItem[_childCount];

				int i = 0;
				for (i = 0; i <= _childCount - 1; i++)
				{
					si.Nodes.Add((StructureItem)_children[i].Clone());
				}
			}
			return si;
		}

		/// <summary>
		/// Equivalency comparer. Note: this is NOT a sort/ordering method. Result values: 1 = Equal, 0 = Equal Items, same config, different ID, -1 = Not same item.
		/// </summary>
		public virtual int CompareTo(StructureItem other)
		{
			// Relationship type is checked first, so items of different relationship types give -1
			// even when their ids are equal. All three comparisons ignore case.
			if (other == null) throw new ArgumentNullException("other");

			int result = -1;
			if (String.Equals(RelationshipTypeName, other.RelationshipTypeName, StringComparison.OrdinalIgnoreCase))
			{
				if (String.Equals(this.Id, other.Id, StringComparison.OrdinalIgnoreCase))
				{
					result = 1;
				}
				else if (String.Equals(this.ConfigId, other.ConfigId, StringComparison.OrdinalIgnoreCase))
				{
					result = 0;
				}
			}
			return result;
		}

		public virtual void CompareTo(StructureItem other, bool withChildItems)
		{
			if (other == null) throw new ArgumentNullException("other");
			// If the roots themselves are identical, nothing is colored; otherwise the children of
			// this item are matched against the children of other that are not yet claimed.
			if (CompareTo(other) == 1) return;

			// Holds the positions of other's children that are already claimed by a match, so
			// later scans skip them.
			List<int> equalNodesIndexes = new List<int>();

			int otherCount = other.GetItemCount(false);
			StructureItem item = this.FirstNode;
			StructureItem otherItem = null;
			while (item != null)
			{
				int i = 0;
				StructureItem itemRev = null;
				otherItem = other.FirstNode;
				for (i = 0; i <= otherCount - 1; i++)
				{
					if (equalNodesIndexes.Contains(i))
					{
						// A claimed position still moves otherItem forward, which keeps it in step
						// with i.
						otherItem = otherItem.NextNode;
						continue;
					}

					int compareResult = item.CompareTo(otherItem);

					// An exact match colors both sides ColorsEqual, claims the position and ends
					// the scan for this item.
					if ((compareResult == 1))
					{
						item.TextColor = ColorsEqual;
						otherItem.TextColor = ColorsEqual;
						equalNodesIndexes.Add(i);
						break;
					}
					// The first same-config match (result 0) is kept as itemRev. Both sides are
					// colored ColorsDifferentRevisions and their children are compared
					// recursively, while the scan carries on over the remaining children of other.
					if (compareResult == 0 && itemRev == null)
					{
						itemRev = otherItem;
					}
					if (itemRev != null)
					{
						item.TextColor = ColorsDifferentRevisions;
						itemRev.TextColor = ColorsDifferentRevisions;
						item.CompareTo(itemRev, true);
						equalNodesIndexes.Add(itemRev.Index);
					}
					otherItem = otherItem.NextNode;
				}

				// i reaches otherCount only when the scan ended without a break. An item with
				// neither an exact nor a revision match becomes ColorsDifferent, and through
				// TextColor so does its whole subtree.
				if (i == otherCount && itemRev == null)
				{
					item.TextColor = ColorsDifferent;
				}
				item = item.NextNode;
			}


			// In a second pass, every child of other that was never claimed becomes
			// ColorsDifferent, so nodes found on only one side are marked in both trees.
			otherItem = other.FirstNode;
			for (int i = 0; i <= otherCount - 1; i++)
			{
				if (!equalNodesIndexes.Contains(i))
				{
					otherItem.TextColor = ColorsDifferent;
				}

				otherItem = otherItem.NextNode;
			}
		}

		/// <summary>
		/// Returns the item XML without prettyprinting.
		/// </summary>
		public virtual string ToString()
		{
			return ToString(false);
		}

		/// <summary>
		/// Returns the item XML without prettyprinting. Can optionally ignore sub-relationships if includeSubtreess == false.
		/// </summary>
		/// <param name="includeSubtrees">Include programatically added subtrees.</param>
		public virtual string ToString(bool includeSubtrees)
		{
			// The XML is built by hand with single-quoted attributes. KeyedName arrives already
			// escaped; every other value is appended exactly as stored.
			StringBuilder xml = new StringBuilder();

			xml.Append("<Item type='");
			xml.Append(ItemTypeName);
			xml.Append("'");

			xml.Append(" id='");
			xml.Append(Id);
			xml.Append("'");

			// textColor and icon are written only when non-empty, while type, id and keyed_name
			// are always written, even when empty.
			if (!String.IsNullOrEmpty(TextColor))
			{
				xml.Append(" textColor='");
				xml.Append(TextColor);
				xml.Append("'");
			}

			if (!String.IsNullOrEmpty(Icon))
			{
				xml.Append(" icon='");
				xml.Append(Icon);
				xml.Append("'");
			}

			xml.Append(" keyed_name='");
			xml.Append(KeyedName);
			xml.Append("'");

			if (Loaded)
			{
				xml.Append(" loaded='1'");
			}
			xml.Append(">");

			// Children are written recursively inside relatedItems, the same name the XmlArray
			// attribute gives Nodes. The wrapper is left out when there are no children.
			if (includeSubtrees)
			{
				StructureItem item = this.FirstNode;
				if (item != null)
				{
					xml.Append("<relatedItems>");
					while (item != null)
					{
						xml.Append(item.ToString(true));
						item = item.NextNode;
					}
					xml.Append("</relatedItems>");
				}
			}
			xml.Append("</Item>");
			return xml.ToString();
		}

		#region Deprecated

		[Obsolete("Obsolete starting from 9.2. This constructor will be removed from future Versions. Use another constructor New(ByVal rs As InnovatorDataSet)", false)]
		[System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Usage", "CA1801:ReviewUnusedParameters", MessageId = "id")]
		public StructureItem(string id, InnovatorDataSet rs) : this(rs) { }

		[Obsolete("Obsolete starting from 9.2. Use StructureItem.First instead.", false)]
		public StructureItem i_child
		{
			get
			{
				return FirstNode;
			}
		}

		[Obsolete("Obsolete starting from 9.2. Use NextNode instead.", false)]
		public StructureItem i_next
		{
			get
			{
				return NextNode;
			}
		}

		[Obsolete("Obsolete starting from 9.2. Use PrevNode instead.", false)]
		public StructureItem i_prev
		{
			get
			{
				return PrevNode;
			}
		}

		[Obsolete("Obsolete starting from 9.2. Use Parent instead.", false)]
		public StructureItem i_parent
		{
			get
			{
				return Parent;
			}
		}

		[Obsolete("Obsolete starting from 9.2. Use LastNode instead.", false)]
		public StructureItem i_last_child
		{
			get
			{
				return LastNode;
			}
		}

		[Obsolete("Obsolete starting from 9.2. Use StructureItem properties (StructureItem.Id, StructureItem.Type, etc.) instead.", false)]
		public string this[string key]
		{
			get
			{
				switch (key)
				{
					case "id":
						return _id;
					case "type":
						return _type;
					case "generation":
						return _generation;
					case "text_color":
						return _text_color;
					case "relTypeName":
						return _rel_type_name;
					case "itLabel":
						return _item_type_label;
					case "open_icon":
						return _icon;
					case "config_id":
						return _config_id;
					case "major_rev":
						return _major_rev;
					case "keyed_name":
						return KeyedName;
				}
				return null;
			}
			set
			{
				switch (key)
				{
					case "id":
						_id = value;
						break;
					case "type":
						_type = value;
						break;
					case "generation":
						_generation = value;
						break;
					// Writing the field directly skips the TextColor setter, so ColorsDifferent
					// set this way does not spread to children.
					case "text_color":
						_text_color = value;
						break;
					case "relTypeName":
						_rel_type_name = value;
						break;
					case "itLabel":
						_item_type_label = value;
						break;
					case "open_icon":
						_icon = value;
						break;
					case "config_id":
						_config_id = value;
						break;
					case "major_rev":
						_major_rev = value;
						break;
					case "keyed_name":
						this.KeyedName = value;
						break;
				}

			}
		}

		[Obsolete("Obsolete starting from 9.2. Use Add(node) instead.", false)]
		public virtual StructureItem AddChildItem(StructureItem node)
		{
			// Returns the node it was given, not the index that Nodes.Add returns.
			Nodes.Add(node);
			return node;
		}

		[XmlAttribute()]
		[Obsolete("Obsolete starting from 9.3 SP5. Use TextColor instead.", false)]
		public virtual string Text_color
		{
			get
			{
				return TextColor;
			}
			set
			{
				TextColor = value;
			}
		}

		[XmlIgnore()]
		[Obsolete("Obsolete starting from 9.3 SP5. Use SourceId instead.", false)]
		public virtual string Source_id
		{
			get
			{
				return SourceId;
			}
			set
			{
				SourceId = value;
			}
		}

		[Obsolete("Obsolete starting from 9.3 SP5. Use ConfigId instead.", false), XmlIgnore()]
		public virtual string Config_id
		{
			get
			{
				return ConfigId;
			}
			set
			{
				ConfigId = value;
			}
		}

		[XmlAttribute()]
		[Obsolete("Obsolete starting from 9.3 SP5. Use KeyedName instead.", false)]
		public virtual string Keyed_name
		{
			get
			{
				return KeyedName;
			}
			set
			{
				KeyedName = value;
			}
		}

		[Obsolete("Obsolete starting from 9.3 SP5. Use MajorRev instead.", false)]
		[XmlIgnore()]
		public virtual string Major_rev
		{
			get
			{
				return MajorRev;
			}
			set
			{
				MajorRev = value;
			}
		}

		#endregion
	}
}
