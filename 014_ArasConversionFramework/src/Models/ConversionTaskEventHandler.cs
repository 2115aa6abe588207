/*
 * Wraps a handler relationship that links a ConversionTask to a Method and keeps its state in text
 * properties; the dates are stored as local text in the session time zone and converted through
 * UTC. Execute runs one attempt. The first call stamps the start time. Later calls enforce the
 * rule's cutoff in hours since the start, the retry delay after a failure, and the OnConvert
 * timeout in minutes since the last run. An attempt invokes the method on the task item, locking
 * dependencies around the call if asked to, and then copies user data and dependencies back from
 * the returned item.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using System.Globalization;
using System.Linq;
using Aras.ConversionFramework.Exceptions;
using Aras.ConversionFramework.Models.DAL;
using Aras.I18NUtils;
using Aras.IOM;

namespace Aras.ConversionFramework.Models
{
	internal class ConversionTaskEventHandler : RelationshipItemContext<ConversionTask, Method>
	{
		internal ConversionTaskEventType EventType
		{
			// Enum.Parse throws when event_type is empty or holds no enum name; the same applies
			// to status below.
			get { return (ConversionTaskEventType) Enum.Parse(typeof (ConversionTaskEventType), Item.getProperty("event_type")); }
			set { Item.setProperty("event_type", value.ToString()); }
		}

		internal ConversionTaskHandlerStatusType Status
		{
			get { return (ConversionTaskHandlerStatusType) Enum.Parse(typeof (ConversionTaskHandlerStatusType), Item.getProperty("status")); }
			set { Item.setProperty("status", value.ToString()); }
		}

		internal string UserData
		{
			get { return Item.getProperty("user_data", ""); }
			set { Item.setProperty("user_data", value); }
		}

		internal DateTime StartedOn
		{
			get
			{
				var ctx = Innovator.getI18NSessionContext();
				var localStr = Item.getProperty("started_on", "");
				var utc = DateTimeConverter.ParseFromLocal(ctx.GetTimeZone(), localStr);
				return utc.ToLocalTime();
			}
			set
			{
				var ctx = Innovator.getI18NSessionContext();
				var localStr = DateTimeConverter.ToLocalString(ctx.GetTimeZone(), value.ToUniversalTime());
				Item.setProperty("started_on", localStr);
			}
		}

		internal DateTime FinishedOn
		{
			get
			{
				var ctx = Innovator.getI18NSessionContext();
				var localStr = Item.getProperty("finished_on", "");
				var utc = DateTimeConverter.ParseFromLocal(ctx.GetTimeZone(), localStr);
				return utc.ToLocalTime();
			}
			set
			{
				var ctx = Innovator.getI18NSessionContext();
				var localStr = DateTimeConverter.ToLocalString(ctx.GetTimeZone(), value.ToUniversalTime());
				Item.setProperty("finished_on", localStr);
			}
		}

		internal int ExecutionAttempts
		{
			// execution_attempt must be set, because an empty value makes int.Parse throw. That is
			// why new handlers are created with zero attempts.
			get { return int.Parse(Item.getProperty("execution_attempt", ""), CultureInfo.InvariantCulture); }
			set { Item.setProperty("execution_attempt", value.ToString(CultureInfo.InvariantCulture)); }
		}

		internal bool LockDependencies
		{
			get
			{
				// Only "0" and "1" are accepted; anything else, including an unset property,
				// throws InvalidOperationException.
				switch (Item.getProperty("lock_dependencies", ""))
				{
					case "0":
						return false;
					case "1":
						return true;
					default:
						throw new InvalidOperationException("lock_dependencies");
				}
			}
			set { Item.setProperty("lock_dependencies", value ? "1" : "0"); }
		}

		internal void AddHandlerError(string message)
		{
			// The error record is tagged with the current attempt count, which Execute has already
			// raised for the run that failed.
			var item = Item.newItem("ConversionTaskHandlerError", "add");
			item.setProperty("error_message", message);
			item.setProperty("attempt_number", ExecutionAttempts.ToString(CultureInfo.InvariantCulture));
			item.setProperty("source_id", Item.getID());
			item.apply();
		}

		/// <summary>
		/// Returns true only when a non-OnConvert handler succeeds. OnConvert runs, waits during a
		/// delay or timeout, and skipped attempts all return false, while cutoff and timeout expiry
		/// throw.
		/// </summary>
		internal bool Execute(ConversionTask task)
		{
			bool waiting = false;
			try
			{
                
				if (ExecutionAttempts == 0)
				{
					StartedOn = DateTime.Now;
				}
				else
				{
					// Check cutoff
				    DateTime startedOn = StartedOn;
					// For example, with a start at 10:00 and a Cutoff of 2, any attempt after
					// 12:00 throws.
					if (startedOn.AddHours(task.Rule.Cutoff) < DateTime.Now)
                        throw new CutoffExpiredException("Conversion Task Event Handler wasn't completed successfully in specified cutoff.");

					// Check Delay
					if (Status == ConversionTaskHandlerStatusType.Failed)
					{
					    DateTime finishedOn = FinishedOn;
						// For example, if a failed run finished at 10:30 and Delay is 5, calls
						// before 10:35 return false and leave FinishedOn untouched.
						if (finishedOn.AddMinutes(task.Rule.Delay) > DateTime.Now)
						{
							waiting = true;
                            return false;
						}
					}
                    

					// Check Timeout
					if (EventType == ConversionTaskEventType.OnConvert && Status == ConversionTaskHandlerStatusType.InProgress)
					{
                        // While an OnConvert handler is waiting, FinishedOn holds the time of its
                        // last invocation, so the timeout is counted from that time.
                        if (FinishedOn.AddMinutes(task.Rule.Timeout) > DateTime.Now)
                        {
                            waiting = true;
                            return false;
                        }
                        
                        throw new TimeoutExpiredException("OnConvert handler wasn't completed in specified timeout.");
                    }
				}

				// The status and the attempt count are updated before the invocation, so an
				// attempt that throws is still counted.
				Status = ConversionTaskHandlerStatusType.InProgress;
                ExecutionAttempts += 1;

				if (LockDependencies)
				{
					task.LockDependencies();
				}

                Item result;
				try
				{
					// Invoke method of event handler.
					result = RelatedID.InvokeMethod(task.Item);
					ItemContext.AssertItem(result);
				}
				finally
				{
					if (LockDependencies)
					{
						task.UnlockDependencies();
					}
				}

				var ctask = new ConversionTask {Item = result};

                task.UserData = ctask.UserData;

				// After Unbind runs on the task's list, each dependency from the method's reply is
				// added with its action attribute removed.
				task.ConversionTaskDependencies.Unbind();
				foreach (var citem in ctask.ConversionTaskDependencies)
				{
					citem.Item.removeAttribute("action");
					task.ConversionTaskDependencies.Add(citem);
				}

				// Single throws unless the reply holds exactly one handler with this handler's ID.
				var chandler = ctask.ConversionTaskEventHandlers.Where(handler => handler.ID == ID).Single();
				UserData = chandler.UserData;

				if (EventType == ConversionTaskEventType.OnConvert)
				{
					// OnConvert stays InProgress, so later calls go through the timeout check
					// instead of running the method again.
					Status = ConversionTaskHandlerStatusType.InProgress;
					return false;
				}

				Status = ConversionTaskHandlerStatusType.Succeeded;
				return true;
			}
			finally
			{
			    // Runs on success or throwing, but not while waiting, so FinishedOn marks the last run.
			    if (!waiting)
			        FinishedOn = DateTime.Now;
			}
		}
	}
}
