using System.Collections;
using System.Collections.Generic;
using System.Xml;

namespace Aras.Server.Core
{
    /// <summary>
    /// How GetItemRepeatConfig expands a structure: which child items each level holds and how the
    /// final get query is built.
    /// </summary>
    internal interface IGetItemRepeatConfigStrategy
    {
        IDictionary GetDictionaryOfItemDependencies(int depth);

        void BuildItemStructure(IDictionary res, XmlElement parentItem, IDictionary IDDependencies, int depth, List<string> expandedIdList);

        List<string> GetFlatIDListOfItemDependencies(IDictionary itemDependencies);

        XmlDocument GetGetItemQueryTemplate(List<string> idList);
    }
}
