/*
 * Typed view of a ConversionTask relationship with no related item. It exposes file_id and kind as
 * strings, and each getter falls back to an empty string when the property is unset.
 */
using System.Diagnostics.CodeAnalysis;
using Aras.ConversionFramework.Models.DAL;

namespace Aras.ConversionFramework.Models {
	[SuppressMessage("Microsoft.Performance", "CA1812:AvoidUninstantiatedInternalClasses")]
	internal class ConversionTaskResult : RelationshipItemContext<ConversionTask, NoRelated> {
		internal string FileID {
			get { return Item.getProperty("file_id", ""); }
			set { Item.setProperty("file_id", value); }
		}

		internal string Kind {
			get { return Item.getProperty("kind", ""); }
			set { Item.setProperty("kind", value); }
		}
	}
}
