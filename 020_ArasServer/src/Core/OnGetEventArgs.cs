/*
 * Captures every argument of a pending get-item call so an event handler can run the base
 * retrieval later through BaseGetItem, supplying only the output document. The constructor stores
 * the arguments together with the delegate, and each BaseGetItem overload replays them; the second
 * overload overrides the permission flag.
 */
using Aras.Server.Core.EventData;
using System.Xml;

namespace Aras.Server.Core
{
    public class OnGetEventArgs
    {
        private XmlElement _item;
        private XmlDocument _inDom;
        private ItemTypeInfo _itemType;
        private bool _maxGeneration;
        private bool _forceIgnorePermissions;
        private InnovatorDatabase _conn;
        private InnovatorDBCommandParameterCollection _pars;
        private int _curLevel;
        private int _maxLevel;
        private GetItemProxy.GetItemDelImplementation _getItem;

        public bool ForceIgnorePermissions
        {
            get { return _forceIgnorePermissions; }
        }

        internal OnGetEventArgs(XmlElement item, XmlDocument inDom, ItemTypeInfo itemType, bool maxGeneration, bool forceIgnorePermissions,
            InnovatorDatabase conn, InnovatorDBCommandParameterCollection pars, int curLevel, int maxLevel,
            GetItemProxy.GetItemDelImplementation baseGetItem)
        {
            _item = item;
            _inDom = inDom;
            _itemType = itemType;
            _maxGeneration = maxGeneration;
            _forceIgnorePermissions = forceIgnorePermissions;
            _conn = conn;
            _pars = pars;
            _curLevel = curLevel;
            _maxLevel = maxLevel;
            _getItem = baseGetItem;
        }

        /// <summary>
        /// outDom is passed to the stored delegate as its output document; nothing is returned
        /// here.
        /// </summary>
        public void BaseGetItem(XmlDocument outDom)
        {
            this._getItem(_item, _inDom, outDom, _itemType, _maxGeneration, _forceIgnorePermissions,
                _conn, _pars, _curLevel, _maxLevel);
        }

        /// <summary>
        /// The caller's flag replaces the stored one for this call only; ForceIgnorePermissions
        /// still reports the value given at construction.
        /// </summary>
        public void BaseGetItem(XmlDocument outDom, bool forceIgnorePermissions)
        {
            this._getItem(_item, _inDom, outDom, _itemType, _maxGeneration, forceIgnorePermissions,
                _conn, _pars, _curLevel, _maxLevel);
        }
    }
}
