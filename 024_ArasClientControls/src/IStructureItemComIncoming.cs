/*
 * Declares the dispatch interface through which script reads and changes one node of the structure
 * browser. It covers the label, id, images, selection, enabled and visible flags, per-key user
 * data and colours. It also covers the node's place in the tree: parent, child and sibling
 * navigation, adding and removing nodes, and expanding and collapsing.
 */
using System.Runtime.InteropServices;

namespace Aras.Client.Controls
{
    /// <summary>
    /// A node of the structure browser as script sees it.
    /// </summary>
    [ComVisible(true)]
    [Guid("CF4214B5-5A35-4618-846D-28BC32A016FB")]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface IStructureItemComIncoming
    {
        void SetImageID(string value);
        void SetImageSRC(string value);
        void SetLabel(string value);
        string GetLabel();
        string GetLevel();
        /// <summary>
        /// SortType is an enum passed across COM, so script hands over its integer value.
        /// </summary>
        void Sort(SortType sortType);
        void SetId(string value);
        string GetUniqueId();
        string GetId();
        IStructureItemComIncoming GetParentItem();
        IStructureItemComIncoming GetChildItem();
        IStructureItemComIncoming GetPrevItem();
        IStructureItemComIncoming GetNextItem();
        string GetXML();
        void SetSelected(bool value);
        void SetEnabled(bool isEnabled);
        void SetVisibility(bool isVisible);
        bool GetSelected();
        bool GetEnabled();
        bool GetVisibility();
        void SetUserdata(string key, string value);
        string GetUserdata(string key);
        void EditLabel();
        IStructureItemComIncoming GetItem(string id);
        IStructureItemComIncoming AddNextItem(string label);
        IStructureItemComIncoming AddChildItem(string label);
        void AddChildItemsFromXML(string childItemsXml);
        void UpdateProperties(string bgColor, string selBgColor, string textColor, string selTextColor, string font);
        void Remove();
        void Expand(bool withChildren);
        void Collapse(bool withChildren);
        string GetOpenPointCoords();
        string GetPrunePointCoords();
        bool IsOpened();
        string GetBounds();
    }

    /// <summary>
    /// Ascending and Descending take the default underlying values 0 and 1.
    /// </summary>
    public enum SortType
    {
        Ascending,
        Descending
    }
}
