/*
 * Whether a workflow path method is post (0) or pre (1).
 */
namespace Aras.Server.Core
{
    internal enum TypeOfWorkflowMapPathMethod
    {
        Post = 0,
        Pre = 1
    }
}
