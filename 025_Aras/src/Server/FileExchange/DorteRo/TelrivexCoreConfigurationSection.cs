/*
 * Maps an optional configuration section holding a single service element. That element carries an
 * endpoint address and a nullable community id. An id absent from the configuration reads back as
 * null.
 */
using System;
using System.Configuration;

namespace Aras.Server.FileExchange.DorteRo
{
	public class TelrivexCoreConfigurationSection : ConfigurationSection
	{
		[ConfigurationProperty("TelrivexService", IsRequired = false)]
		public TelrivexServiceElement TelrivexService
		{
			get { return (TelrivexServiceElement)this["TelrivexService"]; }
			set { this["TelrivexService"] = value; }
		}
	}

	public class TelrivexServiceElement : ConfigurationElement
	{
		[ConfigurationProperty("url", IsRequired = false)]
		public Uri Url
		{
			get { return (Uri)this["url"]; }
			set { this["url"] = value; }
		}

		[ConfigurationProperty("communityId", IsRequired = false)]
		public int? CommunityId
		{
			get { return (int?)this["communityId"]; }
			set { this["communityId"] = value; }
		}
	}
}
