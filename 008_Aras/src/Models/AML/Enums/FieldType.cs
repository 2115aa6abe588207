/*
 * Lists the form field kinds and the exact strings XmlSerializer writes and reads for each. The
 * XmlEnum names are the text as it appears, lowercase and with spaces, for example "radio button
 * list" for RadioButtonList. A string with no matching name fails deserialization.
 */
using System.Xml.Serialization;
using System.Diagnostics.CodeAnalysis;

namespace Models.AML.Enums
{
    public enum FieldType
    {
        /// <summary>
        /// Maps the literal text "null", not a missing value.
        /// </summary>
        [XmlEnum(Name = "null")]
        Null,
        [XmlEnum(Name = "text")]
        Text,
        [XmlEnum(Name = "password")]
        Password,
        [XmlEnum(Name = "textarea")]
        TextArea,
        [XmlEnum(Name = "checkbox")]
        CheckBox,
        [XmlEnum(Name = "formatted text")]
        FormattedText,
        [XmlEnum(Name = "label")]
        Label,
        [XmlEnum(Name = "button")]
        Button,
        [XmlEnum(Name = "radio button list")]
        RadioButtonList,
        [XmlEnum(Name = "dropdown")]
        DropDown,
        [XmlEnum(Name = "listbox single select")]
        ListBoxSingleSelect,
        /// <summary>
        /// This only silences a code-analysis naming rule and has no effect on serialization.
        /// </summary>
        [SuppressMessage("Microsoft.Naming", "CA1704:IdentifiersShouldBeSpelledCorrectly", MessageId = "Multi")]
        [XmlEnum(Name = "listbox multi select")]
        ListBoxMultiSelect,
        [XmlEnum(Name = "checkbox list")]
        CheckBoxList,
        [XmlEnum(Name = "date")]
        Date,
        [XmlEnum(Name = "color")]
        Color,
        [XmlEnum(Name = "color list")]
        ColorList,
        [XmlEnum(Name = "html")]
        Html,
        [XmlEnum(Name = "item")]
        Item,
        [XmlEnum(Name = "nested form")]
        NestedForm,
        [XmlEnum(Name = "file item")]
        FileItem,
        [XmlEnum(Name = "class structure")]
        ClassStructure,
        [XmlEnum(Name = "image")]
        Image,
        /// <summary>
        /// The serialized name uses an underscore, unlike the spaced names elsewhere.
        /// </summary>
        [XmlEnum(Name = "ml_string")]
        MLString,
        [XmlEnum(Name = "groupbox")]
        GroupBox,
        [XmlEnum(Name = "menubar")]
        MenuBar,
        [XmlEnum(Name = "toolbar")]
        ToolBar,
        [XmlEnum(Name = "tabbar")]
        TabBar,
        [XmlEnum(Name = "tree")]
        Tree,
        [XmlEnum(Name = "treegrid")]
        TreeGrid,
        [XmlEnum(Name = "grid")]
        Grid,
        [XmlEnum(Name = "hidden")]
        Hidden,
        /// <summary>
        /// Separate from RadioButtonList; the two have different serialized names.
        /// </summary>
        [XmlEnum(Name = "radio")]
        Radio
    }
}
