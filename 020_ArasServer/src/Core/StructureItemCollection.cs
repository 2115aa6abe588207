using System;
using System.ComponentModel;
namespace Aras.Server.Core
{
	/// <summary>
	/// A custom collection class that returns a DomNode list of nodes.
	/// </summary>
	[Serializable()]
	public class StructureItemCollection
	{
		private StructureItem _owner;
		private int _fixedIndex = -1;

		//constructor
		internal StructureItemCollection(StructureItem owner)
		{
			this._owner = owner;
		}

		public virtual int Add(StructureItem node)
		{
			return AddInternal(node, 0);
		}

		/// <summary>
		/// Each node's slot is computed from FixedIndex plus its array position, so the nodes keep
		/// their given order even though they are added from last to first.
		/// </summary>
		public virtual void AddRange(StructureItem[] nodes)
		{
			if (nodes == null)
			{
				throw new ArgumentNullException("nodes");
			}
			if (nodes.Length == 0)
				return;

			// b/c of the atypical way in which add() works for us, we need to add arrays in reverse order
			_owner.Nodes.FixedIndex = _owner._childCount;
			// Capacity is reserved once up front; AddInternal does not grow the array while
			// FixedIndex is set.
			_owner.EnsureCapacity(nodes.Length);
			for (int i = nodes.Length - 1; i >= 0; i--)
			{
				AddInternal(nodes[i], i);
			}
			_owner.Nodes.FixedIndex = -1;
		}

		internal int AddInternal(StructureItem node, int delta)
		{
			if (node == null)
			{
				throw new ArgumentNullException("node");
			}

			// The parent is assigned before the index; a node added to a second parent is not
			// removed from the first.
			node._parent = _owner;

			int index = _owner.Nodes.FixedIndex;
			if (index != -1)
			{
				// We are using AddRange.  FixedIndex indicates where the beginning
				// of this set of nodes starts.  delta is used to offset the index.
				node._index = index + delta;
			}
			else
			{
				// normal Add
				_owner.EnsureCapacity(1);
				node._index = _owner._childCount;
			}

			_owner._children[node._index] = node;
			_owner._childCount += 1;

			return node.Index;
		}

		internal int FixedIndex
		{
			get
			{
				return _fixedIndex;
			}
			set
			{
				_fixedIndex = value;
			}
		}

		/// <summary>
		/// Returns the number of DomNodes in the collection.
		/// </summary>
		/// <value>The total number of nodes in the collection as an integer.</value>
		[Browsable(false)]
		public int Count
		{
			get
			{
				return _owner._childCount;
			}
		}

		// indexer
		/// <summary>
		/// Returns a reference to the requested DomNode.
		/// </summary>
		/// <value>A StructureItem object that represents the item in the collection.</value>
		/// <exception cref="ArgumentOutOfRangeException">Index is out of bounds.</exception>
		public virtual StructureItem this[int index]
		{
			get
			{
				if (index < 0 || index >= _owner._childCount)
				{
					throw new ArgumentOutOfRangeException("index");
				}
				return _owner._children[index];
			}
		}
	}
}
