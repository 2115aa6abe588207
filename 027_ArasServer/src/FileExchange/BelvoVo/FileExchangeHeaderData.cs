/*
 * Adds the cookie provider, target server URI and an auto-authentication flag to the base header
 * values for file exchange requests. The copying constructor takes only the four base values, so
 * the other three stay at their defaults until set.
 */
using System;

using Aras.Net;

namespace Aras.Server.FileExchange.BelvoVo {
	internal class FileExchangeHeaderData : HttpHeaderData {
		internal ICookieContainerProvider Cookies {
			get;
			set;
		}

		internal Uri InnovatorUri {
			get;
			set;
		}

		internal bool AutoAuth {
			get;
			set;
		}

		internal FileExchangeHeaderData(ICookieContainerProvider cookies, Uri uri, string soapAction, string user, string password, string database, bool auth)
			: base(soapAction, user, password, database) {
			Cookies = cookies;
			InnovatorUri = uri;
			AutoAuth = auth;
		}

		internal FileExchangeHeaderData(HttpHeaderData headerData) : base(headerData.SOAPAction, headerData.User, headerData.Password, headerData.Database) {
		}
	}
}
