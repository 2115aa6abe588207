/*
 * Serialization model for a form field item: its type, label and legend, position and size, fonts,
 * colors, tab behavior and list settings. Most layout values are nullable text fields, while
 * fonts, label position, sort order and display length unit are plain strings and several flags
 * are bools.
 */
using System.CodeDom.Compiler;
using System.Diagnostics.CodeAnalysis;
using System.Xml.Serialization;
using Models.AML.Enums;
using Models.AML.Fields;

namespace Models.AML.ItemTypes
{
	[System.SerializableAttribute()]
	[System.Xml.Serialization.XmlRootAttribute("Item")]
	public class Field : Item
	{
        /// <summary>
        /// Presets every nullable and localizable field as null. A Field built in code then
        /// serializes with is_null="true" elements, and a deserialized Field keeps that null state
        /// for any element the XML omits instead of holding a null reference.
        /// </summary>
        public Field ()
        {
            Label = new LocalizeField() { IsNull = true };
            Legend = new LocalizeField() { IsNull = true };

            BGColor = new NullableField() { IsNull = true };
            BorderWidth = new NullableField() { IsNull = true };
            ClipOverflow = new NullableField() { IsNull = true };
            ClipRectangle = new NullableField() { IsNull = true };
            Container = new NullableField() { IsNull = true };
            DefaultValue = new NullableField() { IsNull = true };
            DisplayLength = new NullableField() { IsNull = true };
            Height = new NullableField() { IsNull = true };
            HtmlCode = new NullableField() { IsNull = true };
            ListBoxSize = new NullableField() { IsNull = true };
            Orientation = new NullableField() { IsNull = true };
            Positioning = new NullableField() { IsNull = true };
            PropertyTypeId = new NullableField() { IsNull = true };
            TabIndex = new NullableField() { IsNull = true };
            TextAlign = new NullableField() { IsNull = true };
            TextAreaCols = new NullableField() { IsNull = true };
            TextAreaRows  = new NullableField() { IsNull = true };
            Width = new NullableField() { IsNull = true };
            X = new NullableField() { IsNull = true };
            Y = new NullableField() { IsNull = true };
            ZIndex = new NullableField() { IsNull = true };
        }
		
		[XmlElement("bg_color")]
		public NullableField BGColor { get; set; }
		
		[XmlElement("border_width")]
		public NullableField BorderWidth { get; set; }
		
		[XmlElement("clip_overflow")]
		public NullableField ClipOverflow { get; set; }
		
		[XmlElement("clip_rectangle")]
		public NullableField ClipRectangle { get; set; }
		
		[XmlElement("container")]
		public NullableField Container { get; set; }
		
		[XmlElement("default_value")]
		public NullableField DefaultValue { get; set; }
		
		[XmlElement("display_length")]
		public NullableField DisplayLength { get; set; }

		/// <summary>
		/// Plain strings get no preset; when null, the element is left out on serialization rather
		/// than marked with is_null.
		/// </summary>
		[XmlElement("display_length_unit")]
		public string DisplayLengthUnit { get; set; }
		
		/// <summary>
		/// The text must match one of FieldType's serialized names, or deserialization fails.
		/// </summary>
		[XmlElement("field_type")]
		public FieldType FieldType { get; set; }
		
		[XmlElement("font_color")]
		public string FontColor { get; set; }
		
		[XmlElement("font_family")]
		public string FontFamily { get; set; }
		
		[XmlElement("font_size")]
		public string FontSize { get; set; }
		
		[XmlElement("font_weight")]
		public string FontWeight { get; set; }
		
		[XmlElement("height")]
		public NullableField Height { get; set; }
		
		[XmlElement("html_code")]
		public NullableField HtmlCode { get; set; }
		
		/// <summary>
		/// Bool elements are always written, false when unset, and read only xsd:boolean text.
		/// </summary>
		[XmlElement("is_disabled")]
		public bool IsDisabled { get; set; }

		[XmlElement("is_visible")]
		public bool IsVisible { get; set; }
		
		[XmlElement("label_position")]
		public string LabelPosition { get; set; }
		
		/// <summary>
		/// Legend is the only element declared here as LocalizeField, so it can carry xml:lang;
		/// like Label, it starts in the null state.
		/// </summary>
		[XmlElement("legend")]
		public LocalizeField Legend { get; set; }

		[XmlElement("list_no_blank")]
		public bool ListNoBlank { get; set; }
		
		[XmlElement("listbox_size")]
		public NullableField ListBoxSize { get; set; }
		
		[XmlElement("orientation")]
		public NullableField Orientation { get; set; }

		[XmlElement("positioning")]
		public NullableField Positioning { get; set; }
		
		[XmlElement("propertytype_id")]
		public NullableField PropertyTypeId { get; set; }

		/// <summary>
		/// Sort order is kept as text here, so non-numeric values load without error; FieldEvent
		/// and FormEvent parse theirs as int.
		/// </summary>
		[XmlElement("sort_order")]
		public string SortOrder { get; set; }
		
		[XmlElement("tab_index")]
		public NullableField TabIndex { get; set; }

		[XmlElement("tab_stop")]
		public bool TabStop { get; set; }
		
		[XmlElement("text_align")]
		public NullableField TextAlign { get; set; }
		
		[XmlElement("textarea_cols")]
		public NullableField TextAreaCols { get; set; }
		
		[XmlElement("textarea_rows")]
		public NullableField TextAreaRows { get; set; }
		
		[XmlElement("width")]
		public NullableField Width { get; set; }

		/// <summary>
		/// X, Y and ZIndex are text like the other numeric-looking layout values, so callers check
		/// IsNull before parsing Value.
		/// </summary>
		[SuppressMessage("Microsoft.Naming", "CA1704:IdentifiersShouldBeSpelledCorrectly", MessageId = "X")]
        [XmlElement("x")]
		public NullableField X { get; set; }

		[SuppressMessage("Microsoft.Naming", "CA1704:IdentifiersShouldBeSpelledCorrectly", MessageId = "Y")]
        [XmlElement("y")]
		public NullableField Y { get; set; }
		
		[XmlElement("z_index")]
		public NullableField ZIndex { get; set; }
	}
}
