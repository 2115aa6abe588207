using System;

namespace Aras.Server.Core
{
    /// <summary>
    /// Picks the where-used implementation by exact, case-sensitive item type name. "File" gets the
    /// container-based variant, and every other type gets the common one.
    /// </summary>
    class WhereUsedImplementationFactory
    {
        public static IWhereUsedImplementation GetWhereUsedImplementation(string itemtype, Cache cache, IErrorLookup errorLookup, XmlProxy xmlproxy, IVariables variables)
        {
            if (string.Equals(itemtype, "File", StringComparison.Ordinal))
            {
                return new FileWhereUsedImplementation(cache, errorLookup, xmlproxy, variables);
            }
            return new CommonWhereUsedImplementation(cache, errorLookup, xmlproxy, variables);
        }
    }
}
