/*
 * Binary expression-tree node with left and right arguments and an operator slot, which is also a
 * Node. Subclasses give GetValue its meaning.
 */
using System;
using Aras.Client.Controls;
using Aras.Diagnostics;
using System.Xml.XPath;
using Aras.Net;

namespace Converter.SimpleMode
{
    class Node
    {
        private Node left_arg;
        public Node LeftArgument
        {
            set
            {
                left_arg = value;
            }
            get
            {
                return left_arg;
            }
        }

        private Node operation;
        public Node Operator
        {
            set
            {
                operation = value;
            }
            get
            {
                return operation;
            }
        }

        private Node right_arg;
        public Node RightArgument
        {
            set
            {
                right_arg = value;
            }
            get
            {
                return right_arg;
            }
        }

        public Node()
        {
        }

        /// <summary>
        /// The base node returns null; DataNode and OperationNode override it.
        /// </summary>
        public virtual Object GetValue()
        {
            return null;
        }
    }
}
