/*
 * Base wrapper around an IOM Item. Setting Item also captures its Innovator, which Apply needs.
 * Apply sends a copy of the item with the given action, while Apply<T> sends the stored item
 * itself and wraps the reply in a new T. Both throw ItemErrorException through AssertItem on an
 * error reply.
 */
using System;
using System.Diagnostics;
using System.Xml.Serialization;
using Aras.ConversionFramework.Exceptions;
using Aras.IOM;

namespace Aras.ConversionFramework.Models.DAL
{
	public abstract class ItemContext
	{
		private Item _pItem;
        protected ItemContext() { }
		protected Innovator Innovator { get; private set; }

        [XmlIgnore]
		public Item Item
		{
            get
            {
                return _pItem;
            }
			set
			{
                if (value == null)
                {
                    throw new ArgumentNullException("value");
                }

				Innovator = value.getInnovator();
				_pItem = value;
			}
		}

		public string ID
		{
			get { return Item.getID(); }
			set { Item.setID(value); }
		}

		internal string Type
		{
			get { return Item.getType(); }
		}

		internal LockStatus GetLockStatus()
		{
			return (LockStatus) Item.fetchLockStatus();
		}

		internal string ConfigID
		{
			get { return Item.getProperty("config_id", ""); }
		}

        internal void Apply(string action)
		{
			var item = Innovator.newItem();
			// Working on a copy leaves the stored Item's action and attributes unchanged.
			item.loadAML(Item.node.OuterXml);
			item.setAction(action);
			item.setAttribute("doGetItem", "0");

			var result = item.apply();
			AssertItem(result);
		}

		internal T Apply<T>(string action) where T : ItemContext, new()
		{
			Item.setAction(action);
			var result = Item.apply();
			AssertItem(result);
			return new T {Item = result};
		}

		internal static void AssertItem(Item item)
		{
			if(item.isError())
			{
				Trace.WriteLine(item.getErrorDetail());
				throw new ItemErrorException(item);
			}
		}
	}
}
