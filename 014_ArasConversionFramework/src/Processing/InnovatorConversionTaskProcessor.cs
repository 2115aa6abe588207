/*
 * Picks conversion tasks from the server and runs them one after another.
 * StartAvailableNumberOfTasks subtracts the tasks already busy converting from the requested
 * maximum. When at least one slot remains, it fetches that many eligible unlocked tasks and calls
 * Process on each. A failure in one task is traced and does not stop the rest.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Diagnostics.CodeAnalysis;
using System.Globalization;
using Aras.ConversionFramework.Models;
using Aras.IOM;

namespace Aras.ConversionFramework.Processing {
	internal class InnovatorConversionTaskProcessor {
		private readonly Innovator _innovator;

		internal InnovatorConversionTaskProcessor(IServerConnection serverConnection) {
			_innovator = new Innovator(serverConnection);
		}

		/// <summary>
		/// For example, maxCount 4 with three tasks busy gives one slot; with four or more busy,
		/// the count is zero or negative and nothing starts.
		/// </summary>
		internal void StartAvailableNumberOfTasks(int maxCount) {
			int availableCount = GetAvailableTaskCount(maxCount);

			if (availableCount >= 1) {
				ProcessConversionTask(availableCount);
			}
		}

		// It requires the general catch, since any failure in a threads won't be explicit to the main thread operations
		[SuppressMessage("Microsoft.Design", "CA1031:DoNotCatchGeneralExceptionTypes")]
		internal void ProcessConversionTask(int count) {
			IEnumerable<ConversionTask> conversionTaskForProcess = GetConversionTaskForProcess(count);
			foreach (ConversionTask conversionTask in conversionTaskForProcess) {
				try {
					conversionTask.Process();
				} catch (Exception ex) {
					Trace.WriteLine(ex.ToString(), "ConversionTask.Process");

					//The conversion task itself could fail, under normal conditions the error is internal if it happens, so we just trace it
				}
			}
		}

		/// <summary>
		/// Returns a lazy sequence, so the AML query runs only when enumeration starts. It selects
		/// up to count unlocked tasks, newest first, that match one of four cases. The first is
		/// NotStarted. The second is InProgress with an OnConvert handler that has Succeeded, or
		/// that is still InProgress more than the rule's timeout minutes past its finished_on. The
		/// third is Failed with a failed handler whose finished_on is more than the rule's delay
		/// minutes ago. The fourth is InProgress or Failed with an InProgress or Failed handler
		/// started more than cutoff hours ago.
		/// </summary>
		private IEnumerable<ConversionTask> GetConversionTaskForProcess(int count) {
			const string aml =
@"
			<AML>
				<Item type=""ConversionTask"" action=""get"" orderBy=""created_on desc"" page=""1"" pagesize=""{0}"" where=""CONVERSIONTASK.ID in (SELECT distinct ctask.id FROM CONVERSIONTASK ctask
				INNER JOIN CONVERSIONRULE crule ON crule.ID = ctask.RULE_ID
				INNER JOIN CONVERSIONTASKEVENTHANDLER ceventhandler ON ceventhandler.SOURCE_ID = ctask.id
				WHERE 
					ctask.STATUS = 'NotStarted'
					OR
					(
						ctask.STATUS = 'InProgress'
						AND
						ceventhandler.EVENT_TYPE = 'OnConvert'
						AND
						(ceventhandler.STATUS = 'Succeeded' 
						OR
						(
							ceventhandler.STATUS = 'InProgress' 
							AND 
							DATEADD(MINUTE, crule.TIMEOUT, ceventhandler.FINISHED_ON) &lt; GETUTCDATE()
						))
					)
					OR
					(
						ctask.STATUS = 'Failed'
						AND
						ceventhandler.STATUS = 'Failed'
						AND 
						DATEADD(MINUTE, crule.DELAY, ceventhandler.FINISHED_ON) &lt; GETUTCDATE()
					)
					OR
					(
						(
							ctask.STATUS = 'InProgress'
							OR
							ctask.STATUS = 'Failed'
						)
						AND 
						(
							ceventhandler.STATUS = 'InProgress' 
							OR
							ceventhandler.STATUS = 'Failed' 
						)
						AND
						DATEADD(HOUR, crule.CUTOFF, ceventhandler.STARTED_ON) &lt; GETUTCDATE()
					))"">
					<locked_by_id condition=""is null""></locked_by_id>
					<rule_id>
						<Item type=""ConversionRule"" action=""get"" select=""cutoff,delay,timeout,converter_type"">
							<converter_type>
								<Item type=""ConverterType"" action=""get"" select=""name"" />
							</converter_type>
							<Relationships>
								<Item type=""ConversionRuleFileType"" action=""get"" select=""name, id, options, related_id""/>
							</Relationships>
						</Item>
					</rule_id>
					<Relationships>
						<Item type=""ConversionTaskEventHandler"" action=""get""/>
						<Item type=""ConversionTaskDependency"" action=""get""/>
						<Item type=""ConversionTaskResult"" action=""get""/>
					</Relationships>
				</Item>
			</AML>";
			// count is the only format argument and fills the page size.
			Item conversionTaskHandlerItemList = _innovator.applyAML(string.Format(CultureInfo.InvariantCulture, aml, count));
			for (int i = 0; i < conversionTaskHandlerItemList.getItemCount(); i++) {
				yield return new ConversionTask { Item = conversionTaskHandlerItemList.getItemByIndex(i) };
			}
		}

		/// <summary>
		/// Counts InProgress tasks that have an OnConvert handler still InProgress or NotStarted,
		/// and returns the requested count minus that number, which can be negative.
		/// </summary>
		private int GetAvailableTaskCount(int requestedCount) {
			Item tasksInprogress = _innovator.newItem("ConversionTask", "get");
			tasksInprogress.setProperty("status", "InProgress");
			Item handlersInProgressForConvert = _innovator.newItem("ConversionTaskEventHandler", "get");
			handlersInProgressForConvert.setProperty("event_type", "OnConvert");
			handlersInProgressForConvert.setProperty("status", "'InProgress','NotStarted'");
			handlersInProgressForConvert.setPropertyAttribute("status", "condition", "in");
			tasksInprogress.addRelationship(handlersInProgressForConvert);
			Item tasks = tasksInprogress.apply();
			return requestedCount - tasks.getItemCount();
		}
	}
}
