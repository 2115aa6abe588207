namespace Aras.Server.Core
{
    /// <summary>
    /// Records history: BeforeAction reads the items before the change, AfterAction writes the
    /// history entries of the difference.
    /// </summary>
    internal interface IHistory
    {
        void BeforeAction(HistorableActions action, ItemTypeInfo itemType, string itemId);

        void BeforeAction(HistorableActions action, ItemTypeInfo itemType, string[] idlist);

        void AfterAction(HistorableActions action, ItemTypeInfo itemType, string[] idlist, History.ActionCommentParams actParams);

        void AfterAction(HistorableActions action, ItemTypeInfo itemType, string itemId, History.ActionCommentParams actParams);
    }
}
