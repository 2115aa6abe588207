/*
 * Maps an AML Item element that describes a relationship type, adding relationship-specific
 * elements to those ItemType already maps. Unlike Property it has no constructor, so a missing
 * NullableField or ItemField element leaves that property null rather than an IsNull-flagged
 * object.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using Models.AML.Fields;
using System.Xml.Serialization;


namespace Models.AML.ItemTypes
{
    [Serializable, XmlRoot("Item")]
    public class RelationshipType : ItemType
    {
        [XmlElement("copy_permissions")]
        public bool CopyPermissions { get; set; }
        [XmlElement("create_related")]
        public bool CreateRelated { get; set; }
        [XmlElement("description")]
        public NullableField Description { get; set; }
        [XmlElement("grid_view")]
        public NullableField GridView { get; set; }
        [XmlElement("hide_in_all")]
        public bool HideInAll { get; set; }
        /// <summary>
        /// This flag and IncRelatedKeyName below are separate, read from inc_rel_key_name and
        /// inc_related_key_name; neither is derived from the other.
        /// </summary>
        [XmlElement("inc_rel_key_name")]
        [SuppressMessage("Microsoft.Naming", "CA1704:IdentifiersShouldBeSpelledCorrectly", MessageId = "Rel")]
        [SuppressMessage("Microsoft.Naming", "CA1704:IdentifiersShouldBeSpelledCorrectly", MessageId = "Inc")]
        public bool IncRelKeyName { get; set; }
        [XmlElement("inc_related_key_name")]
        [SuppressMessage("Microsoft.Naming", "CA1704:IdentifiersShouldBeSpelledCorrectly", MessageId = "Inc")]
        public bool IncRelatedKeyName { get; set; }
        [XmlElement("is_list_type")]
        public bool IsListType { get; set; }
        [XmlElement("max_occurs")]
        public NullableField MaxOccurs { get; set; }
        [XmlElement("min_occurs")]
        public NullableField MinOccurs { get; set; }
        [XmlElement("new_show_related")]
        public bool NewShowRelated { get; set; }
        /// <summary>
        /// RelatedId and RelationshipId are both untyped ItemField&lt;Item&gt; references.
        /// </summary>
        [XmlElement("related_id")]
        public ItemField<Item> RelatedId { get; set; }
        [XmlElement("related_notnull")]
        public bool RelatedNotNull { get; set; }
        /// <summary>
        /// A missing related_option element leaves 0; text that is not an integer makes
        /// deserialization fail.
        /// </summary>
        [XmlElement("related_option")]
        public int RelatedOption { get; set; }
        [XmlElement("relationship_id")]
        public ItemField<Item> RelationshipId { get; set; }
    }
}
