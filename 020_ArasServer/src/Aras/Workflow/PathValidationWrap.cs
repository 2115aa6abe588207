/*
 * Wraps WorkflowProcessPath without adding members, passing the data set row straight to the base
 * constructor.
 */
using Aras.Server.Core;

namespace Aras.Workflow
{
    //-----------------------------------------------
    internal class PathValidationWrap : WorkflowProcessPath
    //-----------------------------------------------
    {
        internal PathValidationWrap(Aras.Server.Core.IInnovatorDataSet rs) : base(rs)
        {

        }
    }
}
