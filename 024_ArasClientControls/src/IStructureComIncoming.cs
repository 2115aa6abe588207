/*
 * Declares the two COM dispatch interfaces between page script and the structure browser. Script
 * calls the first to load, clear, edit and query the tree. The browser raises the second to report
 * clicks, loading, menu use, name edits and item opening. Nodes cross to script as
 * IStructureItemComIncoming, and the pop-up menu as IContextMenuWrapperComIncoming, which script
 * fills with Add and RemoveAll.
 */
using System;
using System.Runtime.InteropServices;

namespace Aras.Client.Controls
{
    /// <summary>
    /// The structure browser control as script sees it.
    /// </summary>
    [ComVisible(true)]
    [Guid("20FDD7E6-CB9F-4D11-87F7-C8D42B91341C")]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface IStructureComIncoming
    {
        Uri BaseUri { get; set; }
        string GetStructure();
        IStructureItemComIncoming GetSelectedItem();
        IContextMenuWrapperComIncoming GetMenu();
        void SetXmlDoc(string value);
        string GetXmlDoc();
        int ExpandCategoryDelay { get; set; }
        bool Editable { get; set; }
        void SetLayout(int layout);
        void Load(string url);
        void Clear();
        void InitXML(string xml);
        IStructureItemComIncoming SetRootItem(string label);
        IStructureItemComIncoming GetRootItem();
        IStructureItemComIncoming GetPruneItem();
        IStructureItemComIncoming GetItem(string id);
        bool IsActive();
    }

    /// <summary>
    /// The events the structure browser raises to the page; each method is named as the event.
    /// </summary>
    [ComVisible(true)]
    [Guid("98664D6B-C4D2-4AC9-ADD3-27269CE2A4F3")]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface IStructureComEvents
    {
        /// <summary>
        /// These DispIds are how a script handler is matched to an event, so changing a number
        /// rebinds or breaks that handler.
        /// </summary>
        [DispId(1)]
        void StructureOnClick(IPointWrapperComIncoming WhereClicked);
        [DispId(2)]
        void StructureOnLoad();
        [DispId(3)]
        void StructureOnDbClick(IStructureItemComIncoming structureItem);
        [DispId(4)]
        void StructureOnMenuClick(string text, IStructureItemComIncoming structureItem);
        /// <summary>
        /// This event and StructureOnNameEdit are the only ones that return a value to the control;
        /// the other five are one-way notifications.
        /// </summary>
        [DispId(5)]
        bool StructureOnMenuShow(IPointWrapperComIncoming WhereClicked, IStructureItemComIncoming structureItem);
        [DispId(6)]
        object StructureOnNameEdit(int mode, IStructureItemComIncoming str, object confirmed);
        [DispId(7)]
        void StructureOnOpenItem(IStructureItemComIncoming structureItem);
    }
}
