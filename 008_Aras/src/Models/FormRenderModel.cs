/*
 * Holds data only: each property has a plain getter and setter and none is given a starting value,
 * so every one, the lists and dictionaries included, is null until set.
 */
using System.Collections.Generic;
using Models.AML.ItemTypes;
using Models.AML.ItemTypes.Custom;

namespace Models
{
	/// <summary>
	/// What the FormInstance view draws: the posted values, parsed.
	/// </summary>
	public class FormRenderModel
	{
		public Form FormInfo { get; set; }
		public List<Language> AllLanguages { get; set; }
		public ItemType ItemTypeInfo { get; set; }
		public List<Item> ListInfo { get; set; }
		public List<Item> FilterListInfo { get; set; }
		public Dictionary<string, Property> ForeignInfo { get; set; }
		public Dictionary<string, string> ResourceInfo { get; set; }
		public JSInfo JSInfo { get; set; }
	}
}
