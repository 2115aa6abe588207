/*
 * Runs the HTTP server connection against a local endpoint that replays fixed SOAP answers in
 * order and records each request's headers, body and raw URL. The first case follows one apply
 * through the SOAP action, database, user and password headers to fault parsing. The second logs
 * in and then uses the user and session context for lock status, time zone and number and date
 * conversion. The third downloads a file from the vault that the user's item names as its default.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Text;
using System.Xml;
using Aras.IOM;
using Tests.Shared;
using Xunit;

namespace Aras.IOM.Tests
{
	public class IomTests
	{
		/// <summary>
		/// The {0} placeholder receives the Body content of each answer.
		/// </summary>
		private const string Envelope = "<SOAP-ENV:Envelope xmlns:SOAP-ENV='http://schemas.xmlsoap.org/soap/envelope/'><SOAP-ENV:Body>{0}</SOAP-ENV:Body></SOAP-ENV:Envelope>";

		/// <summary>
		/// Stands in for the server's InnovatorServer.aspx on 127.0.0.1: answers each POST with the
		/// next of the given (status, body) pairs and records the requests.
		/// </summary>
		private sealed class ServerEndpoint : IDisposable
		{
			private readonly LocalServer server;
			/// <summary>
			/// The list is written by the listener callback and read by the test, always under a
			/// lock on itself.
			/// </summary>
			internal readonly List<(WebHeaderCollection Headers, string Body, string Url)> Requests = new List<(WebHeaderCollection, string, string)>();
			internal readonly string Url;

			/// <summary>
			/// The answers are used by arrival order: the nth request gets answers[n-1].
			/// </summary>
			internal ServerEndpoint(params (int Status, string Body)[] answers)
			{
				server = new LocalServer(context =>
				{
					var headers = new WebHeaderCollection();
					// The headers are copied into a new collection so the test can read them after
					// the request is done.
					headers.Add(context.Request.Headers);
					(int Status, string Body) answer;
					// Recording the request and choosing its answer happen under one lock, so
					// concurrent requests cannot take the same answer.
					lock (Requests)
					{
						using (var reader = new StreamReader(context.Request.InputStream, Encoding.UTF8))
							Requests.Add((headers, reader.ReadToEnd(), context.Request.RawUrl));
						// Any request beyond the supplied answers gets status 500 with an empty
						// body.
						if (Requests.Count > answers.Length)
						{
							context.Response.StatusCode = 500;
							return;
						}
						answer = answers[Requests.Count - 1];
					}
					byte[] bytes = Encoding.UTF8.GetBytes(answer.Body);
					context.Response.StatusCode = answer.Status;
					context.Response.ContentType = "text/xml";
					context.Response.OutputStream.Write(bytes, 0, bytes.Length);
				});
				Url = server.BaseUrl + "Server/InnovatorServer.aspx";
			}

			public void Dispose()
			{
				server.Dispose();
			}
		}

		[Fact]
		public void ApplyOverHttpSendsTheServersEnvelopeAndHeadersAndTurnsAFaultIntoAnError()
		{
			string fault = string.Format(Envelope, "<SOAP-ENV:Fault><faultcode>SOAP-ENV:Server.ItemNotFoundException</faultcode><faultstring>No items of type Part found.</faultstring><detail>Part 7</detail></SOAP-ENV:Fault>");
			// The fault is returned with HTTP status 500, which the connection must still parse as
			// a SOAP fault.
			using (var server = new ServerEndpoint((500, fault)))
			{
				HttpServerConnection connection = IomFactory.CreateHttpServerConnection(server.Url, "Solutions", "admin", "secret");
				Item query = IomFactory.CreateInnovator(connection).newItem("Part", "get");
				query.setProperty("item_number", "7");

				Item result = query.apply();

				var (headers, body, _) = server.Requests[0];
				Assert.Equal("ApplyItem", headers["SOAPACTION"]);
				Assert.Equal("Solutions", headers["DATABASE"]);
				Assert.Equal("admin", headers["AUTHUSER"]);
				// The password header is expected to carry this value rather than the plain
				// "secret" that was passed in.
				Assert.Equal("5eb65d433a752f20d1da4eb86c784c8a", headers["AUTHPASSWORD"]);
				var request = new XmlDocument();
				request.LoadXml(body);
				// The path to the sent item is derived from Item.XPathResult by replacing its
				// final Result step with the ApplyItem element.
				XmlNode sent = request.SelectSingleNode(Item.XPathResult.Replace("/Result", "/ApplyItem/Item[@type='Part' and @action='get']/item_number"));
				Assert.Equal("7", sent?.InnerText);

				Assert.True(result.isError());
				Assert.False(result.isEmpty());
				Assert.Equal("SOAP-ENV:Server.ItemNotFoundException", result.getErrorCode());
				Assert.Equal("No items of type Part found.", result.getErrorString());
				// The code, string and detail of the fault map onto the error getters, and the
				// resulting item counts as an error holding zero items.
				Assert.Equal("Part 7", result.getErrorDetail());
				Assert.Equal(0, result.getItemCount());
			}
		}

		[Fact]
		public void LoginKeepsTheUserAndSessionContextThatLockStatusAndDatesUse()
		{
			string validated = string.Format(Envelope, "<Result><id>U1</id><user_type>user</user_type><i18nsessioncontext><locale>de-DE</locale><language_code>de</language_code><time_zone>Europe/Berlin</time_zone></i18nsessioncontext></Result>");
			string locked = string.Format(Envelope, "<Result><Item type='Part' id='P1'><locked_by_id>U2</locked_by_id></Item></Result>");
			using (var server = new ServerEndpoint((200, validated), (200, locked)))
			{
				HttpServerConnection connection = IomFactory.CreateHttpServerConnection(server.Url, "db", "admin", "5eb65d433a752f20d1da4eb86c784c8a");
				Item login = connection.Login();
				Innovator client = IomFactory.CreateInnovator(connection);
				Item part = client.newItem("Part");
				part.setID("P1");

				Assert.False(login.isError());
				Assert.Equal("ValidateUser", server.Requests[0].Headers["SOAPACTION"]);
				Assert.Equal("5eb65d433a752f20d1da4eb86c784c8a", server.Requests[0].Headers["AUTHPASSWORD"]);
				Assert.Equal("U1", client.getUserID());
				// The lock fetch uses the second answer, where the item is locked by U2 and not
				// the logged-in U1, which gives lock status 2.
				Assert.Equal(2, part.fetchLockStatus());
				part.setProperty("locked_by_id", "U1");
				// With locked_by_id set locally to the user's own id, the status becomes 1.
				Assert.Equal(1, part.getLockStatus());

				I18NSessionContext context = client.getI18NSessionContext();
				// With the Europe/Berlin session, a summer time moves two hours (12:30 UTC to
				// 14:30) and a winter time one hour (12:00 to 11:00 UTC).
				Assert.Equal("2024-07-01T14:30:00", context.ConvertUtcDateTimeToNeutral("2024-07-01T12:30:00", "yyyy-MM-ddTHH:mm:ss"));
				Assert.Equal("2024-01-15T11:00:00", context.ConvertNeutralToUtcDateTime("2024-01-15T12:00:00", "yyyy-MM-ddTHH:mm:ss"));
				// The de-DE locale writes a decimal comma, and its short date pattern gives
				// day.month.year.
				Assert.Equal("1234,5", context.ConvertFromNeutral("1234.5", "decimal", null));
				Assert.Equal("01.07.2024", context.ConvertFromNeutral("2024-07-01T14:30:00", "date", context.GetUIDatePattern("short_date")));
			}
		}

		[Fact]
		public void DownloadFileFetchesTheFileFromTheUsersDefaultVaultWithTheUsersHeaders()
		{
			string user = string.Format(Envelope, "<Result><Item type='User' id='U1'><default_vault>V2</default_vault></Item></Result>");
			using (var server = new ServerEndpoint((200, user), (200, "file content")))
			{
				HttpServerConnection connection = IomFactory.CreateHttpServerConnection(server.Url, "db", "admin", "secret");
				Item file = IomFactory.CreateInnovator(connection).newItem();
				string vaultUrl = server.Url.Replace("InnovatorServer.aspx", "vault.aspx");
				// V1 points to an unreachable port and V2 is the user's default vault, so a
				// download that reaches the endpoint proves that V2 was chosen.
				file.loadAML("<Item type='File' id='F1'><filename>a b.txt</filename><Relationships>" +
					"<Item type='Located'><related_id><Item type='Vault' id='V1'><vault_url>http://127.0.0.1:1/none</vault_url></Item></related_id></Item>" +
					"<Item type='Located'><related_id><Item type='Vault' id='V2'><vault_url>" + vaultUrl + "</vault_url></Item></related_id></Item>" +
					"</Relationships></Item>");
				string path = Path.GetTempFileName();

				connection.DownloadFile(file, path, true);

				Assert.Equal("file content", File.ReadAllText(path));
				File.Delete(path);
				var (headers, _, url) = server.Requests[1];
				// The vault request carries the database, file id, URL-escaped file name and vault
				// id as query parameters.
				Assert.Equal("/Server/vault.aspx?dbName=db&fileId=F1&fileName=a%20b.txt&vaultId=V2", url);
				Assert.Equal("admin", headers["AUTHUSER"]);
				Assert.Equal("5eb65d433a752f20d1da4eb86c784c8a", headers["AUTHPASSWORD"]);
			}
		}
	}
}
