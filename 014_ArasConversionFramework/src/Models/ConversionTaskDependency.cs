/*
 * Typed view of a ConversionTask relationship with no related item. It reads and writes
 * dependency_type and dependency_id as strings, and its getters return an empty string when the
 * property is unset.
 */
using System.Diagnostics.CodeAnalysis;
using Aras.ConversionFramework.Models.DAL;

namespace Aras.ConversionFramework.Models
{
	[SuppressMessage("Microsoft.Performance", "CA1812:AvoidUninstantiatedInternalClasses")]
	internal class ConversionTaskDependency : RelationshipItemContext<ConversionTask, NoRelated>
	{
		internal string DependencyType
		{
			get { return Item.getProperty("dependency_type", ""); }
			set { Item.setProperty("dependency_type", value); }
		}

		internal string DependencyID
		{
			get { return Item.getProperty("dependency_id", ""); }
			set { Item.setProperty("dependency_id", value); }
		}
	}
}
