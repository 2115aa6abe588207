using Aras.Server;

namespace Aras.Server.FileExchange.DorteRo
{
	public class RecipientInfo
	{
		/// <summary>
		/// Shortcut constructor for sending message to one user
		/// </summary>
		public RecipientInfo(int id)
		{
			RecipientType = RecipientType.User;
			RecipientId = id;
		}

		internal RecipientInfo(RecipientType type, int id)
		{
			RecipientType = type;
			RecipientId = id;
		}

		public int RecipientId { get; private set; }
		internal RecipientType RecipientType { get; private set; }
	}
}
