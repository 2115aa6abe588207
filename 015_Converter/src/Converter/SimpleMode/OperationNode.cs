/*
 * Holds the Or or And that a Simple Mode operator token stands for.
 */
using System;


namespace Converter.SimpleMode
{
    enum Operation
    {
        Or,
        And
    }

    class OperationNode : Node
    {
        private Operation operation;

        public OperationNode(string operation)
        {
            // A token other than "|" or "&" keeps the field's default value, Or, because Or is the
            // first enum member and so equals zero.
            switch (operation)
            {
                case "|":
                    {
                        this.operation = Operation.Or;
                        break;
                    }
                case "&":
                    {
                        this.operation = Operation.And;
                        break;
                    }
            }
        }

        public override object GetValue()
        {
            return operation;
        }
    }
}
