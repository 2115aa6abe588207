/*
 * Supplies the update-check interval in hours: the base returns 24, while the wrapper reads
 * Interval by reflection from one instance of a given type, built with its public parameterless
 * constructor.
 */
using System;
using System.ComponentModel.Design;
using System.Reflection;
using System.Web;
using System.Web.Caching;
using System.Web.Compilation;
using System.Xml.XPath;
using Aras.Common.Cryptography;
using Aras.Common.Service;
using Aras.Utils;

namespace Aras.Server.Core
{
	public class UpdateCheckSettings
	{
		internal const int DefaultInterval = 24;

		public virtual int Interval
		{
			get { return DefaultInterval; }
		}
	}

	internal class UpdateCheckSettingsWrapper : UpdateCheckSettings
	{
		public UpdateCheckSettingsWrapper(Type type)
		{
			instance = type.GetConstructor(Type.EmptyTypes).Invoke(null);

			// Needs a public int Interval property, which is read afresh on each access.
			property_get_Interval = type.GetProperty("Interval", typeof(int));
		}

		public override int Interval
		{
			get { return (int)property_get_Interval.GetValue(instance, null); }
		}

		private object instance;
		private System.Reflection.PropertyInfo property_get_Interval;
	}
}
