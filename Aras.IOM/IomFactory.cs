namespace Aras.IOM
{
	public static class IomFactory
	{
		public static Innovator CreateInnovator(IServerConnection serverConnection)
		{
			return new Innovator(serverConnection);
		}

		/// <summary>
		/// innovatorServerUrl is the address of the server's InnovatorServer.aspx; password is the
		/// user's password (or its MD5 hash).
		/// </summary>
		public static HttpServerConnection CreateHttpServerConnection(string innovatorServerUrl, string database, string userName, string password)
		{
			return new HttpServerConnection(innovatorServerUrl, database, userName, password);
		}
	}
}
