/*
 * Binds a configuration section whose required preferences element holds a list of replace
 * entries. Each entry has a unique key and required test, what and with strings. While the section
 * is parsed, the collection creates ReplaceElement instances and keys them by their key attribute.
 * Callers can read the entries by index or enumerate them as a typed sequence with LINQ.
 */
using System.Configuration;
using System.Linq;
using System.Diagnostics.CodeAnalysis;

namespace Aras.Client.Core
{
	[SuppressMessage("Microsoft.Naming", "CA1702:CompoundWordsShouldBeCasedCorrectly", MessageId = "FireFox")]
	public class FireFoxConfigurationSection : ConfigurationSection
	{
		[ConfigurationProperty("preferences", IsRequired = true)]
		public PreferenceElementsCollection PreferenceElements
		{
			// The as cast yields null rather than throwing if the stored value is not this
			// collection type.
			get { return this["preferences"] as PreferenceElementsCollection; }
		}
	}

	[ConfigurationCollection(typeof(ReplaceElement), AddItemName = "replace")]
	public class PreferenceElementsCollection : ConfigurationElementCollection, System.Collections.Generic.IEnumerable<ReplaceElement>
	{
		protected override ConfigurationElement CreateNewElement()
		{
			return new ReplaceElement();
		}

		protected override object GetElementKey(ConfigurationElement element)
		{
			// Only ReplaceElement instances come from CreateNewElement; any other element type
			// would get a null key.
			var configurationElement = element as ReplaceElement;
			if (configurationElement != null)
				return configurationElement.Key;
			return null;
		}

		public ReplaceElement this[int index]
		{
			get { return BaseGet(index) as ReplaceElement; }
		}

		#region Implementation of IEnumerable<ReplaceElement>

		System.Collections.Generic.IEnumerator<ReplaceElement> System.Collections.Generic.IEnumerable<ReplaceElement>.GetEnumerator()
		{
			// Yields entries by index from 0 to Count-1, so three entries come back as this[0],
			// this[1] and this[2], in file order.
			return Enumerable.Range(0, Count).Select(i => this[i]).GetEnumerator();
		}

		#endregion
	}

	public class ReplaceElement : ConfigurationElement
	{
		[ConfigurationProperty("key", IsKey = true, IsRequired = true)]
		public string Key
		{
			get { return this["key"] as string; }
			set { this["key"] = value; }
		}
		[ConfigurationProperty("test", IsRequired = true)]
		public string Test
		{
			get { return this["test"] as string; }
			set { this["test"] = value; }
		}

		[ConfigurationProperty("what", IsRequired = true)]
		public string What
		{
			get { return this["what"] as string; }
			set { this["what"] = value; }
		}
		[ConfigurationProperty("with", IsRequired = true)]
		public string With
		{
			get { return this["with"] as string; }
			set { this["with"] = value; }
		}
	}
}
