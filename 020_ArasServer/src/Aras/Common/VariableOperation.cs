namespace Aras.Common
{
    /// <summary>
    /// What Release does with a shared variable: nothing, insert it, or update it.
    /// </summary>
    internal enum VariableOperation
    {
        UseExisting,
        Create,
        Update
    }
}
