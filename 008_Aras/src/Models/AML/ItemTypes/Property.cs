/*
 * Maps an AML Item element that describes a property onto a typed object for XmlSerializer, each
 * public property reading and writing the child element named in its XmlElement attribute. The
 * constructor pre-fills the optional reference fields, so a property read from XML that lacks
 * those elements still has non-null field objects. FieldsToDraw also builds an empty Property
 * flagged IsNull for a field whose property is not found.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using System.Xml;
using Models.AML.Fields;
using System.Xml.Serialization;


namespace Models.AML.ItemTypes
{
    /// <summary>
    /// Every item type here uses the root element name Item, so the class the serializer is built
    /// for decides how the same element is read.
    /// </summary>
    [Serializable, XmlRoot("Item")]
    [SuppressMessage("Microsoft.Naming", "CA1716:IdentifiersShouldNotMatchKeywords", MessageId = "Property")]
    public class Property : Item
    {
        /// <summary>
        /// XmlSerializer runs this constructor before it reads child elements, so any of these
        /// elements missing from the XML leaves the IsNull-marked instance set here.
        /// ColumnAlignment, DataType and the bool properties are not set, so they default to null
        /// or false.
        /// </summary>
        public Property()
        {
            CategoryBy = new NullableField { IsNull = true };
            ClassPath = new NullableField { IsNull = true };
            ColumnWidth = new NullableField { IsNull = true };
            // DataSource is the only field created here without IsNull set.
            DataSource = new ItemField<Item>();
            DefaultSearch = new NullableField { IsNull = true };
            // DefaultValue and HelpTooltip use LocalizeField instead of NullableField.
            DefaultValue = new LocalizeField { IsNull = true };
            ForeignProperty = new NullableField { IsNull = true };
            HelpText = new NullableField { IsNull = true };
            HelpTooltip = new LocalizeField { IsNull = true };
            ItemBehavior = new NullableField { IsNull = true };
            KeyedNameOrder = new NullableField { IsNull = true };
            MaxRange = new NullableField { IsNull = true };
            MinRange = new NullableField { IsNull = true };
            OrderBy = new NullableField { IsNull = true };
            Pattern = new NullableField { IsNull = true };
            Prec = new NullableField { IsNull = true };
            Scale = new NullableField { IsNull = true };
            SortOrder = new NullableField { IsNull = true };
            StoredLength = new NullableField { IsNull = true };
        }

        [XmlElement("category_by")]
        public NullableField CategoryBy { get; set; }
        [XmlElement("class_path")]
        public NullableField ClassPath { get; set; }
        [XmlElement("column_alignment")]
        public string ColumnAlignment { get; set; }
        [XmlElement("column_width")]
        public NullableField ColumnWidth { get; set; }
        [XmlElement("data_source")]
        public ItemField<Item> DataSource { get; set; }
        [XmlElement("data_type")]
        public string DataType { get; set; }
        [XmlElement("default_search")]
        public NullableField DefaultSearch { get; set; }
        [XmlElement("default_value")]
        public LocalizeField DefaultValue { get; set; }
        [XmlElement("foreign_property")]
        public NullableField ForeignProperty { get; set; }
        [XmlElement("help_text")]
        public NullableField HelpText { get; set; }
        [XmlElement("help_tooltip")]
        public LocalizeField HelpTooltip { get; set; }
        /// <summary>
        /// Bool elements are read as xs:boolean, so true, false, 1 and 0 are accepted; any other
        /// text makes deserialization fail.
        /// </summary>
        [XmlElement("is_hidden")]
        public bool IsHidden { get; set; }
        [XmlElement("is_hidden2")]
        public bool IsHidden2 { get; set; }
        [XmlElement("is_indexed")]
        public bool IsIndexed { get; set; }
        [XmlElement("is_keyed")]
        public bool IsKeyed { get; set; }
        [XmlElement("is_multi_valued")]
        [SuppressMessage("Microsoft.Naming", "CA1702:CompoundWordsShouldBeCasedCorrectly", MessageId = "MultiValued")]
        [SuppressMessage("Microsoft.Naming", "CA1704:IdentifiersShouldBeSpelledCorrectly", MessageId = "Multi")]
        public bool IsMultiValued { get; set; }
        [XmlElement("is_required")]
        public bool IsRequired { get; set; }
        [XmlElement("item_behavior")]
        public NullableField ItemBehavior { get; set; }
        [XmlElement("keyed_name_order")]
        public NullableField KeyedNameOrder { get; set; }
        [XmlElement("max_range")]
        public NullableField MaxRange { get; set; }
        [XmlElement("min_range")]
        public NullableField MinRange { get; set; }
        [XmlElement("order_by")]
        public NullableField OrderBy { get; set; }
        [XmlElement("pattern")]
        public NullableField Pattern { get; set; }
        [XmlElement("prec")]
        [SuppressMessage("Microsoft.Naming", "CA1704:IdentifiersShouldBeSpelledCorrectly", MessageId = "Prec")]
        public NullableField Prec { get; set; }
        [XmlElement("range_inclusive")]
        public bool RangeInclusive { get; set; }
        /// <summary>
        /// The element is named readonly, not is_readonly like the other flags.
        /// </summary>
        [XmlElement("readonly")]
        public bool ReadOnly { get; set; }
        [XmlElement("scale")]
        public NullableField Scale { get; set; }
        [XmlElement("sort_order")]
        public NullableField SortOrder { get; set; }
        [XmlElement("stored_length")]
        public NullableField StoredLength { get; set; }
    }
}
