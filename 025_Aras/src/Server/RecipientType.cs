namespace Aras.Server
{
    /// <summary>
    /// Kind of a trading partner or transaction recipient. The value goes on the wire: as
    /// RecipientTypeID, and as the leading digit of a recipient id (user 345 is 1345).
    /// </summary>
    internal enum RecipientType
    {
        User = 1,
        Location = 2,
        Company = 3
    }
}
