/*
 * Represents one field definition from a list schema node, keeping its ID, internal name and type
 * text and mapping that type to an InnType. It also holds the fixed set of standard field names
 * that SPDocumentLibrary requests when no fields are given.
 */
using System;
using System.Linq;
using System.Xml;

namespace Aras.Tools
{
    public class SPField
    {
        /// <summary>
        /// These are internal names, with spaces written as _x0020_. IsStandard and GetField
        /// compare them exactly and with case.
        /// </summary>
        static readonly string[] _stdFields = new[] {
            "ID",
            "GUID",
            "FileLeafRef",
            "FileDirRef",
            "ServerUrl",
            "Created_x0020_By",
            "Created",
            "Modified_x0020_By",
            "Modified",
            "File_x0020_Size"
        };

        public string Id
        {
            get;
            private set;
        }

        public string Name
        {
            get;
            private set;
        }

        public string SPType
        {
            get;
            private set;
        }

        public InnType InnovatorType
        {
            get;
            private set;
        }

        internal static string[] StandardFields
        {
            get
            {
                return _stdFields;
            }
        }

        public bool IsStandard
        {
            get
            {
                return _stdFields.Any(fieldName => Name == fieldName);
            }
        }

        /// <summary>
        /// Name must be set before SPTypeToInnType runs, because the Lookup case reads it.
        /// </summary>
        internal SPField(XmlNode fNode)
        {
            Id = fNode.Attributes["ID"].Value;
            Name = fNode.Attributes["Name"].Value;
            SPType = fNode.Attributes["Type"].Value;
            InnovatorType = SPTypeToInnType(SPType);
        }
        /// <summary>
        /// Number and Currency both become Float. Unlisted types, and Lookup fields other than
        /// File_x0020_Size, fall through to String.
        /// </summary>
        InnType SPTypeToInnType(string type)
        {
            switch(type)
            {
                case "Integer":
                    return InnType.Integer;
                case "Boolean":
                    return InnType.Boolean;
                case "Number": // Number and Currency are Float's subtypes
                case "Currency":
                    return InnType.Float;
                case "DateTime":
                    return InnType.Date;
                case "Lookup":
                    if (Name != null && Name == "File_x0020_Size")
                    {
                        // Size - we make suppose that it will be integer
                        return InnType.Integer;
                    }
                    break;
            }
            return InnType.String;
        }

        public override string ToString()
        {
            return Name;
        }
    }
}
