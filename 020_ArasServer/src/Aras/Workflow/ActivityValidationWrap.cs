/*
 * Extends WorkflowProcessActivity with two public counters for validation, starting
 * IterationNumber at 0 and MappedIndex at -1, a value no zero-based index takes.
 */
using Aras.Server.Core;

namespace Aras.Workflow
{
    //-----------------------------------------------
    internal class ActivityValidationWrap : WorkflowProcessActivity
    //-----------------------------------------------
    {
        public int IterationNumber;
        public int MappedIndex;
        public ActivityValidationWrap(CallContext cco, string id)
            : base(cco, id)
        {
            IterationNumber = 0;
            MappedIndex = -1;
        }
    }
}
