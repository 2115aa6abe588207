/*
 * Represents one conversion task item and drives it through its event phases. Process locks the
 * task, marks it in progress and runs the OnStartTaskProcessing, OnBeforeConvert, OnConvert and
 * OnAfterConvert handlers in that order, stopping at the first phase that reports false. The task
 * is then saved and unlocked whatever happened. OnConvertCompleted is the later callback that
 * records an asynchronous converter's outputs as result relationships, or records its error,
 * against the single OnConvert handler. Dependencies added through AddDependency can be locked and
 * unlocked as a group.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Globalization;
using System.Linq;
using System.Threading;
using Aras.ConversionFramework.Converter;
using Aras.ConversionFramework.Exceptions;
using Aras.ConversionFramework.Models.DAL;
using Aras.I18NUtils;
using Aras.IOM;

namespace Aras.ConversionFramework.Models {
	[Serializable]
	[SuppressMessage("Microsoft.Naming", "CA1724:TypeNamesShouldNotMatchNamespaces")]
	public class ConversionTask : ItemContext, IConversionTask {
		public ConversionTask() {
			InitializeRelationships();
		}

		private void InitializeRelationships() {
			ConversionTaskEventHandlers = new RelationshipItemList<ConversionTaskEventHandler, ConversionTask, Method>(this, "ConversionTaskEventHandler");
			ConversionTaskDependencies = new RelationshipItemList<ConversionTaskDependency, ConversionTask, NoRelated>(this, "ConversionTaskDependency");
			ConversionTaskResults = new RelationshipItemList<ConversionTaskResult, ConversionTask, NoRelated>(this, "ConversionTaskResult");
		}

		public ConversionRule Rule {
			get {
				return new ConversionRule { Item = Item.getPropertyItem("rule_id") };
			}
			set {
				if (value == null) {
					throw new ArgumentNullException("value");
				}
				Item.setPropertyItem("rule_id", value.Item);
			}
		}

		public string UserData {
			get { return Item.getProperty("user_data", ""); }
			set { Item.setProperty("user_data", value); }
		}

		public string FileID {
			get { return Item.getProperty("file_id", ""); }
			set { Item.setProperty("file_id", value); }
		}

		public string FileType {
			get { return Item.getProperty("file_type", ""); }
			set { Item.setProperty("file_type", value); }
		}

		internal DateTime StartedOn {
			get {
				var userSession = Innovator.getI18NSessionContext();
				string stringValue = Item.getProperty("started_on", "");
				// Uses DateTimeConverter class to handle UTF time conversion and culture-dependency
				var utcDateTime = DateTimeConverter.ParseFromLocal( userSession.GetTimeZone(), stringValue );
				// Use local time zone
				return utcDateTime.ToLocalTime();
			}
			// Converts to UTC first and then writes a local string in the session's time zone,
			// mirroring the getter.
			set {
				var userSession = Innovator.getI18NSessionContext();
				var stringValue = DateTimeConverter.ToLocalString( userSession.GetTimeZone(), value.ToUniversalTime() );
				Item.setProperty("started_on", stringValue);
			}
		}

		internal DateTime FinishedOn {
			get {
				var userSession = Innovator.getI18NSessionContext();
				var stringValue = Item.getProperty("finished_on", "");
				// Uses DateTimeConverter class to handle UTF time conversion and culture-dependency
				var utcDateTime = DateTimeConverter.ParseFromLocal( userSession.GetTimeZone(), stringValue );
				// Use local time zone
				return utcDateTime.ToLocalTime();
			}
			set {
				var userSession = Innovator.getI18NSessionContext();
				var stringValue = DateTimeConverter.ToLocalString( userSession.GetTimeZone(), value.ToUniversalTime() );
				Item.setProperty("finished_on", stringValue);
			}
		}

		internal ConversionTaskStatusType Status {
			get { return (ConversionTaskStatusType)Enum.Parse(typeof(ConversionTaskStatusType), Item.getProperty("status")); }
			set { Item.setProperty("status", value.ToString()); }
		}

		internal string Error {
			get { return Item.getProperty("error", ""); }
			// A null or empty message also sets is_null="1" on the property so the stored value is
			// marked null; a non-empty message removes that attribute again.
			set {
				Item.setProperty("error", value);
				if (string.IsNullOrEmpty(value)) {
					Item.setPropertyAttribute("error", "is_null", "1");
				} else {
					Item.removePropertyAttribute("error", "is_null");
				}
			}
		}

		internal RelationshipItemList<ConversionTaskEventHandler, ConversionTask, Method> ConversionTaskEventHandlers {
			get;
			private set;
		}

		internal RelationshipItemList<ConversionTaskDependency, ConversionTask, NoRelated> ConversionTaskDependencies {
			get;
			private set;
		}

		internal RelationshipItemList<ConversionTaskResult, ConversionTask, NoRelated> ConversionTaskResults {
			get;
			private set;
		}

		internal void Process() {
			Apply("lock");
			try {
				// Only the first attempt sets StartedOn, so retried tasks keep their original
				// start time.
				if (Status == ConversionTaskStatusType.NotStarted) {
					StartedOn = DateTime.Now;
				}
				Status = ConversionTaskStatusType.InProgress;
				// Clears any error left by an earlier failed attempt.
				Error = "";

				// An early return leaves Status as the handlers set it: Failed, Discarded, or
				// still InProgress when a handler returned false without an error.
				if (!ExecuteEventHandlers(ConversionTaskEventType.OnStartTaskProcessing)) {
					return;
				}
				if (!ExecuteEventHandlers(ConversionTaskEventType.OnBeforeConvert)) {
					return;
				}
				if (!ExecuteEventHandlers(ConversionTaskEventType.OnConvert)) {
					return;
				}
				if (!ExecuteEventHandlers(ConversionTaskEventType.OnAfterConvert)) {
					return;
				}
				Status = ConversionTaskStatusType.Succeeded;
			} catch (Exception ex) {
				Status = ConversionTaskStatusType.Failed;
				Error = ex.ToString();
				throw;
			} finally {
				FinishedOn = DateTime.Now;
				Apply("update");
				Apply("unlock");
			}
		}

		/// <summary>
		/// Waits for the task to become unlocked, then locks the task and its OnConvert handler. If
		/// the handler lock fails, the task lock is released before rethrowing.
		/// </summary>
		public void OnConvertCompleted(ConversionResult result) {
			if (result == null) {
				throw new ArgumentNullException("result");
			}

			WaitForUnlock(5, 1000);

			// Single throws InvalidOperationException unless the task has exactly one OnConvert
			// handler.
			ConversionTaskEventHandler handler =
				ConversionTaskEventHandlers.
					Where(
						eventHandler => eventHandler.EventType == ConversionTaskEventType.OnConvert
					).Single();
			Apply("lock");
			try {
				handler.Apply("lock");
			} catch {
				Apply("unlock");
				throw;
			}
			try {
				// The task gets a short pointer message, and the full exception text goes to the
				// handler's error field.
				if (result.Error != null) {
					Status = ConversionTaskStatusType.Failed;
					FinishedOn = DateTime.Now;
					Error = string.Format(CultureInfo.InvariantCulture, "'{0}' event handler failed during method execution, for more details look at the handler error field.", ConversionTaskEventType.OnConvert);
					handler.AddHandlerError(result.Error.ToString());
					handler.Status = ConversionTaskHandlerStatusType.Failed;
				} else {

					// Results keep the converter's file order with sort order steps of 128, so
					// three files get 0, 128 and 256.
					int order = 0;
					foreach (FileConversionResult fileConversionResult in result.Result) {
						ConversionTaskResult newConversionTaskResult =
							new ConversionTaskResult {
								Item = Innovator.newItem("ConversionTaskResult", "add"),
								FileID = fileConversionResult.FileID,
								Kind = fileConversionResult.Kind,
								SortOrder = order
							};
						order += 128;
						ConversionTaskResults.Add(newConversionTaskResult);
					}
					handler.Status = ConversionTaskHandlerStatusType.Succeeded;
				}
				handler.FinishedOn = DateTime.Now;
				handler.Item.setAction("update");
				Apply("update");
			} finally {
				handler.Apply("unlock");
				Apply("unlock");
			}
		}

		/// <summary>
		/// Polls up to tries times and sleeps interval milliseconds while anyone holds the lock,
		/// which means at most about five seconds for the call from OnConvertCompleted. If the lock
		/// persists, it returns without error and leaves the following lock call to succeed or
		/// throw.
		/// </summary>
		private void WaitForUnlock(int tries, int interval) {
			for (int i = 0; i < tries; i++) {
				if ((GetLockStatus() == LockStatus.LockedByUser) || (GetLockStatus() == LockStatus.LockedByOther)) {
					Thread.Sleep(interval);
				} else {
					return;
				}
			}
		}

		/// <summary>
		/// Picks this event's handlers whose status is NotStarted, Failed or InProgress, ordered by
		/// SortOrder, so handlers in other states such as Succeeded are not run again on a retry.
		/// The batch is locked together and each handler is saved after its attempt. A false from
		/// Execute stops the phase without changing the task's status. An item error or timeout
		/// marks the handler and the task Failed, and a cutoff marks the handler Failed but the
		/// task Discarded. Other exceptions propagate after the handler is saved and the batch is
		/// unlocked.
		/// </summary>
		private bool ExecuteEventHandlers(ConversionTaskEventType eventType) {
			List<ConversionTaskEventHandler> matchedEventHandlers =
				ConversionTaskEventHandlers.Where(
					handler => handler.EventType == eventType && (
						handler.Status == ConversionTaskHandlerStatusType.NotStarted ||
						handler.Status == ConversionTaskHandlerStatusType.Failed ||
						handler.Status == ConversionTaskHandlerStatusType.InProgress
					)
				).OrderBy(
					handler => handler.SortOrder).ToList();
			
			ItemContextGroupOperations.Lock(matchedEventHandlers); // If the conversion is called from the controller it still in process, and it will wait for completion, in this case exceptions is the way to inform the caller about events
			try {
				foreach (ConversionTaskEventHandler conversionTaskEventHandler in matchedEventHandlers) {
					try {
						if (!conversionTaskEventHandler.Execute(this))
							return false;
					} catch (ItemErrorException ex) {
						conversionTaskEventHandler.AddHandlerError(ex.ToString());
						conversionTaskEventHandler.Status = ConversionTaskHandlerStatusType.Failed;
						Error =
							string.Format(
								CultureInfo.InvariantCulture,
								"'{0}' event handler failed, for more details look at the handler error field.",
								conversionTaskEventHandler.EventType
							);
						Status = ConversionTaskStatusType.Failed;
						FinishedOn = DateTime.Now;
						return false;
					} catch (TimeoutExpiredException ex) {
						conversionTaskEventHandler.AddHandlerError(ex.Message);
						conversionTaskEventHandler.Status = ConversionTaskHandlerStatusType.Failed;
						Error =
							string.Format(
								CultureInfo.InvariantCulture,
								"'{0}' event handler failed, for more details look at the handler error field.",
								conversionTaskEventHandler.EventType
							);
						Status = ConversionTaskStatusType.Failed;
						FinishedOn = DateTime.Now;
						return false;
					} catch (CutoffExpiredException ex) {
						conversionTaskEventHandler.AddHandlerError(ex.Message);
						conversionTaskEventHandler.Status = ConversionTaskHandlerStatusType.Failed;
						Status = ConversionTaskStatusType.Discarded;
						FinishedOn = DateTime.Now;
						return false;
					}
					finally {
						conversionTaskEventHandler.Apply("update");
					}
				}
			}
			finally {
				ItemContextGroupOperations.Unlock(matchedEventHandlers);
			}
			return true;
		}

		/// <summary>
		/// Each call rebuilds Dependency wrappers from the stored type and ID of every dependency
		/// relationship, so locking and unlocking reach the same items while the relationships stay
		/// unchanged.
		/// </summary>
		internal void LockDependencies() {
			IEnumerable<Dependency> dependencies =
				ConversionTaskDependencies.Select(dependency => new Dependency(Innovator.newItem(dependency.DependencyType), dependency.DependencyID));
			ItemContextGroupOperations.Lock(dependencies);
		}

		internal void UnlockDependencies() {
			IEnumerable<Dependency> dependencies =
				ConversionTaskDependencies.Select(dependency => new Dependency(Innovator.newItem(dependency.DependencyType), dependency.DependencyID));
			ItemContextGroupOperations.Unlock(dependencies);
		}

		/// <summary>
		/// Adds one ConversionTaskDependency per item in inputItem, which may hold several items,
		/// and records each item's type and ID. The skip action sends the new relationships while
		/// leaving the task's own properties untouched.
		/// </summary>
		public void AddDependency(Item inputItem) {
			if (inputItem == null) {
				throw new ArgumentNullException("inputItem");
			}

			for (int i = 0; i < inputItem.getItemCount(); ++i) {
				var item = inputItem.getItemByIndex(i);
				var ctd = new ConversionTaskDependency {
					Item = Innovator.newItem("ConversionTaskDependency", "add"),
					DependencyType = item.getType(),
					DependencyID = item.getID()
				};
				ConversionTaskDependencies.Add(ctd);
			}
			Apply("skip");
		}
	}
}
