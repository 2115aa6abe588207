/*
 * Wraps a ConversionRule item: its numeric settings, its converter type and its event handler and
 * template relationships. It runs the rule-level handlers for an event by applying their related
 * methods in sort order.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using Aras.ConversionFramework.Models.DAL;

namespace Aras.ConversionFramework.Models {
	[Serializable]
	public class ConversionRule : ItemContext {
		public ConversionRule() {
			InitializeRelationships();
		}

		private void InitializeRelationships() {
			ConversionRuleEventHandlers = new RelationshipItemList<ConversionRuleEventHandler, ConversionRule, Method>(this, "ConversionRuleEventHandler");
			ConversionRuleEventTemplates = new RelationshipItemList<ConversionRuleEventTemplate, ConversionRule, Method>(this, "ConversionRuleEventTemplate");
		}

		/// <summary>
		/// These parse the stored text with the invariant culture. An absent property yields an
		/// empty string, which int.Parse rejects with FormatException. The task selection query
		/// reads timeout and delay as minutes and cutoff as hours.
		/// </summary>
		internal int Timeout { get { return int.Parse(Item.getProperty("timeout", ""), CultureInfo.InvariantCulture); } }
		internal int Cutoff { get { return int.Parse(Item.getProperty("cutoff", ""), CultureInfo.InvariantCulture); } }
		internal int Delay { get { return int.Parse(Item.getProperty("delay", ""), CultureInfo.InvariantCulture); } }

		public ConverterType ConverterType {
			get {
				return new ConverterType { Item = Item.getPropertyItem("converter_type") };
			}
			set {
				if (value == null) {
					throw new ArgumentNullException("value");
				}
				Item.setPropertyItem("converter_type", value.Item);
			}
		}

		internal RelationshipItemList<ConversionRuleEventHandler, ConversionRule, Method> ConversionRuleEventHandlers {
			get;
			private set;
		}

		internal RelationshipItemList<ConversionRuleEventTemplate, ConversionRule, Method> ConversionRuleEventTemplates {
			get;
			private set;
		}

		/// <summary>
		/// One request is built by copying inParam's AML and is reused for every matched handler,
		/// with only its action changed to the related method's name. processResultFunc sees each
		/// result, and the first false stops the chain and returns false; when no handler matches
		/// the result is true.
		/// </summary>
		internal bool ExecuteEventHandlers(ConversionRuleEventType eventType, Aras.IOM.Item inParam, Func<Aras.IOM.Item, bool> processResultFunc) {
			IEnumerable<ConversionRuleEventHandler> matchedEventHandlers =
				ConversionRuleEventHandlers.Where(
				                                       handler => handler.EventType == eventType).OrderBy(
				                                       	handler => handler.SortOrder);
			Aras.IOM.Item request = Innovator.newItem();
			request.loadAML(inParam.node.OuterXml);
			foreach (ConversionRuleEventHandler conversionRuleEventHandler in matchedEventHandlers) {
				request.setAction(conversionRuleEventHandler.RelatedID.Name);
				Aras.IOM.Item result = request.apply();
				if (!processResultFunc(result)) {
					return false;
				}
			}
			return true;
		}
	}
}
