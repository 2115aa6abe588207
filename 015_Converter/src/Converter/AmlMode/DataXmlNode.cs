/*
 * Aml-side node that holds a text value together with a name-to-value attribute map, keeping its
 * name through BaseXmlNode.
 */
using System;
using System.Collections.Generic;


namespace Converter.AmlMode
{
    class DataXmlNode : BaseXmlNode
    {
        Dictionary<string, string> attributes;
        string inner_value;

        public DataXmlNode(string name, string value)
            : base(name)
        {
            attributes = new Dictionary<string, string>();
            inner_value = value;
        }

        /// <summary>
        /// Returns the live dictionary instead of a copy, so callers add attributes to the node by
        /// changing it.
        /// </summary>
        public Dictionary<string, string> Attributes
        {
            get
            {
                return attributes;
            }
        }
        public override string Value
        {
            get
            {
                return inner_value;
            }
            set
            {
                inner_value = value;
            }
        }
    }
}
