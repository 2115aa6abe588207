/*
 * Holds the string constants of item type metadata: the attribute names of an item type's instance
 * content, the allowed implementation_type values and the manual_versioning value of baseline
 * versioning. The static classes are nested inside a static Enum class in the partial
 * ItemTypeInfo, so code reaches a value as ItemTypeInfo.Enum.EnumItemType.name. Being const, each
 * value is compiled into the code that uses it.
 */
namespace Aras.Server.Core
{
    public partial class ItemTypeInfo
    {
        /// <summary>
        /// The names and values of ItemType fields that GetInstanceContentAsXmlElement writes and
        /// the Create methods read.
        /// </summary>
        internal static class Enum
        {
            /// <summary>
            /// Attribute names of an item type's instance content.
            /// </summary>
            internal static class EnumItemType
            {
                /// <summary>
                /// Each constant's value equals its own name, with one exception, icon_label, so
                /// the constant name can be used as the attribute text.
                /// </summary>
                internal const string id = "id";
                internal const string name = "name";
                /// <summary>
                /// The value is label, not icon_label, so code that writes the text "icon_label" by
                /// hand won't match this attribute.
                /// </summary>
                internal const string icon_label = "label";
                internal const string label_plural = "label_plural";
                internal const string open_icon = "open_icon";
                internal const string close_icon = "close_icon";
                internal const string large_icon = "large_icon";
                internal const string revisions = "revisions";
                internal const string instance_data = "instance_data";
                internal const string permission_id = "permission_id";
                internal const string default_permission_id = "default_permission_id";
                internal const string class_structure = "class_structure";
                internal const string structure_view = "structure_view";
                internal const string keyed_name = "keyed_name";
                internal const string order_by = "order_by";
                internal const string history_template = "history_template";
                internal const string is_versionable = "is_versionable";
                internal const string is_dependent = "is_dependent";
                internal const string core = "core";
                internal const string is_relationship = "is_relationship";
                internal const string hide_where_used = "hide_where_used";
                internal const string manual_versioning = "manual_versioning";
                internal const string unlock_on_logout = "unlock_on_logout";
                internal const string use_src_access = "use_src_access";
                internal const string default_page_size = "default_page_size";
                internal const string allow_private_permission = "allow_private_permission";
                /// <summary>
                /// The values this attribute is compared with are the three constants of
                /// EnumItemTypeSourceType.
                /// </summary>
                internal const string implementation_type = "implementation_type";
                internal const string team_id = "team_id";
            }

            /// <summary>
            /// Values of the implementation_type field.
            /// </summary>
            internal static class EnumItemTypeSourceType
            {
                /// <summary>
                /// Each _str constant's value is its name without the suffix: table_str is "table".
                /// </summary>
                internal const string table_str = "table";
                internal const string federated_str = "federated";
                internal const string polymorphic_str = "polymorphic";
            }

            /// <summary>
            /// The manual_versioning value of baseline versioning ("0" is automatic, "1" manual).
            /// </summary>
            internal static class EnumItemTypeVersioningDiscipline
            {
                /// <summary>
                /// The value is a string, so it is compared as the text "2", not as the number 2.
                /// </summary>
                internal const string BaselineVersioningDiscipline = "2";
            }
        }
    }
}
