/*
 * Serialization model for a form item: versioning and state flags, creator and modifier
 * references, dates, stylesheet and dimensions. There is no constructor, so reference fields stay
 * null when their element is absent.
 */
using System;
using System.CodeDom.Compiler;
using System.Diagnostics.CodeAnalysis;
using System.Xml.Serialization;
using Models.AML.Fields;

namespace Models.AML.ItemTypes
{
	[System.SerializableAttribute()]
	[System.Xml.Serialization.XmlRootAttribute("Item")]
	public class Form : Item
	{
		[XmlElement("category_form")]
		public bool CategoryForm { get; set; }
		
		/// <summary>
		/// ConfigId references another Form, so a nested Item element is read as a Form.
		/// </summary>
		[XmlElement("config_id")]
		public ItemField<Form> ConfigId { get; set; }
		
		[XmlElement("created_by_id")]
		public ItemField<Item> CreatedById { get; set; }
		
		/// <summary>
		/// DateTime elements must hold xsd:dateTime text, and anything else fails deserialization;
		/// an unset date serializes as DateTime.MinValue.
		/// </summary>
		[XmlElement("created_on")]
		public DateTime CreatedOn { get; set; }
		
		[XmlElement("current_state")]
		public ItemField<Item> CurrentState { get; set; }
		
		[XmlElement("description")]
		public string Description { get; set; }
		
		[XmlElement("generation")]
		public string Generation { get; set; }
		
		/// <summary>
		/// Height and Width are plain strings here, unlike Field's nullable ones.
		/// </summary>
		[XmlElement("height")]
		public string Height { get; set; }
		
		[XmlElement("is_current")]
		public bool IsCurrent { get; set; }

		[XmlElement("is_released")]
		public bool IsReleased { get; set; }
		
		[XmlElement("major_rev")]
		public string MajorRev { get; set; }
		
		[XmlElement("modified_by_id")]
		public ItemField<Item> ModifiedById { get; set; }
		
		[XmlElement("modified_on")]
		public DateTime ModifiedOn { get; set; }
		
		[XmlElement("new_version")]
		public string NewVersion { get; set; }
		
		[XmlElement("not_lockable")]
		public string NotLockable { get; set; }
		
		[XmlElement("permission_id")]
		public ItemField<Item> PermissionId { get; set; }
		
		[XmlElement("state")]
		public string State { get; set; }
		
		[XmlElement("stylesheet")]
		public string StyleSheet { get; set; }
		
		[XmlElement("width")]
		public string Width { get; set; }
	}
}
