/*
 * Declares the late-bound COM contracts through which COM clients drive menu elements: a plain
 * element, a checkable element, and a container that adds, finds and removes children. Each COM
 * interface repeats the same ten element members under the same dispatch ids, then adds its own
 * members at the ids that follow. Lookups and adders return IMenuElementBaseComIncoming, which
 * callers test with IsItem, IsMenu or IsMenubar. IMenuElement gives managed code the element
 * members except GetParentItem.
 */
namespace Aras.Client.Controls
{
	using System;
	using System.Runtime.InteropServices;

	/// <summary>
	/// IDispatch-only binding means clients call by DispId, so changing an id or the Guid breaks
	/// existing callers.
	/// </summary>
	[ComVisible(true), Guid("002E4C88-14ED-4386-BAA9-A2891A8D8339")]
	[InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
	public interface IMenuElementComIncoming : IMenuElementBaseComIncoming, IDisposable
	{
		[DispId(1610743808)]
		string GetId();

		[DispId(1610743809)]
		string GetItemName();

		[DispId(1610743810)]
		IMenuElementBaseComIncoming GetParentItem();

		[DispId(1610743811)]
		bool IsItem();

		[DispId(1610743812)]
		bool IsMenu();

		[DispId(1610743813)]
		bool IsMenubar();

		[DispId(1610743814)]
		void SetEnabled(bool b);

		[DispId(1610743815)]
		void SetEnableFlag(bool isEnabled);

		[DispId(1610743816)]
		void SetItemName(string name);

		[DispId(1610743817)]
		void SetLabel(string label);
	}
	
	[ComVisible(true), Guid("1A9BAA9D-2C16-4f47-8C6E-0B11EF16E256")]
	[InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
	public interface IMenuCheckedElementComIncoming : IMenuElementBaseComIncoming, IDisposable
	{
		[DispId(1610743808)]
		string GetId();

		[DispId(1610743809)]
		string GetItemName();

		[DispId(1610743810)]
		IMenuElementBaseComIncoming GetParentItem();

		[DispId(1610743811)]
		bool IsItem();

		[DispId(1610743812)]
		bool IsMenu();

		[DispId(1610743813)]
		bool IsMenubar();

		[DispId(1610743814)]
		void SetEnabled(bool b);

		[DispId(1610743815)]
		void SetEnableFlag(bool isEnabled);

		[DispId(1610743816)]
		void SetItemName(string name);

		[DispId(1610743817)]
		void SetLabel(string label);

		/// <summary>
		/// Checked-state members start right after the shared element block; the container uses
		/// this same id for AddCheckItem, which is fine since each interface is dispatched on its
		/// own.
		/// </summary>
		[DispId(1610743818)]
		bool GetCheck();

		[DispId(1610743819)]
		void SetState(object b);
	}
	
	[ComVisible(true), Guid("9E262E51-ADEF-432a-9E62-D9C8F84F0191")]
	[InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
	public interface IMenuContainerComIncoming : IMenuElementBaseComIncoming, IDisposable
	{
		[DispId(1610743808)]
		string GetId();

		[DispId(1610743809)]
		string GetItemName();

		[DispId(1610743810)]
		IMenuElementBaseComIncoming GetParentItem();

		[DispId(1610743811)]
		bool IsItem();

		[DispId(1610743812)]
		bool IsMenu();

		[DispId(1610743813)]
		bool IsMenubar();

		[DispId(1610743814)]
		void SetEnabled(bool b);

		[DispId(1610743815)]
		void SetEnableFlag(bool isEnabled);

		[DispId(1610743816)]
		void SetItemName(string name);

		[DispId(1610743817)]
		void SetLabel(string label);

		/// <summary>
		/// pos is an object marked Optional so late-bound callers can leave it out.
		/// </summary>
		[DispId(1610743818)]
		IMenuElementBaseComIncoming AddCheckItem(string text, string id, bool isChecked, bool isEnabled, [Optional]object pos);

		[DispId(1610743819)]
		IMenuElementBaseComIncoming AddItem(string text, string id, bool isEnabled, [Optional]object pos);

		[DispId(1610743820)]
		void AddSeparatorItem([Optional]object pos);

		[DispId(1610743821)]
		IMenuElementBaseComIncoming AddSubmenu(string text, string id, bool isEnabled, [Optional]object pos);

		[DispId(1610743822)]
		void DeleteItem(string id);

		/// <summary>
		/// Children can be removed by id or by position, and read by position through GetItemAt
		/// with GetItemsCount.
		/// </summary>
		[DispId(1610743823)]
		void DeleteItemAt(int pos);

		[DispId(1610743824)]
		IMenuElementBaseComIncoming FindItem(string id);

		[DispId(1610743825)]
		IMenuElementBaseComIncoming FindItemName(string name);

		[DispId(1610743826)]
		IMenuElementBaseComIncoming GetItemAt(int num);

		[DispId(1610743827)]
		int GetItemsCount();

		[DispId(1610743828)]
		bool IsVisible();

		[DispId(1610743829)]
		void SetVisible(bool value);

	}
	
	/// <summary>
	/// Has no COM attributes, so it stays a managed-only view of an element's id, name, kind,
	/// enabled state and label.
	/// </summary>
	public interface IMenuElement
	{
		bool IsItem();
		void SetItemName(string name);
		string GetItemName();
		string GetId();
		bool IsMenubar();
		bool IsMenu();
		void SetEnableFlag(bool isEnabled);
		void SetEnabled(bool b);
		void SetLabel(string label);
	}
}
