namespace Aras.Tools
{
    /// <summary>
    /// Value types a property can hold when it is mapped across systems.
    /// </summary>
    public enum InnType
    {
        String,
        Boolean,
        Integer,
        Float,
        Date
    }

    /// <summary>
    /// Ways a user may sign in to SharePoint. Only the last three are ever chosen for a user;
    /// Undefined stays server-side.
    /// </summary>
    public enum SharePointAuthenticationType
    {
        /// <summary>
        /// Used in code. Never return to client-side.
        /// </summary>
        Undefined,
        /// <summary>
        /// Default windows credential will be used.
        /// </summary>
        WindowsAuthenticationOnly,
        /// <summary>
        /// Default windows credential will be used but if 401h will return them custom credential will be used if credential was provide..
        /// </summary>
        WindowsAuthenticationPreferred,
        /// <summary>
        /// Not defined windows credential will not be used. Send 401 error to client side in roder to force custom authentication form show.
        /// </summary>
        DedicatedUserOnly
    }
}
