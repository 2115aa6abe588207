/*
 * Holds one process-wide server connection set by Init and builds a fresh Innovator over it for
 * each item request. Init must run before any CreateItem call, and a later Init replaces the
 * connection for every caller.
 */
namespace Aras.Client.Controls
{
	internal class MyIomFactory
	{
		static Aras.IOM.IServerConnection _innovatorConnection;
		private MyIomFactory()
		{

		}

		public static void Init(Aras.IOM.IServerConnection innovatorConnection)
		{
			_innovatorConnection = innovatorConnection;
		}

		public static Aras.IOM.Innovator CreateInnovator()
		{
			return new Aras.IOM.Innovator(_innovatorConnection);
		}

		public static Aras.IOM.Item CreateItem(string itemTypeName, string action)
		{
			return CreateInnovator().newItem(itemTypeName, action);
		}

		public static Aras.IOM.Item CreateItem()
		{
			return CreateInnovator().newItem();
		}
	}
}
