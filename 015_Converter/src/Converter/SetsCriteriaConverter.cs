/*
 * Collects each criterion reported by the parser and builds an XML node from them, filling a copy
 * of the template element for each one.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using Aras.Client.Controls;
using Aras.Net;

namespace Converter
{
    class SetsCriteriaConverter : IOnReduceDispatcher
    {
        List<string> criterias = new List<string>();

        public List<string> CriteriaList
        {
            get
            {
                return criterias;
            }
        }

        public void Clear()
        {
            criterias.Clear();
        }

        public XmlNode Parse(string xmlTemplate)
        {
            XmlDocument doc = WindowsAuthenticationHelper.CreateXmlDocument();
            doc.LoadXml(xmlTemplate);
            XmlNode xmlTemplateNode = doc.DocumentElement.Clone();

            // The OR element belongs to the same document as the template, so the cloned nodes can
            // be appended to it.
            XmlElement rootNode = (XmlElement)doc.CreateNode(XmlNodeType.Element, "OR", ""); ;

            foreach (string criteria in CriteriaList)
            {
                XmlElement node = (XmlElement)xmlTemplateNode.Clone();
                node.InnerText = criteria;

                // With exactly one criterion the filled template is returned by itself, without an
                // OR wrapper; with none, an empty OR comes back.
                if (CriteriaList.Count != 1)
                    rootNode.AppendChild(node);
                else
                    rootNode = node;
            }
            return rootNode;
        }

        public void DispatchReducedRule(Rule rule)
        {
            switch (rule.State)
            {
                // Only state 1 reductions count, and the text of the first token in their chain is
                // taken as one criterion.
                case 1:
                    CriteriaList.Add(rule.Chain[0].Text);
                    break;
            }
        }
    }
}
