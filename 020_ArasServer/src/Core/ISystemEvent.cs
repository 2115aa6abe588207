using System.Xml;

namespace Aras.Server.Core
{
    /// <summary>
    /// One system event (login, logout and the like): runs its handlers and writes its log record.
    /// </summary>
    internal interface ISystemEvent
    {
        XmlDocument Fire(XmlDocument inDom, object eventData);

        void CreateSystemLogRecord(string methodName, string loginName, string comment);
    }
}
