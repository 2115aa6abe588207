/*
 * Builds the drawing layout of a form's fields. Each Field item is paired with its Property from
 * the item type's relationships, wrapped in a FieldToDraw and grouped by container name.
 * Containers that do not name a GroupBox field are dissolved into the top-level list, each
 * GroupBox receives its own members, and every list is ordered by sort order and then by input
 * position. GetFields returns the top-level list, which is kept under the empty-string key. The
 * one FieldToDrawCommonInfo instance is passed to every FieldToDraw.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Diagnostics.CodeAnalysis;
using System.Globalization;
using Models.AML.ItemTypes;
using Models.AML.ItemTypes.Custom;

namespace Models.Helpers
{
	public class FieldsToDraw
	{
		/// <summary>
		/// Keyed by field name. The first field with a given name wins, and later fields with that
		/// name are skipped entirely.
		/// </summary>
		private readonly Dictionary<string, FieldToDraw> _fields = new Dictionary<string, FieldToDraw>();
		/// <summary>
		/// Maps a container name to its member fields; the NOCONTAINER key holds the top-level
		/// fields.
		/// </summary>
		private readonly Dictionary<string, List<FieldToDraw>> _containers = new Dictionary<string, List<FieldToDraw>>();
		private const string NOCONTAINER = "";

		[SuppressMessage("Microsoft.Maintainability", "CA1502:AvoidExcessiveComplexity")]
		[SuppressMessage("Microsoft.Naming", "CA1704:IdentifiersShouldBeSpelledCorrectly", MessageId = "Nds")]
		[SuppressMessage("Microsoft.Naming", "CA1704:IdentifiersShouldBeSpelledCorrectly", MessageId = "Nd")]
		[SuppressMessage("Microsoft.Naming", "CA1709:IdentifiersShouldBeCasedCorrectly", MessageId = "Nd")]
		public FieldsToDraw(IEnumerable<Item> fieldNds, ItemType itemTypeNd, string mode, FieldToDrawCommonInfo commonInfo)
		{
			if (fieldNds == null)
				throw new ArgumentNullException("fieldNds");

			if (itemTypeNd == null)
				throw new ArgumentNullException("itemTypeNd");

			_containers[NOCONTAINER] = new List<FieldToDraw>();

			IList<Item> fields = fieldNds as IList<Item> ?? fieldNds.ToList();
			int index = -1;
			foreach (var fieldItem in fields)
			{
				// Incremented for every item, skipped duplicates included, so it records each
				// field's position in the input.
				index++;
				
				// Every item must be a Field; any other type throws InvalidCastException here.
				var fieldNode = (Field)fieldItem;

				Property propertyNode = null;
				var propertyId = fieldNode.PropertyTypeId;
				// The property is matched by Id among the item type's Property relationships; if
				// nothing matches, propertyNode stays null.
				if (!propertyId.IsNull)
					propertyNode = itemTypeNd.Relationships.Items.FirstOrDefault(item => item.Type == AML.Enums.ItemNodeType.Property && item.Id == propertyId.Value) as Property;

				var fieldName = fieldNode.Name;
				var fieldType = fieldNode.FieldType;
				// A missing SortOrder means 10; a non-numeric one makes int.Parse throw
				// FormatException.
				var fieldOrder = 10;
				if (!string.IsNullOrEmpty(fieldNode.SortOrder))
					fieldOrder = int.Parse(fieldNode.SortOrder, CultureInfo.InvariantCulture);
				string containerName = string.IsNullOrEmpty(fieldNode.Container.Value) ? string.Empty : fieldNode.Container.Value;

				if (!_fields.ContainsKey(fieldName))
				{
					// A field that names itself as its container goes to the top level, so it
					// cannot contain itself.
					if (containerName == fieldName)
						containerName = NOCONTAINER;

					if (containerName != null && !_containers.ContainsKey(containerName))
						_containers[containerName] = new List<FieldToDraw>();

					// Unmatched fields get a fresh Property flagged IsNull. A matched one is the
					// item type's own object, and its IsNull is set to false in place.
					if (propertyNode == null)
						propertyNode = new Property { IsNull = true };
					else propertyNode.IsNull = false;

					var newField = new FieldToDraw(fieldType, fieldOrder, index, fieldNode, itemTypeNd, propertyNode, mode, commonInfo);
					_fields.Add(fieldName, newField);

					if(containerName != null)
						_containers[containerName].Add(newField);
				}
			}

			// Picks every named container that is not a GroupBox field. For example, fields a and
			// b in container g are picked when g is a Text field or no field at all. ToList is
			// needed because the loop below removes entries from _containers.
			var forRemoving = _containers.Where(item => !string.IsNullOrEmpty(item.Key) && (!_fields.ContainsKey(item.Key) || _fields[item.Key].FieldType != AML.Enums.FieldType.GroupBox)).ToList(); //kinda remove trash

			foreach (var item in forRemoving)
			{
				var value = _containers[item.Key];
				// Members of a dissolved container are appended after the top-level fields already
				// there; the sort below restores the order.
				_containers[NOCONTAINER].AddRange(value);
				_containers.Remove(item.Key);
			}

			foreach (var item in _containers)
			{
				if (item.Key != null)
				{
					if (_fields.ContainsKey(item.Key))
					{
						var fieldToDraw = _fields[item.Key];
						// The GroupBox gets a separate copy ordered by FieldOrder. OrderBy is
						// stable, so ties keep insertion order, which is input order.
						fieldToDraw.SetContainedFields(_containers[item.Key].OrderBy(field => field.FieldOrder).ToList());
					}
					// Sorted in place by FieldOrder, then by input index. For example, order 20 at
					// index 0 and order 10 at index 1 put index 1 first.
					_containers[item.Key].Sort(delegate(FieldToDraw a, FieldToDraw b) { return (a.FieldOrder != b.FieldOrder) ? a.FieldOrder - b.FieldOrder : a.FieldNativeIndex - b.FieldNativeIndex; });
				}
			}
		}

		[SuppressMessage("Microsoft.Design", "CA1024:UsePropertiesWhereAppropriate")]
		[SuppressMessage("Microsoft.Design", "CA1002:DoNotExposeGenericLists")]
		public List<FieldToDraw> GetFields()
		{
			if (!_containers.ContainsKey(NOCONTAINER))
				return null;
			// Returns the stored list itself, so changes the caller makes show up in this object.
			return _containers[NOCONTAINER];
		}
	}

	/// <summary>
	/// Data handed unchanged to each FieldToDraw that FieldsToDraw creates; all of them share the
	/// same instance.
	/// </summary>
	public class FieldToDrawCommonInfo
	{
		[SuppressMessage("Microsoft.Design", "CA1051:DoNotDeclareVisibleInstanceFields")]
		public List<Language> AllLanguages;
		[SuppressMessage("Microsoft.Design", "CA1051:DoNotDeclareVisibleInstanceFields")]
		public JSInfo JSInfo;
		[SuppressMessage("Microsoft.Design", "CA1051:DoNotDeclareVisibleInstanceFields")]
		public Dictionary<string, Property> ForeignInfo;
		[SuppressMessage("Microsoft.Design", "CA1051:DoNotDeclareVisibleInstanceFields")]
		[SuppressMessage("Microsoft.Design", "CA1002:DoNotExposeGenericLists")]
		public List<Item> ListInfo;
		[SuppressMessage("Microsoft.Design", "CA1051:DoNotDeclareVisibleInstanceFields")]
		[SuppressMessage("Microsoft.Design", "CA1002:DoNotExposeGenericLists")]
		public List<Item> FilterListInfo;
		[SuppressMessage("Microsoft.Design", "CA1051:DoNotDeclareVisibleInstanceFields")]
		public Dictionary<string, string> ResourceInfo;
	}
}
