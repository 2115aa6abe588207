/*
 * Turns an incoming event into ConversionTask items. When the AML in eventArg is itself a
 * ConversionTask, its file ID, file type and rule ID are checked, that one enabled rule is loaded,
 * and the task is created if the rule's OnTaskCreating handlers agree. Otherwise the File named by
 * fileId is fetched, and a task is created for each enabled rule matching the file's type that
 * passes the same test. Creating a task copies the rule's event templates into task handlers, adds
 * a fallback OnConvert handler when the templates gave none, and then adds the task.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Globalization;
using System.Linq;
using System.Security;
using System.Xml;
using Aras.ConversionFramework.Exceptions;
using Aras.ConversionFramework.Models;
using Aras.ConversionFramework.Models.DAL;
using Aras.IOM;

namespace Aras.ConversionFramework.Management
{
    public class InnovatorConversionManager
    {
        private const string DefaultVaultId = "67BBB9204FE84A8981ED8313049BA06C";
        private string defaultVaultID = DefaultVaultId; // CreateConversionTask.RedefineDefaultVaultIdForObject sets it by this name
        /// <summary>
        /// Built from the connection given to the constructor; every query and every new item in
        /// this class goes through it.
        /// </summary>
        private readonly Innovator _innovator;

        public InnovatorConversionManager(IServerConnection serverConnection)
        {
            _innovator = new Innovator(serverConnection);
        }

        [SuppressMessage("Microsoft.Design", "CA1031:DoNotCatchGeneralExceptionTypes")]
        [SuppressMessage("Microsoft.Design", "CA1059:MembersShouldNotExposeCertainConcreteTypes", MessageId = "System.Xml.XmlNode")]
        public void ProcessRequest(string fileId, XmlDocument eventArg)
        {
            if (eventArg == null)
            {
                throw new ArgumentNullException("eventArg");
            }

            var item = _innovator.newItem();
            // getType below reads the type attribute of this loaded copy of the event's AML.
            item.loadAML(eventArg.OuterXml);

            if (item.getType() == "ConversionTask")
            {
                // The checks that follow read FileID and FileType through this wrapper around the
                // loaded event item, so the event AML must carry them.
                var task = new ConversionTask
                {
                    Item = item,
                    Status = ConversionTaskStatusType.NotStarted
                };

                if (string.IsNullOrEmpty(task.FileID))
                {
                    throw new InvalidOperationException(
                        "The file ID property cannot be null.");
                }
                if (string.IsNullOrEmpty(task.FileType))
                {
                    throw new InvalidOperationException(
                        "The file type property cannot be null.");
                }

                var ruleId = item.getProperty("rule_id");
                if (string.IsNullOrEmpty(ruleId))
                {
                    throw new InvalidOperationException(
                        "The rule ID property cannot be null.");
                }

                // Throws Exception if rule is disabled.
                var rule = GetConversionRule(task.FileType, ruleId);
                task.Rule = rule;
                // The task is added only when ExecuteEventHandlers returns true; each
                // OnTaskCreating handler result is judged by whether its text is "1".
                var needCreateCTask = rule.ExecuteEventHandlers(
                    ConversionRuleEventType.OnTaskCreating, item,
                    result => result.getResult() == "1");
                
                if (needCreateCTask)
                    CreateConversionTask(task, rule);
            }
            else
            {
                // Here fileId is required, so a null or empty value throws.
                if (string.IsNullOrEmpty(fileId))
                {
                    throw new ArgumentNullException("fileId");
                }

                var query =
                    @"
				<AML>
					<Item type='File' id='{0}' action='get'>
						<Relationships>
							<Item type='Located' action='get'>
								<related_id>
									<Item type='Vault' action='get'/>
								</related_id>
							</Item>
						</Relationships>
					</Item>
				</AML>";
                // SecurityElement.Escape turns characters such as ' < & into XML entities, so the
                // id cannot end the quoted attribute early.
                query = string.Format(CultureInfo.InvariantCulture, query, SecurityElement.Escape(fileId));
                var fileItem = _innovator.applyAML(query);
                // Throws ItemErrorException when the get fails, for example when no File has this
                // id.
                ItemContext.AssertItem(fileItem);

                var file = new File {Item = fileItem};
                // File is not associated with the conversion rule, just skip.
                if (string.IsNullOrEmpty(file.FileType))
                {
                    return;
                }

                // GetConversionRule is an iterator, so its query runs only when this foreach
                // starts, and rules are produced one by one.
                var rules = GetConversionRule(file.FileType);
                foreach (var rule in rules)
                {
                    // The handlers receive the item loaded from eventArg, not fileItem; only the
                    // file's ID and type go into the new task.
                    var createCTask = rule.ExecuteEventHandlers(
                        ConversionRuleEventType.OnTaskCreating, item,
                        result => result.getResult() == "1");
                    if (createCTask)
                    {
                        CreateConversionTask(file.ID, file.FileType, rule);                        
                    }
                }
            }
        }

        /// <summary>
        /// Returns enabled rules that have an enabled ConversionRuleFileType whose related_id is
        /// this file type. The query also fetches the rule's event handler and event template
        /// relationships, so those are in hand without another query.
        /// </summary>
        private IEnumerable<ConversionRule> GetConversionRule(string fileTypeId)
        {
            var query =
                @"
			<AML>
				<Item type='ConversionRule' action='get' select='converter_type'>
					<Relationships>
						<Item type='ConversionRuleFileType' action='get' select='related_id'>
							<related_id>{0}</related_id>
							<enabled>1</enabled>
						</Item>
						<Item type='ConversionRuleEventHandler' action='get'>
						</Item>
						<Item type='ConversionRuleEventTemplate' action='get'>
						</Item>
					</Relationships>
					<enabled>1</enabled>
				</Item>
			</AML>";
            query = string.Format(CultureInfo.InvariantCulture, query, SecurityElement.Escape(fileTypeId));
            var items = _innovator.applyAML(query);

            for (var i = 0; i < items.getItemCount(); i++)
            {
                yield return new ConversionRule
                {
                    Item = items.getItemByIndex(i)
                };
            }
        }

        /// <summary>
        /// Same query as the overload above, but narrowed to one rule id. An error reply throws
        /// ItemErrorException; otherwise the first returned item is wrapped.
        /// </summary>
        private ConversionRule GetConversionRule(string fileTypeId, string ruleId)
        {
            var query =
                @"
			<AML>
				<Item type='ConversionRule' action='get' id='{0}' select='converter_type'>
					<Relationships>
						<Item type='ConversionRuleFileType' action='get' select='related_id'>
							<related_id>{1}</related_id>
							<enabled>1</enabled>
						</Item>
						<Item type='ConversionRuleEventHandler' action='get'>
						</Item>
						<Item type='ConversionRuleEventTemplate' action='get'>
						</Item>
					</Relationships>
					<enabled>1</enabled>
				</Item>
			</AML>";
            // The placeholders run in the opposite order to the parameters: ruleId fills {0}, the
            // item id, and fileTypeId fills {1}, the related_id.
            query = string.Format(CultureInfo.InvariantCulture, query, SecurityElement.Escape(ruleId), SecurityElement.Escape(fileTypeId));
            var items = _innovator.applyAML(query);

            if (items.isError())
            {
                throw new ItemErrorException(items.getErrorString());
            }

            return new ConversionRule
            {
                Item = items.getItemByIndex(0)
            };
        }

        [SuppressMessage("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
        private string GetDefaultVaultId()
        {
            return defaultVaultID;
        }

        [SuppressMessage("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
        private void CreateDiscardedConversionTask(string fileId, string fileType, ConversionRule rule, string error)
        {
            var ctask = new ConversionTask
            {
                Item = _innovator.newItem("ConversionTask"), 
                Rule = rule,
                FileID = fileId,
                FileType = fileType,
                Status = ConversionTaskStatusType.Discarded,
                Error = error
            };

            ctask.Apply("add");
        }

        /// <summary>
        /// Used for a task built from eventArg; the item and rule are already set, so it only needs
        /// the handlers added.
        /// </summary>
        internal void CreateConversionTask(ConversionTask ctask, ConversionRule rule)
        {
            InitializeConversionTask(ctask, rule);
        }

        /// <summary>
        /// Builds a new NotStarted ConversionTask item for one file and rule before handlers are
        /// attached.
        /// </summary>
        internal void CreateConversionTask(string fileId, string fileType, ConversionRule rule)
        {
            var ctask = new ConversionTask
            {
                Item = _innovator.newItem("ConversionTask"),
                Rule = rule,
                FileID = fileId,
                FileType = fileType,
                Status = ConversionTaskStatusType.NotStarted
            };

            InitializeConversionTask(ctask, rule);
        }

        /// <summary>
        /// Copies every event template into a NotStarted handler with zero attempts, keeps at most
        /// one OnConvert handler, ensures that one exists, and adds the task.
        /// </summary>
        private void InitializeConversionTask(ConversionTask ctask, ConversionRule rule)
        {
            // Holds the highest sort order among the copied templates, so the fallback OnConvert
            // handler can be placed after all of them.
            int maxSorrOrder = 0;

            foreach (var rtemplate in rule.ConversionRuleEventTemplates)
            {
                if (rtemplate.EventType == ConversionTaskEventType.OnConvert)
                {
                    // Only the first OnConvert template in enumeration order is kept. For example,
                    // with OnConvert templates at 10 and 20, the one at 20 is skipped, and its
                    // order is not counted in maxSorrOrder either, because continue comes before
                    // the max check.
                    if (ctask.ConversionTaskEventHandlers.Any(handler => handler.EventType == ConversionTaskEventType.OnConvert))
                    {
                        continue; // Only one OnConvert event handler is allowed.    
                    }                    
                }

                var taskHandler = new ConversionTaskEventHandler
                {
                    Item = _innovator.newItem("ConversionTaskEventHandler", "add"),
                    Status = ConversionTaskHandlerStatusType.NotStarted,
                    EventType = rtemplate.EventType,
                    LockDependencies = rtemplate.LockDependencies,
                    RelatedID = rtemplate.RelatedID,
                    SortOrder = rtemplate.SortOrder,
                    ExecutionAttempts = 0
                };

                if (rtemplate.SortOrder > maxSorrOrder)
                {
                    maxSorrOrder = rtemplate.SortOrder;
                }

                ctask.ConversionTaskEventHandlers.Add(taskHandler);
            }

            // Runs only when no template supplied an OnConvert handler, including when the rule
            // has no templates at all.
            if (ctask.ConversionTaskEventHandlers.All(handler => handler.EventType != ConversionTaskEventType.OnConvert))
            {
                var tempMethod = new Method
                {
                    Item = _innovator.newItem("Method", "get"),
                    ID = "9F6ABD00E4AC4A62A0ACE212EC152B68",
                };

                // Apply<Method> sends the get and wraps the reply in a new Method. If the method
                // cannot be fetched, ItemErrorException ends the task creation before anything is
                // added.
                tempMethod = tempMethod.Apply<Method>("get");
                // The fallback handler sorts after every template. For example, a highest template
                // order of 30 gives 158, and with no templates it gives 128.
                var handler = new ConversionTaskEventHandler
                {
                    Item = _innovator.newItem("ConversionTaskEventHandler", "add"),
                    Status = ConversionTaskHandlerStatusType.NotStarted,
                    EventType = ConversionTaskEventType.OnConvert,
                    LockDependencies = false,
                    ExecutionAttempts = 0,
                    RelatedID = tempMethod,
                    SortOrder = maxSorrOrder + 128
                };

                ctask.ConversionTaskEventHandlers.Add(handler);
            }

            // A single add call is sent from a copy of the task's AML with doGetItem set to 0, so
            // the only thing checked in the reply is whether it is an error.
            ctask.Apply("add");            
        }
    }
}
