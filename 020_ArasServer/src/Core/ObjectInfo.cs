/*
 * Wraps an arbitrary value under a string key for the cache and reports that key as its only
 * dependency.
 */
using Aras.IOME;
using System;

namespace Aras.Server.Core
{
	[Serializable]
	internal class ObjectInfo : ICacheable
	{
		#region Internal interface
		public string Key
		{
			get;
			set;
		}

		public object Value
		{
			get;
			set;
		}
		#endregion Internal Interface


		#region ICacheable interface implementation
		public string[] GetGuidsItemDependsOn()
		{
			return new string[] { this.Key };
		}
		#endregion ICacheable interface implementation
	}
}
