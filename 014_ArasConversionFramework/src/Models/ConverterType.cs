/*
 * Wraps a converter type item and exposes only its name, which reads as an empty string when
 * absent.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using Aras.ConversionFramework.Models.DAL;

namespace Aras.ConversionFramework.Models {
	[Serializable]
	[SuppressMessage("Microsoft.Naming", "CA1724:TypeNamesShouldNotMatchNamespaces")]
	public class ConverterType : ItemContext {
		public ConverterType() {
		}

		public string Name {
			get { return Item.getProperty("name", ""); }
			set { Item.setProperty("name", value); }
		}
	}
}
