/*
 * Base for relationship wrappers. RelatedID wraps the related_id item in a new TRelated, or
 * returns null when related_id holds no item. SortOrder parses sort_order, so an unset or
 * non-numeric value makes int.Parse throw.
 */
using System.Globalization;
using Aras.IOM;

namespace Aras.ConversionFramework.Models.DAL
{
	internal class RelationshipItemContext<TSource, TRelated> : ItemContext
		where TSource : ItemContext, new()
		where TRelated : ItemContext, new()
	{
		internal TSource SourceID { get; set; }

		internal TRelated RelatedID
		{
			get
			{
                var relatedIdItem = Item.getPropertyItem("related_id");
                if (relatedIdItem == null)
                { 
                    return null;
                }
				return new TRelated
				{
					Item = relatedIdItem
				};
			}
			set { Item.setPropertyItem("related_id", value.Item); }
		}

		internal int SortOrder
		{
			get { return int.Parse(Item.getProperty("sort_order", ""), CultureInfo.InvariantCulture); }
			set { Item.setProperty("sort_order", value.ToString(CultureInfo.InvariantCulture)); }
		}
	}
}
