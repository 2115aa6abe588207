/*
 * Checks that SystemEvent.Fire hands the same input to each registered handler and answers with
 * the last handler's output. SystemEvent is built with mostly null arguments. Its handler
 * collection and fire strategy are placed in private fields by reflection instead of through
 * constructors. Handlers writes "name:type" into each result, so the final text shows which
 * handler answered and what item it saw.
 */
using System;
using System.Collections.Generic;
using System.Reflection;
using System.Runtime.Serialization;
using System.Xml;
using Aras.Server.Core;
using Xunit;

namespace Aras.Server.Tests
{
    public class SystemEventTests
    {
        /// <summary>
        /// Each handler answers its name and the type of the item it was given.
        /// </summary>
        private sealed class Handlers : IApplyItem
        {
            public void ApplyItem(XmlDocument inDom, XmlDocument outDom) { }
            public void ApplyMethod(XmlDocument inDom, XmlDocument outDom) { }

            public void ExecuteSystemEvent(CacheMethodInfo meth, XmlDocument inDom, XmlDocument outDom, EventSpecificData eventSpecificData, object eventData)
            {
                // Writes "method name:item type" into the result of outDom. After two handlers,
                // the test expects the second one's text, "second:User".
                XML.MakeBordersImplementation(outDom).InnerText = meth.Name + ":" + inDom.DocumentElement.GetAttribute("type");
            }
        }

        private static void Set(object target, string field, object value)
        {
            // Looks up a private instance field by name; GetField answers null for an unknown
            // name, and SetValue on that null throws NullReferenceException.
            target.GetType().GetField(field, BindingFlags.NonPublic | BindingFlags.Instance).SetValue(target, value);
        }

        [Fact]
        public void EveryHandlerOfAnEventGetsTheInputAndTheLastOneAnswers()
        {
            var handlers = new Handlers();
            var systemEvent = new SystemEvent(null, handlers, null, null, null, null, null);
            // GetUninitializedObject runs no constructor, so _handlerList, set next, is the only
            // state this collection has.
            var handlerList = FormatterServices.GetUninitializedObject(typeof(SystemEventHandlerCollection));
            Set(handlerList, "_handlerList", new List<CacheMethodInfo> { new CacheMethodInfo("M1", "first", null, "C#", "", "", ""), new CacheMethodInfo("M2", "second", null, "C#", "", "", "") });
            Set(systemEvent, "_pSystemEventHandlerCollection", handlerList);
            // The strategy is the non-public nested type ThrowOnFaultInOutDom, created through its
            // non-public constructor with the handlers object as its argument.
            Set(systemEvent, "_pFireSystemEventStrategy", Activator.CreateInstance(typeof(SystemEvent).GetNestedType("ThrowOnFaultInOutDom", BindingFlags.NonPublic),
                BindingFlags.NonPublic | BindingFlags.Instance, null, new object[] { handlers }, null));
            var inDom = XML.CreateNewXMLDocument("<Item type='User'/>");

            XmlDocument outDom = systemEvent.Fire(inDom, null);

            Assert.Equal("second:User", outDom.SelectSingleNode("//Result")?.InnerText);
            // Both handlers ran against inDom, and its item type is still User afterwards.
            Assert.Equal("User", inDom.DocumentElement.GetAttribute("type"));
        }
    }
}
