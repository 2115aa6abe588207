namespace Aras.Server.Core
{
    internal interface IDelete
    {
        void DeleteItem(string itemTypeName, string[] ids);
    }
}
