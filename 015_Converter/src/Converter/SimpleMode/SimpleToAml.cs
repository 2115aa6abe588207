/*
 * Builds an expression tree from the parser's reductions, using a stack, and then renders that
 * tree into XML from a template element.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Xml;
using Aras.Client.Controls;
using Aras.Diagnostics;
using System.Xml.XPath;
using Aras.Net;

namespace Converter.SimpleMode
{
    class SimpleToAml : IOnReduceDispatcher
    {
        Stack<Node> stack = new Stack<Node>();

        public Stack<Node> LogicExpressionStack
        {
            get
            {
                return stack;
            }
        }

        public void Clear()
        {
            stack.Clear();
        }


        public XmlNode Parse(string xmlTemplate)
        {
            XmlDocument doc = Aras.Net.WindowsAuthenticationHelper.CreateXmlDocument();
            doc.LoadXml(xmlTemplate);
            XmlNode xmlTemplateNode = doc.DocumentElement.Clone();


            // After a complete parse exactly one node is left on the stack, the root; any other
            // count gives null.
            if (stack.Count != 1)
            {
                return null;
            }

            DataNode top = stack.Pop() as DataNode;

            if (top == null)
            {
                return null;
            }

            // The root has to get the document and template before GetValue, because every node in
            // the tree uses them.
            top.SetXmlParameterRecursive(doc, xmlTemplateNode);

            return (XmlNode)top.GetValue();
        }

        /// <summary>
        /// Handles each reduction: state 0 joins two expressions with an operator and state 1 makes
        /// a leaf.
        /// </summary>
        public void DispatchReducedRule(Rule rule)
        {
            switch (rule.State)
            {
                case 0:
                    {
                        Node node = new DataNode("");

                        // The right operand was pushed last, so it is popped first. For "a | b",
                        // leaves a and b are pushed, then b is popped as right, "|" is read from
                        // chain[1], and a is popped as left.
                        Node rightChild = LogicExpressionStack.Pop();
                        Node operation = new OperationNode(rule.Chain[1].Text);
                        Node leftChild = LogicExpressionStack.Pop();

                        node.RightArgument = rightChild;
                        node.Operator = operation;
                        node.LeftArgument = leftChild;

                        LogicExpressionStack.Push(node);
                        break;
                    }

                case 1:
                    {
                        Node node = new DataNode(rule.Chain[0].Text);
                        LogicExpressionStack.Push(node);
                        break;
                    }

            }
        }
    }
}
