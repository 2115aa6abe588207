/*
 * Relationship from a conversion rule to a method that stores its event type as the enum name;
 * Enum.Parse throws when the stored text names no member.
 */
using System;
using System.Diagnostics.CodeAnalysis;

namespace Aras.ConversionFramework.Models {
	[SuppressMessage("Microsoft.Performance", "CA1812:AvoidUninstantiatedInternalClasses")]
	internal class ConversionRuleEventHandler : DAL.RelationshipItemContext<ConversionRule, Method> {
		internal ConversionRuleEventType EventType {
			get { return (ConversionRuleEventType)Enum.Parse(typeof(ConversionRuleEventType), Item.getProperty("event_type")); }
			set { Item.setProperty("event_type", value.ToString()); }
		}
	}
}
