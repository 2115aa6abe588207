/*
 * Relationship from a conversion rule to a method, holding a task event type and a
 * lock_dependencies flag stored as "0" or "1".
 */
using System;
using System.Diagnostics.CodeAnalysis;

namespace Aras.ConversionFramework.Models {
	[SuppressMessage("Microsoft.Performance", "CA1812:AvoidUninstantiatedInternalClasses")]
	internal class ConversionRuleEventTemplate : DAL.RelationshipItemContext<ConversionRule, Method>  {
		internal bool LockDependencies {
			get {
				// Any other stored value, including an empty or missing one, throws
				// InvalidOperationException.
				switch (Item.getProperty("lock_dependencies", "")) {
					case "0":
						return false;
					case "1":
						return true;
				}
				throw new InvalidOperationException("lock_dependencies");
			}
			set { Item.setProperty("lock_dependencies", value ? "1" : "0"); }
		}

		internal ConversionTaskEventType EventType {
			get { return (ConversionTaskEventType)Enum.Parse(typeof(ConversionTaskEventType), Item.getProperty("event_type")); }
			set { Item.setProperty("event_type", value.ToString()); }
		}
	}
}
