/*
 * Holds the date of the last feature tree update, stored as XML by XmlSerializer.
 */
using System;

namespace Aras.Server.Core
{
	[Serializable]
	public class FeatureTreeInfo
	{
		public DateTime? modified_on;
		public FeatureTreeInfo()
		{
			this.modified_on = null;
		}
	}
}
