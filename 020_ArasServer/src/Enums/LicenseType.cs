namespace Enums
{
    /// <summary> The license type application. </summary>
    public enum LicenseType
    {
        /// <summary>
        /// Unlimited is 0, the default value.
        /// </summary>
        Unlimited,

        Verified
    }
}
