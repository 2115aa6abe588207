namespace Aras.Client.Controls
{
	using System.Runtime.InteropServices;

	/// <summary>
	/// What every menu element offers a script: the ten members, with their DispIds, that the
	/// item, check item and container interfaces repeat.
	/// </summary>
	[ComVisible(true), Guid("447EBD37-09CD-4072-A742-7094DAB1EBC1")]
	[InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
	public interface IMenuElementBaseComIncoming : IMenuElement
	{
		[DispId(1610743808)]
		new string GetId();

		[DispId(1610743809)]
		new string GetItemName();

		[DispId(1610743810)]
		IMenuElementBaseComIncoming GetParentItem();

		[DispId(1610743811)]
		new bool IsItem();

		[DispId(1610743812)]
		new bool IsMenu();

		[DispId(1610743813)]
		new bool IsMenubar();

		[DispId(1610743814)]
		new void SetEnabled(bool b);

		[DispId(1610743815)]
		new void SetEnableFlag(bool isEnabled);

		[DispId(1610743816)]
		new void SetItemName(string name);

		[DispId(1610743817)]
		new void SetLabel(string label);
	}
}
