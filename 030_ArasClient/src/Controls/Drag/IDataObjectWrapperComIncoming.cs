/*
 * Gives COM script callers IDispatch access to a data object, so they can list its formats, test
 * for or read data by format name, and set data.
 */
namespace Aras.Client.Controls.Drag
{
	using System.Runtime.InteropServices;

	[ComVisible(true), InterfaceType(ComInterfaceType.InterfaceIsIDispatch), Guid("A6286519-E982-47F8-A714-89919DD1EA14")]
	public interface IDataObjectWrapperComIncoming
	{
		object GetData(string stringFormat);
		bool GetDataPresent(string stringFormat);
		string[] GetFormats();
		void SetData(object data);
	}
}
