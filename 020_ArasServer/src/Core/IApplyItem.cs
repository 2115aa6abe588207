using System.Xml;

namespace Aras.Server.Core
{
    /// <summary>
    /// Runs AML: an item action, a Method item, or the methods bound to a system event.
    /// </summary>
    internal interface IApplyItem
    {
        void ApplyItem(XmlDocument inDom, XmlDocument outDom);

        void ApplyMethod(XmlDocument inDom, XmlDocument outDom);

        void ExecuteSystemEvent(CacheMethodInfo meth, XmlDocument inDom, XmlDocument outDom, EventSpecificData eventSpecificData, object eventData);
    }
}
