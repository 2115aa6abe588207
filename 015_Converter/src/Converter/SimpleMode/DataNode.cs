/*
 * Node of the Simple Mode expression tree that builds its XML result through GetValue. A leaf
 * copies the template element and puts its own text in it. An inner node has an Operator and turns
 * its two subtrees into one AND or OR element. SetXmlParameterRecursive has to run on the root
 * before GetValue, because both kinds of node need the document and the template it stores.
 */
using System;
using System.Xml;

namespace Converter.SimpleMode
{
    class DataNode : Node
    {
        private string data;
        private XmlDocument _doc;
        private XmlNode _xmlNodeTemplate;

        /// <summary>
        /// Passes the document and template down through the left and right children that are
        /// DataNodes; the Operator node gets nothing, since its value needs no XML.
        /// </summary>
        public void SetXmlParameterRecursive(XmlDocument doc, XmlNode xmlNodeTemplate)
        {
            this._doc = doc;
            this._xmlNodeTemplate = xmlNodeTemplate;
            
            DataNode leftDataNode = LeftArgument as DataNode;
            DataNode rightDataNode = RightArgument as DataNode;

            if (leftDataNode != null)
                leftDataNode.SetXmlParameterRecursive(doc, xmlNodeTemplate);
            if (rightDataNode != null)
                rightDataNode.SetXmlParameterRecursive(doc, xmlNodeTemplate);

        }
        /// <summary>
        /// Inner nodes are built with empty data; the text is only used by leaves, which have no
        /// Operator.
        /// </summary>
        public DataNode(string data)
        {
            this.data = data;
        }

        /// <summary>
        /// Evaluates both children first and then merges them according to the operator's value.
        /// </summary>
        public override object GetValue()
        {
            XmlNode combinedNode = null;
            XmlNode rootNode = null;
            XmlNode leftNode = null;
            XmlNode rightNode = null;

            if (LeftArgument != null)
                leftNode = LeftArgument.GetValue() as XmlNode;
            if (RightArgument != null)
                rightNode = RightArgument.GetValue() as XmlNode;


            if (Operator != null)
            {
                // Operator.GetValue returns a boxed SimpleMode Operation, which is why this cast
                // is valid.
                switch ((Operation)Operator.GetValue())
                {
                    case Operation.Or:
                        {
                            combinedNode = _doc.CreateNode(XmlNodeType.Element, "OR", "");
                            // Flattens nested ORs: when a child is already an OR, its children are
                            // copied in instead of the child itself. So (a|b)|c gives OR(a,b,c)
                            // rather than OR(OR(a,b),c).
                            if (leftNode.Name == "OR")
                            {
                                foreach (XmlNode node in leftNode.ChildNodes)
                                {
                                    combinedNode.AppendChild(node.Clone());
                                }
                            }
                            else
                            {
                                combinedNode.AppendChild(leftNode.Clone());
                            }

                            if (rightNode.Name == "OR")
                            {
                                foreach (XmlNode node in rightNode.ChildNodes)
                                {
                                    combinedNode.AppendChild(node.Clone());
                                }
                            }
                            else
                            {
                                combinedNode.AppendChild(rightNode.Clone());
                            }
                            return combinedNode;
                        }

                    // The same flattening is done for AND: a child that is already an AND adds its
                    // children, and any other node is cloned in whole.
                    case Operation.And:
                        {
                            combinedNode = _doc.CreateNode(XmlNodeType.Element, "AND", "");
                            if (leftNode.Name == "AND")
                            {

                                foreach (XmlNode node in leftNode.ChildNodes)
                                {
                                    combinedNode.AppendChild(node.Clone());
                                }
                            }
                            else
                            {
                                combinedNode.AppendChild(leftNode.Clone());
                            }

                            if (rightNode.Name == "AND")
                            {
                                foreach (XmlNode node in rightNode.ChildNodes)
                                {
                                    combinedNode.AppendChild(node.Clone());
                                }
                            }
                            else
                            {
                                combinedNode.AppendChild(rightNode.Clone());
                            }

                            return combinedNode;
                        }
                }
                // Reached only if the operator value is neither Or nor And.
                return null;
            }
            else
            {
                // A leaf copies the template element, so the template itself stays unchanged for
                // the other leaves.
                XmlNode rootNodeTemplateClone = _xmlNodeTemplate.Clone();
                rootNodeTemplateClone.InnerText = data;

                return rootNodeTemplateClone;
            }
        }

    }
}
