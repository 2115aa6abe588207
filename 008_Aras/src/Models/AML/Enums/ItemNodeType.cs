/*
 * Lists AML item and node types and the exact strings XmlSerializer uses for them. Most names
 * match the member name except for spaces, for example "Form Event" for FormEvent and "Life Cycle
 * State" for LifeCycleState. Spelling and case must match exactly when reading.
 */
using System.Diagnostics.CodeAnalysis;
using System.Xml.Serialization;
namespace Models.AML.Enums
{
    public enum ItemNodeType
    {
        [XmlEnum(Name = "ItemType")]
        ItemType,
        [XmlEnum(Name = "Form")]
        Form,
        [XmlEnum(Name = "Body")]
        Body,
        [XmlEnum(Name = "Field")]
        Field,
        [XmlEnum(Name = "Method")]
        Method,
        [XmlEnum(Name = "Form Event")]
        FormEvent,
        [XmlEnum(Name = "Field Event")]
        FieldEvent,
        [XmlEnum(Name = "Property")]
        Property,
        [XmlEnum(Name = "Item Report")]
        ItemReport,
        [XmlEnum(Name = "Report")]
        Report,
        [XmlEnum(Name = "View")]
        View,
        [XmlEnum(Name = "Identity")]
        Identity,
        [XmlEnum(Name = "RelationshipType")]
        RelationshipType,
        [XmlEnum(Name = "Relationship View")]
        RelationshipView,
        [XmlEnum(Name = "Relationship Grid Event")]
        RelationshipGridEvent,
        [XmlEnum(Name = "Language")]
        Language,
        [XmlEnum(Name = "ITPresentationConfiguration")]
        ITPresentationConfiguration,
        [XmlEnum(Name = "List")]
        List,
        [XmlEnum(Name = "Value")]
        Value,
        [XmlEnum(Name = "Item Action")]
        ItemAction,
        /// <summary>
        /// The attribute only quiets the compound-word naming rule; the XML name keeps its spaces.
        /// </summary>
        [SuppressMessage("Microsoft.Naming", "CA1702:CompoundWordsShouldBeCasedCorrectly", MessageId = "LifeCycle")]
        [XmlEnum(Name = "Life Cycle State")]
        LifeCycleState,
        [XmlEnum(Name = "User")]
        User,
        [XmlEnum(Name = "Permission")]
        Permission,
        [XmlEnum(Name = "Grid Event")]
        GridEvent,
        [XmlEnum(Name = "Client Event")]
        ClientEvent,
        [XmlEnum(Name = "Filter Value")]
        FilterValue,
        /// <summary>
        /// The XML text is "TOC View" in capitals, while the member uses Pascal case.
        /// </summary>
        [XmlEnum(Name = "TOC View")]
        TocView,
        /// <summary>
        /// Suppresses a spelling warning only; the serialized text is unchanged.
        /// </summary>
        [SuppressMessage("Microsoft.Naming", "CA1704:IdentifiersShouldBeSpelledCorrectly", MessageId = "Morphae")]
        [XmlEnum(Name = "Morphae")]
        Morphae
    }
}
