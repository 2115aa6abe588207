/*
 * Runs conversion tasks through a single pass of the processor against AmlConnection, with each
 * task and its event handlers built as AML strings. After each run the test reads what the server
 * recorded: the methods called on the task in order, the lock and unlock calls, and the task as
 * last saved. The later tests call OnConvertCompleted directly on a loaded task, and the last one
 * starts and stops the processing cycle. Times are set relative to the current UTC time, so the
 * delay, timeout and cutoff checks fire or wait as each test intends.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Threading;
using System.Xml;
using Aras.ConversionFramework.Converter;
using Aras.ConversionFramework.Exceptions;
using Aras.ConversionFramework.Models;
using Aras.ConversionFramework.Processing;
using Aras.IOM;
using Xunit;

namespace Aras.ConversionFramework.Tests
{
	/// <summary>
	/// The processing of conversion tasks as the processing cycle runs it, against a server that
	/// answers from the given AML. The rule allows a timeout of 10 minutes, a cutoff of 24 hours and
	/// a delay of 5 minutes between attempts.
	/// </summary>
	public class ConversionTaskTests
	{
		/// <summary>
		/// Gives the UTC time that many minutes back, with no zone suffix. For example, Ago(60) is
		/// one hour before now.
		/// </summary>
		private static string Ago(int minutes)
		{
			return DateTime.UtcNow.AddMinutes(-minutes).ToString("yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture);
		}

		/// <summary>
		/// The ids T1, F1 and R1 are fixed so that answer matches can rely on them. The
		/// relationships are concatenated in the order given, so any reordering is done by the
		/// processor.
		/// </summary>
		internal static string Task(string status, params string[] relationships)
		{
			return "<Item type='ConversionTask' id='T1'><status>" + status + "</status><file_id>F1</file_id><started_on>" + Ago(60) + "</started_on>" +
				"<rule_id><Item type='ConversionRule' id='R1'><timeout>10</timeout><cutoff>24</cutoff><delay>5</delay></Item></rule_id>" +
				"<Relationships>" + string.Concat(relationships) + "</Relationships></Item>";
		}

		/// <summary>
		/// By default a handler has not started, has no attempts, and was started and finished now.
		/// Its Method item gets the id "M" plus the handler id.
		/// </summary>
		private static string Handler(string id, string eventType, int sortOrder, string method, string status = "NotStarted", int attempts = 0,
			int startedMinutesAgo = 0, int finishedMinutesAgo = 0, string lockDependencies = "0")
		{
			return "<Item type='ConversionTaskEventHandler' id='" + id + "'><event_type>" + eventType + "</event_type><status>" + status + "</status>" +
				"<sort_order>" + sortOrder + "</sort_order><execution_attempt>" + attempts + "</execution_attempt><lock_dependencies>" + lockDependencies + "</lock_dependencies>" +
				"<started_on>" + Ago(startedMinutesAgo) + "</started_on><finished_on>" + Ago(finishedMinutesAgo) + "</finished_on>" +
				"<related_id><Item type='Method' id='M" + id + "'><name>" + method + "</name></Item></related_id></Item>";
		}

		/// <summary>One pass of the processing cycle (at most one task), with the server's answers.</summary>
		private static AmlConnection Run(string task, params (string, string)[] answers)
		{
			// The test's own answers come first because AmlConnection uses the first pair that
			// matches. The request containing pagesize gets the task back, and a get that filters
			// on InProgress status gets an empty Result.
			var server = new AmlConnection(answers.Concat(new[] { ("pagesize", task), ("action=\"get\"><status>InProgress", "") }).ToArray());
			new InnovatorConversionTaskProcessor(server).StartAvailableNumberOfTasks(1);
			return server;
		}

		/// <summary>The server methods run on the task, in order.</summary>
		private static string[] Methods(AmlConnection server)
		{
			// With these plain item actions excluded, the remaining actions on ConversionTask
			// items are the names of the server methods the handlers ran.
			string[] actions = { "get", "lock", "unlock", "update" };
			return server.Items.Where(i => i.GetAttribute("type") == "ConversionTask" && !actions.Contains(i.GetAttribute("action")))
				.Select(i => i.GetAttribute("action")).ToArray();
		}

		/// <summary>The task as it was last saved.</summary>
		private static XmlElement Saved(AmlConnection server)
		{
			// Last is used because a pass may save the task several times.
			return server.Items.Last(i => i.GetAttribute("type") == "ConversionTask" && i.GetAttribute("action") == "update");
		}

		private static string HandlerValue(XmlElement task, string id, string name)
		{
			// A handler id missing from the task makes SelectSingleNode return null, so the
			// InnerText read throws.
			return task.SelectSingleNode("Relationships/Item[@id='" + id + "']/" + name).InnerText;
		}

		private static string HandlerError(AmlConnection server)
		{
			// Single requires exactly one error item to have been sent in the run.
			return server.Items.Single(i => i.GetAttribute("type") == "ConversionTaskHandlerError")["error_message"].InnerText;
		}

		internal static ConversionTask Load(IServerConnection server, string task)
		{
			// This builds the task without running the processor, so OnConvertCompleted can be
			// called on it directly.
			Item item = IomFactory.CreateInnovator(server).newItem();
			item.loadAML(task);
			return new ConversionTask { Item = item };
		}

		[Fact]
		public void HandlersRunByEventThenSortOrderUntilTheConversionIsStartedAndTheRestAfterItSucceeded()
		{
			// The handlers are listed out of order on purpose. The expected order is the start
			// handler, then the before-convert handlers by sort order 5 then 30, then the convert
			// handler, with the after-convert handler left for later.
			var server = Run(Task("NotStarted",
				Handler("H1", "OnAfterConvert", 10, "Publish"),
				Handler("H2", "OnStartTaskProcessing", 20, "Prepare"),
				Handler("H3", "OnBeforeConvert", 30, "CheckB"),
				Handler("H4", "OnBeforeConvert", 5, "CheckA"),
				Handler("H5", "OnConvert", 40, "Convert")));

			Assert.Equal(new[] { "Prepare", "CheckA", "CheckB", "Convert" }, Methods(server));
			// Both before-convert handlers are locked in one request, listed in sort order.
			Assert.Contains(server.Items, i => i.GetAttribute("action") == "lock" && i.GetAttribute("idlist") == "H4,H3");
			Assert.Equal("ConversionTask:lock", server.Calls[2]);
			Assert.Equal("ConversionTask:unlock", server.Calls.Last());
			XmlElement task = Saved(server);
			Assert.Equal("InProgress", task["status"].InnerText);
			// The convert handler stays InProgress, because starting the conversion does not
			// finish it.
			Assert.Equal("InProgress", HandlerValue(task, "H5", "status"));
			Assert.Equal("Succeeded", HandlerValue(task, "H4", "status"));

			// Once the convert handler has succeeded, only the after-convert handler still runs,
			// and the whole task then succeeds.
			server = Run(Task("InProgress",
				Handler("H1", "OnAfterConvert", 10, "Publish"),
				Handler("H2", "OnStartTaskProcessing", 20, "Prepare", "Succeeded", 1, 30, 30),
				Handler("H5", "OnConvert", 40, "Convert", "Succeeded", 1, 30, 1)));

			Assert.Equal(new[] { "Publish" }, Methods(server));
			Assert.Equal("Succeeded", Saved(server)["status"].InnerText);
		}

		[Fact]
		public void AFailingHandlerFailsTheTaskAndIsRetriedOnlyAfterTheDelay()
		{
			// The fault answer makes the Prepare method call come back as a SOAP fault.
			var server = Run(Task("NotStarted", Handler("H1", "OnStartTaskProcessing", 1, "Prepare")), ("action=\"Prepare\"", "Fault:The disk is full"));

			Assert.Equal("Failed", Saved(server)["status"].InnerText);
			Assert.Equal("Failed", HandlerValue(Saved(server), "H1", "status"));
			Assert.Contains("The disk is full", HandlerError(server));

			// The handler finished 1 minute ago, which is within the 5-minute delay, so it is not
			// retried.
			server = Run(Task("Failed", Handler("H1", "OnStartTaskProcessing", 1, "Prepare", "Failed", 1, 60, 1)));
			Assert.Empty(Methods(server));

			// It finished 10 minutes ago, past the 5-minute delay, so it runs again and its
			// attempt count rises from 1 to 2.
			server = Run(Task("Failed", Handler("H1", "OnStartTaskProcessing", 1, "Prepare", "Failed", 1, 60, 10)));
			Assert.Equal(new[] { "Prepare" }, Methods(server));
			Assert.Equal("2", HandlerValue(Saved(server), "H1", "execution_attempt"));
			Assert.Equal("Succeeded", Saved(server)["status"].InnerText);
		}

		[Fact]
		public void AConversionPastTheTimeoutFailsTheTask()
		{
			// The convert handler's finish time is 20 minutes back, past the 10-minute timeout, so
			// the task fails without running any method.
			var server = Run(Task("InProgress", Handler("H1", "OnConvert", 1, "Convert", "InProgress", 1, 60, 20)));

			Assert.Empty(Methods(server));
			Assert.Equal("Failed", Saved(server)["status"].InnerText);
			Assert.Equal("Failed", HandlerValue(Saved(server), "H1", "status"));
			Assert.Contains("timeout", HandlerError(server));
		}

		[Fact]
		public void AWaitingHandlerKeepsItsFinishTimeSoThatItsDelayAndTimeoutRunOut()
		{
			foreach (string status in new[] { "Failed", "InProgress" })
			{
				// A finish time 2 minutes back is under both the 5-minute delay and the 10-minute
				// timeout, so both statuses keep waiting.
				string task = Task(status, Handler("H1", "OnConvert", 1, "Convert", status, 1, 60, 2));

				var server = Run(task);

				Assert.Empty(Methods(server));
				// The saved finished_on must be the exact text placed in the task, so the clock
				// keeps running from the original finish.
				Assert.Contains("<finished_on>" + HandlerValue(Saved(server), "H1", "finished_on") + "</finished_on>", task);
			}
		}

		[Fact]
		public void AHandlerPastTheCutoffDiscardsTheTask()
		{
			// The handler started 25 hours ago, beyond the 24-hour cutoff, so the task is
			// discarded even though the handler itself stays Failed.
			var server = Run(Task("Failed", Handler("H1", "OnBeforeConvert", 1, "Check", "Failed", 3, 25 * 60, 10)));

			Assert.Empty(Methods(server));
			Assert.Equal("Discarded", Saved(server)["status"].InnerText);
			Assert.Equal("Failed", HandlerValue(Saved(server), "H1", "status"));
			Assert.Contains("cutoff", HandlerError(server));
		}

		[Fact]
		public void DependenciesAreLockedInOneRequestGroupedByTypeAndARefusedLockFailsTheTask()
		{
			Func<string, string, string> dependency = (type, id) =>
				"<Item type='ConversionTaskDependency' id='D" + id + "'><dependency_type>" + type + "</dependency_type><dependency_id>" + id + "</dependency_id></Item>";
			// The Part dependencies are split by a Document dependency. The expected grouping is
			// by type in first-seen order: "Part P1,P2" then "Document D1".
			string task = Task("NotStarted", dependency("Part", "P1"), dependency("Document", "D1"), dependency("Part", "P2"),
				Handler("H1", "OnBeforeConvert", 1, "Check", lockDependencies: "1"));

			var server = Run(task);

			// This picks the single request that locks anything other than event handlers.
			XmlElement locks = server.Requests.Single(r => r.SelectNodes("Item[@action='lock' and @type!='ConversionTaskEventHandler']").Count > 0);
			Assert.Equal(new[] { "Part P1,P2", "Document D1" },
				locks.SelectNodes("Item").Cast<XmlElement>().Select(i => i.GetAttribute("type") + " " + i.GetAttribute("idlist")));
			List<string> calls = server.Calls;
			Assert.True(calls.IndexOf("Part:lock") < calls.IndexOf("ConversionTask:Check") && calls.IndexOf("ConversionTask:Check") < calls.IndexOf("Part:unlock"));

			// Refusing the handler lock stops the pass before any method runs. The fault text ends
			// up in the task's error property.
			server = Run(task, ("idlist=\"H1\" action=\"lock\"", "Fault:Locked by another user"));

			Assert.Empty(Methods(server));
			Assert.Equal("Failed", Saved(server)["status"].InnerText);
			Assert.Contains("Locked by another user", Saved(server)["error"].InnerText);
		}

		[Fact]
		public void AConversionResultIsRecordedOnTheTaskAndItsConvertHandler()
		{
			string task = Task("InProgress", Handler("H1", "OnConvert", 1, "Convert", "InProgress", 1, 5, 1));
			// No answers are given, so every request is echoed back with its own Items.
			var server = new AmlConnection();

			// The test expects the two results to get sort orders 0 and 128 in the order given.
			Load(server, task).OnConvertCompleted(new ConversionResult(new[] { new FileConversionResult("F2", "pdf"), new FileConversionResult("F3", "thumbnail") }));

			XmlElement saved = Saved(server);
			Assert.Equal(new[] { "F2 pdf 0", "F3 thumbnail 128" }, saved.SelectNodes("Relationships/Item[@type='ConversionTaskResult']").Cast<XmlElement>()
				.Select(r => r["file_id"].InnerText + " " + r["kind"].InnerText + " " + r["sort_order"].InnerText));
			Assert.Equal("Succeeded", HandlerValue(saved, "H1", "status"));
			// The last two calls unlock the handler first and then the task.
			Assert.Equal(new[] { "ConversionTaskEventHandler:unlock", "ConversionTask:unlock" }, server.Calls.Skip(server.Calls.Count - 2));

			server = new AmlConnection();
			// A result built from an exception fails both the task and its handler, and records
			// the exception's message as an error item.
			Load(server, task).OnConvertCompleted(new ConversionResult(new InvalidOperationException("The converter crashed")));

			Assert.Equal("Failed", Saved(server)["status"].InnerText);
			Assert.Equal("Failed", HandlerValue(Saved(server), "H1", "status"));
			Assert.Contains("The converter crashed", HandlerError(server));
		}

		[Fact]
		public void AConversionResultWhoseHandlerCannotBeLockedLeavesTheTaskUnlocked()
		{
			// The fault here matches a lock by id attribute, not by idlist, which is how
			// OnConvertCompleted locks the handler.
			var server = new AmlConnection(("id=\"H1\" action=\"lock\"", "Fault:Locked by another user"));

			Assert.Throws<ItemErrorException>(() => Load(server, Task("InProgress", Handler("H1", "OnConvert", 1, "Convert", "InProgress", 1, 5, 1)))
				.OnConvertCompleted(new ConversionResult(new[] { new FileConversionResult("F2", "pdf") })));

			// Even though the error propagates, the final call sent is still the task unlock.
			Assert.Equal("ConversionTask:unlock", server.Calls.Last());
		}

		[Fact]
		public void AProcessingCyclePicksTasksAgainAndAgainUntilItIsStopped()
		{
			// Both queries return nothing, so the cycle finds no task and only keeps polling.
			var server = new AmlConnection(("pagesize", ""), ("action=\"get\"><status>InProgress", ""));
			var cycle = new ConversionTaskProcessingCycle(server, 10, 1);

			cycle.Start();
			// The test waits up to 10 seconds for at least three task queries.
			bool repeated = SpinWait.SpinUntil(() => server.Requests.Count(r => r.InnerXml.Contains("pagesize")) >= 3, 10000);
			cycle.Stop();
			int count = server.Requests.Count;
			// After Stop, a further 100 ms must add no requests.
			Thread.Sleep(100);

			Assert.True(repeated);
			Assert.Equal(count, server.Requests.Count);
		}
	}
}
