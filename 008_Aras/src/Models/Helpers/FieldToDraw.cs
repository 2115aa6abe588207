/*
 * Holds everything needed to draw one form field: its type, order, native index, field and
 * property nodes, item type, mode and shared common info. The constructor sets all of these. Child
 * fields and GroupBoxOrientation are left unset and are assigned afterwards, so FieldToDraw
 * entries can nest into a tree through Fields.
 */
using System.Diagnostics.CodeAnalysis;
using System.Collections.Generic;
using Models.AML.Enums;
using Models.AML.ItemTypes;

namespace Models.Helpers
{
	public class FieldToDraw
	{
		[SuppressMessage("Microsoft.Design", "CA1051:DoNotDeclareVisibleInstanceFields")]
		public FieldType FieldType;
		[SuppressMessage("Microsoft.Design", "CA1051:DoNotDeclareVisibleInstanceFields")]
		public int FieldOrder;
		[SuppressMessage("Microsoft.Design", "CA1051:DoNotDeclareVisibleInstanceFields")]
		public int FieldNativeIndex;
		[SuppressMessage("Microsoft.Design", "CA1051:DoNotDeclareVisibleInstanceFields")]
		public Field FieldNode;
		[SuppressMessage("Microsoft.Design", "CA1051:DoNotDeclareVisibleInstanceFields")]
		public ItemType ItemType;
		[SuppressMessage("Microsoft.Design", "CA1051:DoNotDeclareVisibleInstanceFields")]
		public Property PropertyNode;
		[SuppressMessage("Microsoft.Design", "CA1051:DoNotDeclareVisibleInstanceFields")]
		public string Mode;
		[SuppressMessage("Microsoft.Design", "CA1051:DoNotDeclareVisibleInstanceFields")]
		[SuppressMessage("Microsoft.Design", "CA1002:DoNotExposeGenericLists")]
		public List<FieldToDraw> Fields;
		[SuppressMessage("Microsoft.Design", "CA1051:DoNotDeclareVisibleInstanceFields")]
		public string GroupBoxOrientation;
		[SuppressMessage("Microsoft.Design", "CA1051:DoNotDeclareVisibleInstanceFields")]
		public FieldToDrawCommonInfo CommonInfo;

		[SuppressMessage("Microsoft.Naming", "CA1709:IdentifiersShouldBeCasedCorrectly", MessageId = "Nd")]
		[SuppressMessage("Microsoft.Naming", "CA1704:IdentifiersShouldBeSpelledCorrectly", MessageId = "Nd")]
		public FieldToDraw(
			FieldType fieldType, 
			int fieldOrder, 
			int fieldNativeIndex, 
			Field fieldNd,
			ItemType itemType, 
			Property property, 
			string mode, 
			FieldToDrawCommonInfo commonInfo)
		{
			FieldType = fieldType;
			FieldOrder = fieldOrder;
			FieldNativeIndex = fieldNativeIndex;
			FieldNode = fieldNd;
			ItemType = itemType;
			PropertyNode = property;
			Mode = mode;
			CommonInfo = commonInfo;
		}

		[SuppressMessage("Microsoft.Design", "CA1002:DoNotExposeGenericLists")]
		public void SetContainedFields(List<FieldToDraw> fields)
		{
			// Stores the caller's list reference, so later changes the caller makes to that list
			// are visible through Fields.
			Fields = fields;
		}
	}
}
