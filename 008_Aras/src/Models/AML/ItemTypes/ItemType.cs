/*
 * Serialization model for an item type definition: behavior flags such as relationship, dependent,
 * versionable and search settings, plus icons, implementation details and the relationships tab
 * bar markup.
 */
using System.CodeDom.Compiler;
using System.Diagnostics;
using System.Diagnostics.CodeAnalysis;
using System.Xml.Serialization;
using Models.AML.Fields;

namespace Models.AML.ItemTypes
{
    
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlRootAttribute("Item")]
    public class ItemType : Item
    {
        /// <summary>
        /// Presets the five nullable fields as null. New instances therefore serialize
        /// is_null="true" elements, and deserialized ones keep that state for omitted elements
        /// rather than holding null references.
        /// </summary>
        public ItemType ()
        {
            ClassStructure = new NullableField() { IsNull = true };
            DefaultPageSize = new NullableField() { IsNull = true };
            HistoryTemplate = new NullableField() { IsNull = true };
            ManualVersioning = new NullableField() { IsNull = true };
            MaxRecords = new NullableField() { IsNull = true };
        }

        /// <summary>
        /// Bool elements are always written, false by default, and must hold xsd:boolean text when
        /// read.
        /// </summary>
        [XmlElement("allow_private_permission")]
        public bool AllowPrivatePermission { get; set; }
        
        [XmlElement("auto_search")]
        public bool AutoSearch { get; set; }
        
        [XmlElement("class_structure")]
        public NullableField ClassStructure { get; set; }
        
        /// <summary>
        /// Page size and record limit are kept as text in NullableField, so they load without
        /// numeric parsing; callers convert Value themselves after checking IsNull.
        /// </summary>
        [XmlElement("default_page_size")]
        public NullableField DefaultPageSize { get; set; }
        
        [XmlElement("history_template")]
        public NullableField HistoryTemplate { get; set; }
        
        /// <summary>
        /// Plain strings without presets are left out of the output when null.
        /// </summary>
        [XmlElement("implementation_type")]
        public string ImplementationType { get; set; }
        
        [XmlElement("instance_data")]
        public string InstanceData { get; set; }
        
        [XmlElement("is_dependent")]
        public bool IsDependent { get; set; }
        
        [XmlElement("is_relationship")]
        public bool IsRelationship { get; set; }
        
        [SuppressMessage("Microsoft.Naming", "CA1704:IdentifiersShouldBeSpelledCorrectly", MessageId = "Versionable")]
        [XmlElement("is_versionable")]
        public bool IsVersionable { get; set; }
        
        [XmlElement("large_icon")]
        public string LargeIcon { get; set; }
        
        [XmlElement("manual_versioning")]
        public NullableField ManualVersioning { get; set; }
        
        [XmlElement("maxrecords")]
        public NullableField MaxRecords { get; set; }
        
        [XmlElement("open_icon")]
        public string OpenIcon { get; set; }

        [XmlElement("show_parameters_tab")]
        public string ShowParametersTab { get; set; }

        [XmlElement("structure_view")]
        public string StructureView { get; set; }

        [SuppressMessage("Microsoft.Naming", "CA1704:IdentifiersShouldBeSpelledCorrectly", MessageId = "Src")]
        [XmlElement("use_src_access")]
        public bool UseSrcAccess { get; set; }
        /// <summary>
        /// Held as a plain string, so any markup it contains is escaped as text when serialized
        /// rather than written as child elements.
        /// </summary>
        [SuppressMessage("Microsoft.Naming", "CA1704:IdentifiersShouldBeSpelledCorrectly", MessageId = "Tabbar")]
        [XmlElement("relationships_tabbar_xml")]
        public string RelationshipsTabbarXml { get; set; }
	}
}
