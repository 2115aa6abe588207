namespace Aras.Server.Core
{
    /// <summary>
    /// Looks up the text of a server message by its label and fills in the parameters.
    /// </summary>
    internal interface IErrorLookup
    {
        string Lookup(string name);

        string Lookup(string name, string par1);

        string Lookup(string name, string par1, string par2);

        string Lookup(string name, object par1, string par2, string par3);

        string Lookup(string name, params object[] parameters);
    }
}
