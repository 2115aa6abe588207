/*
 * Keeps a separate subscriber list for each of the completion events of the Service class, which
 * derives from SoapHttpClientProtocol. Each list is one private delegate field. The add and remove
 * accessors of its event change that field, and each field is touched only by the accessors of its
 * own event. No accessor takes a lock: each builds a new delegate from a snapshot and publishes it
 * with Interlocked.CompareExchange, retrying until no other thread changed the field in between.
 * Accessors may be called from any thread in any order, and a field is null whenever its event has
 * no subscribers.
 */
namespace Aras.Webservices.TruCore {
    using System.Web.Services;
    using System.Web.Services.Protocols;
    using System;
    using System.Xml.Serialization;

    public partial class Service : System.Web.Services.Protocols.SoapHttpClientProtocol {
        
        /// <summary>
        /// Backing list for GetCommunitiesCompleted. It is null while nobody is subscribed, and
        /// otherwise one delegate whose invocation list holds every handler in the order the
        /// subscriptions were swapped in.
        /// </summary>
        private GetCommunitiesCompletedEventHandler GetCommunitiesCompletedEvent;
        
        /// <summary>
        /// Subscribers of GetPublicKeyCompleted. Delegates are immutable, so the accessors replace
        /// this field as a whole and never edit it in place.
        /// </summary>
        private GetPublicKeyCompletedEventHandler GetPublicKeyCompletedEvent;
        
        /// <summary>
        /// Holds the handlers added through GetServiceUserIdCompleted. Each event has its own
        /// field, so changing one list never touches another.
        /// </summary>
        private GetServiceUserIdCompletedEventHandler GetServiceUserIdCompletedEvent;
        
        /// <summary>
        /// Storage for GetServiceUserPublicKeyCompleted handlers. It must stay a reference-typed
        /// field, because the accessors pass it by ref to the generic Interlocked.CompareExchange.
        /// </summary>
        private GetServiceUserPublicKeyCompletedEventHandler GetServiceUserPublicKeyCompletedEvent;
        
        /// <summary>
        /// Handlers for UpdatePublicKeyCompleted. A handler subscribed twice appears twice here and
        /// runs twice each time the stored list is invoked.
        /// </summary>
        private UpdatePublicKeyCompletedEventHandler UpdatePublicKeyCompletedEvent;
        
        /// <summary>
        /// Current subscriber list for GetTransactionStatusCompleted, which its add and remove
        /// accessors read and swap.
        /// </summary>
        private GetTransactionStatusCompletedEventHandler GetTransactionStatusCompletedEvent;
        
        /// <summary>
        /// Handlers for GetTransRecipientsStatusCompleted. The field has no initializer, so it
        /// starts out null.
        /// </summary>
        private GetTransRecipientsStatusCompletedEventHandler GetTransRecipientsStatusCompletedEvent;
        
        /// <summary>
        /// Handlers for GetTransRecipientsCompleted, stored in the order in which their
        /// subscriptions were successfully swapped in.
        /// </summary>
        private GetTransRecipientsCompletedEventHandler GetTransRecipientsCompletedEvent;
        
        /// <summary>
        /// Subscriber list for GetSenderTransStatusCompleted. It is back to null, as it starts,
        /// once its last handler is removed.
        /// </summary>
        private GetSenderTransStatusCompletedEventHandler GetSenderTransStatusCompletedEvent;
        
        /// <summary>
        /// Handlers for UpdateTransRecipientStatusCompleted. The type of this field must match the
        /// handler type used by the casts in the event's accessors.
        /// </summary>
        private UpdateTransRecipientStatusCompletedEventHandler UpdateTransRecipientStatusCompletedEvent;
        
        /// <summary>
        /// Handlers for CreateNewTransactionCompleted. A copy taken from this field keeps the list
        /// it held even after later subscriptions replace the field.
        /// </summary>
        private CreateNewTransactionCompletedEventHandler CreateNewTransactionCompletedEvent;
        
        /// <summary>
        /// Handlers for GetAvailableTransactionsCompleted. The list is changed through reference
        /// swaps, so it needs no lock object.
        /// </summary>
        private GetAvailableTransactionsCompletedEventHandler GetAvailableTransactionsCompletedEvent;
        
        /// <summary>
        /// Handlers for UploadFileFTPCompleted, kept apart from the AsyncUploadFileFTPCompleted
        /// list in the next field.
        /// </summary>
        private UploadFileFTPCompletedEventHandler UploadFileFTPCompletedEvent;
        
        /// <summary>
        /// Handlers for AsyncUploadFileFTPCompleted. Subscribing here leaves
        /// UploadFileFTPCompletedEvent unchanged.
        /// </summary>
        private AsyncUploadFileFTPCompletedEventHandler AsyncUploadFileFTPCompletedEvent;
        
        /// <summary>
        /// GetStandardsCompleted handlers. Null, a single handler and a multicast delegate are all
        /// valid values of this field.
        /// </summary>
        private GetStandardsCompletedEventHandler GetStandardsCompletedEvent;
        
        /// <summary>
        /// GetStandardLinkCompleted handlers, updated only by the compare-and-swap loops of that
        /// event's accessors.
        /// </summary>
        private GetStandardLinkCompletedEventHandler GetStandardLinkCompletedEvent;
        
        /// <summary>
        /// GetEmergencySendLinkCompleted handlers. Removing a handler that was never added leaves
        /// this field holding the same reference.
        /// </summary>
        private GetEmergencySendLinkCompletedEventHandler GetEmergencySendLinkCompletedEvent;
        
        /// <summary>
        /// GetOEMCompaniesCompleted handlers. Each accessor call replaces this reference at most
        /// once, on the pass whose swap succeeds.
        /// </summary>
        private GetOEMCompaniesCompletedEventHandler GetOEMCompaniesCompletedEvent;
        
        /// <summary>
        /// GetOEMCompanyUsersCompleted handlers. Duplicates are allowed, and one removal takes out
        /// the most recently added copy.
        /// </summary>
        private GetOEMCompanyUsersCompletedEventHandler GetOEMCompanyUsersCompletedEvent;
        
        /// <summary>
        /// GetOEMCompDepartmentsCompleted handlers, stored as a single delegate object of type
        /// GetOEMCompDepartmentsCompletedEventHandler.
        /// </summary>
        private GetOEMCompDepartmentsCompletedEventHandler GetOEMCompDepartmentsCompletedEvent;
        
        /// <summary>
        /// GetOEMCompDepartUsersCompleted handlers, shared by every thread that subscribes or
        /// unsubscribes on the same Service instance.
        /// </summary>
        private GetOEMCompDepartUsersCompletedEventHandler GetOEMCompDepartUsersCompletedEvent;
        
        /// <summary>
        /// GetOEMCompLocationDetailsCompleted handlers. It is an instance field, so each Service
        /// object has its own subscriber list.
        /// </summary>
        private GetOEMCompLocationDetailsCompletedEventHandler GetOEMCompLocationDetailsCompletedEvent;
        
        /// <summary>
        /// GetCommonVNForLocationCompleted handlers, maintained by the same loops as the other
        /// fields even though its event uses a different brace layout.
        /// </summary>
        private GetCommonVNForLocationCompletedEventHandler GetCommonVNForLocationCompletedEvent;
        
        /// <summary>
        /// GetRecipientVNDetailsCompleted handlers. The value is an immutable delegate, so a reader
        /// may copy it and invoke the copy while other threads keep changing the field.
        /// </summary>
        private GetRecipientVNDetailsCompletedEventHandler GetRecipientVNDetailsCompletedEvent;
        
        /// <summary>
        /// GetTransactionReferenceNumberCompleted handlers. The add and remove accessors of that
        /// event read and swap this field and no other.
        /// </summary>
        private GetTransactionReferenceNumberCompletedEventHandler GetTransactionReferenceNumberCompletedEvent;
        
        /// <summary>
        /// UpdateDepartmentCompleted handlers, replaced by reference on each successful subscribe
        /// or unsubscribe.
        /// </summary>
        private UpdateDepartmentCompletedEventHandler UpdateDepartmentCompletedEvent;
        
        /// <summary>
        /// AddDepartmentToCompanyCompleted handlers, the last of the per-event subscriber lists
        /// declared in this class.
        /// </summary>
        private AddDepartmentToCompanyCompletedEventHandler AddDepartmentToCompanyCompletedEvent;
        
        /// <summary>
        /// Subscribers are kept as one immutable multicast delegate in field GetCommunitiesCompletedEvent. Every change builds
        /// a new delegate and publishes it with a compare-and-swap, so two threads subscribing at
        /// the same moment cannot overwrite each other's handler, and no lock is taken.
        /// </summary>
        public event GetCommunitiesCompletedEventHandler GetCommunitiesCompleted {
            // Runs on every += for GetCommunitiesCompleted. The loop finishes once this thread's
            // own combined list has been written to the field.
            add {
                // Holds the latest value seen in the field: first from the plain read, then from
                // each swap's return value.
                GetCommunitiesCompletedEventHandler GetCommunitiesCompletedEvent2;
                // This first read is only a starting guess. If another thread changes GetCommunitiesCompletedEvent before the
                // swap below, the loop runs again with the value the swap reports.
                GetCommunitiesCompletedEvent2 = this.GetCommunitiesCompletedEvent;
                // Candidate list for the current pass. If the swap fails, it is dropped and
                // rebuilt from the newer base.
                GetCommunitiesCompletedEventHandler GetCommunitiesCompletedEvent3;
                // The comparand: the exact reference the candidate was built from, which the swap
                // requires to still be in the field.
                GetCommunitiesCompletedEventHandler GetCommunitiesCompletedEvent1;
                // A do loop is used because at least one attempt is always needed. It also
                // guarantees the locals are assigned before the loop condition reads them.
                do {
                    // Keep the value the new list is built from. The swap must compare against
                    // this exact reference, not re-read GetCommunitiesCompletedEvent.
                    GetCommunitiesCompletedEvent1 = GetCommunitiesCompletedEvent2;
                    // Combine never changes GetCommunitiesCompletedEvent1; it returns a new
                    // delegate. Anything that read GetCommunitiesCompletedEvent earlier still holds the old, complete list
                    // and can invoke it without seeing a half-built one.
                    GetCommunitiesCompletedEvent3 = ((GetCommunitiesCompletedEventHandler)(System.Delegate.Combine(GetCommunitiesCompletedEvent1, value)));
                    // The swap writes GetCommunitiesCompletedEvent only if GetCommunitiesCompletedEvent still holds GetCommunitiesCompletedEvent1, and
                    // it always returns the value that was there. On success that is the same
                    // reference, so the loop ends. On failure it is the newer list, which the next
                    // pass builds on.
                    GetCommunitiesCompletedEvent2 = System.Threading.Interlocked.CompareExchange(ref this.GetCommunitiesCompletedEvent, GetCommunitiesCompletedEvent3, GetCommunitiesCompletedEvent1);
                }
                while ((object)GetCommunitiesCompletedEvent2 != (object)GetCommunitiesCompletedEvent1);
            }
            // Runs on every -= for GetCommunitiesCompleted. The handler is matched by delegate
            // equality, so a fresh delegate for the same method and target removes an earlier
            // subscription.
            remove {
                // The locals play the same roles as in add: ...2 is the latest observed list, ...1
                // the comparand and ...3 the candidate.
                GetCommunitiesCompletedEventHandler GetCommunitiesCompletedEvent2;
                // If nobody is subscribed this read gives null, and Remove(null, value) also gives
                // null. The swap then stores null over null and the loop ends after one pass.
                GetCommunitiesCompletedEvent2 = this.GetCommunitiesCompletedEvent;
                GetCommunitiesCompletedEventHandler GetCommunitiesCompletedEvent3;
                GetCommunitiesCompletedEventHandler GetCommunitiesCompletedEvent1;
                // Trace with A and B subscribed: the snapshot is [A,B] and removing A gives [B].
                // If another thread added C first, the swap returns [A,B,C], and the second pass
                // produces [B,C], keeping C.
                do {
                    // Rebinding the comparand to the latest observed value makes the retry build
                    // on the other thread's result instead of the stale snapshot.
                    GetCommunitiesCompletedEvent1 = GetCommunitiesCompletedEvent2;
                    // When the last handler is removed, Remove returns null. Readers of GetCommunitiesCompletedEvent must
                    // therefore allow for null whenever nobody is subscribed.
                    GetCommunitiesCompletedEvent3 = ((GetCommunitiesCompletedEventHandler)(System.Delegate.Remove(GetCommunitiesCompletedEvent1, value)));
                    // The loop condition casts both sides to object, so the test is by reference,
                    // matching what CompareExchange compared. Delegate == compares invocation
                    // lists, so a list with equal contents rebuilt by another thread would end the
                    // loop even though this swap wrote nothing.
                    GetCommunitiesCompletedEvent2 = System.Threading.Interlocked.CompareExchange(ref this.GetCommunitiesCompletedEvent, GetCommunitiesCompletedEvent3, GetCommunitiesCompletedEvent1);
                }
                while ((object)GetCommunitiesCompletedEvent2 != (object)GetCommunitiesCompletedEvent1);
            }
        }
        
        /// <summary>
        /// Same lock-free pattern as GetCommunitiesCompleted, using field GetPublicKeyCompletedEvent. Both accessors must
        /// read and swap the same field. If one of them names another event's field, subscriptions
        /// would end up in the wrong list.
        /// </summary>
        public event GetPublicKeyCompletedEventHandler GetPublicKeyCompleted {
            // Subscribing a null handler is harmless: Combine(list, null) returns list itself, the
            // swap writes back the same reference, and the loop exits with
            // GetPublicKeyCompletedEvent unchanged.
            add {
                GetPublicKeyCompletedEventHandler GetPublicKeyCompletedEvent2;
                // Snapshot of GetPublicKeyCompletedEvent. It may be out of date by the time of the swap, and the loop
                // handles that.
                GetPublicKeyCompletedEvent2 = this.GetPublicKeyCompletedEvent;
                // A new candidate is allocated on every pass; that is the price of avoiding a
                // lock. Without contention there is exactly one pass.
                GetPublicKeyCompletedEventHandler GetPublicKeyCompletedEvent3;
                GetPublicKeyCompletedEventHandler GetPublicKeyCompletedEvent1;
                do {
                    GetPublicKeyCompletedEvent1 = GetPublicKeyCompletedEvent2;
                    // Worked race: the field is [A], and this thread adds B while another adds C.
                    // Both snapshot [A]. If C's swap lands first, this swap returns [A,C], the
                    // retry builds [A,C,B], and the handlers run in that order.
                    GetPublicKeyCompletedEvent3 = ((GetPublicKeyCompletedEventHandler)(System.Delegate.Combine(GetPublicKeyCompletedEvent1, value)));
                    // Publishes the new list only if GetPublicKeyCompletedEvent was not replaced in the meantime. The value
                    // returned is what GetPublicKeyCompletedEvent held at the instant of the swap.
                    GetPublicKeyCompletedEvent2 = System.Threading.Interlocked.CompareExchange(ref this.GetPublicKeyCompletedEvent, GetPublicKeyCompletedEvent3, GetPublicKeyCompletedEvent1);
                }
                while ((object)GetPublicKeyCompletedEvent2 != (object)GetPublicKeyCompletedEvent1);
            }
            // Removing a handler that was never subscribed is not an error: Remove returns
            // GetPublicKeyCompletedEvent1 unchanged, the swap rewrites the same reference, and the
            // loop stops.
            remove {
                GetPublicKeyCompletedEventHandler GetPublicKeyCompletedEvent2;
                GetPublicKeyCompletedEvent2 = this.GetPublicKeyCompletedEvent;
                GetPublicKeyCompletedEventHandler GetPublicKeyCompletedEvent3;
                GetPublicKeyCompletedEventHandler GetPublicKeyCompletedEvent1;
                do {
                    GetPublicKeyCompletedEvent1 = GetPublicKeyCompletedEvent2;
                    // Remove deletes only the last occurrence. With [A,B,A] and value A the result
                    // is [A,B], so a handler subscribed twice needs two removals.
                    GetPublicKeyCompletedEvent3 = ((GetPublicKeyCompletedEventHandler)(System.Delegate.Remove(GetPublicKeyCompletedEvent1, value)));
                    // A failed swap leaves GetPublicKeyCompletedEvent untouched. The list returned here becomes the base
                    // for the next attempt, so a handler added by another thread in the meantime
                    // is kept.
                    GetPublicKeyCompletedEvent2 = System.Threading.Interlocked.CompareExchange(ref this.GetPublicKeyCompletedEvent, GetPublicKeyCompletedEvent3, GetPublicKeyCompletedEvent1);
                }
                while ((object)GetPublicKeyCompletedEvent2 != (object)GetPublicKeyCompletedEvent1);
            }
        }
        
        /// <summary>
        /// Field GetServiceUserIdCompletedEvent holds the subscribers for GetServiceUserIdCompleted. The add and remove
        /// accessors below follow the same compare-and-swap rules as the events above.
        /// </summary>
        public event GetServiceUserIdCompletedEventHandler GetServiceUserIdCompleted {
            // No lock is held while Combine runs, so several threads can build candidates at once.
            // Only a thread whose comparand still matches the field publishes.
            add {
                GetServiceUserIdCompletedEventHandler GetServiceUserIdCompletedEvent2;
                // Initial read of GetServiceUserIdCompletedEvent. Correctness does not depend on it being current.
                GetServiceUserIdCompletedEvent2 = this.GetServiceUserIdCompletedEvent;
                GetServiceUserIdCompletedEventHandler GetServiceUserIdCompletedEvent3;
                GetServiceUserIdCompletedEventHandler GetServiceUserIdCompletedEvent1;
                do {
                    GetServiceUserIdCompletedEvent1 = GetServiceUserIdCompletedEvent2;
                    // Combine returns System.Delegate, so its result is cast back. The cast
                    // succeeds because both operands are GetServiceUserIdCompletedEventHandler
                    // values or null.
                    GetServiceUserIdCompletedEvent3 = ((GetServiceUserIdCompletedEventHandler)(System.Delegate.Combine(GetServiceUserIdCompletedEvent1, value)));
                    // The field is passed by ref so that the swap acts on the stored reference
                    // itself. Swapping a local copy instead would leave the field untouched and
                    // lose the subscription.
                    GetServiceUserIdCompletedEvent2 = System.Threading.Interlocked.CompareExchange(ref this.GetServiceUserIdCompletedEvent, GetServiceUserIdCompletedEvent3, GetServiceUserIdCompletedEvent1);
                }
                while ((object)GetServiceUserIdCompletedEvent2 != (object)GetServiceUserIdCompletedEvent1);
            }
            // Mirrors the add accessor, with Remove in place of Combine. Keeping the two loops
            // identical apart from that call keeps their retry behaviour the same.
            remove {
                GetServiceUserIdCompletedEventHandler GetServiceUserIdCompletedEvent2;
                GetServiceUserIdCompletedEvent2 = this.GetServiceUserIdCompletedEvent;
                GetServiceUserIdCompletedEventHandler GetServiceUserIdCompletedEvent3;
                GetServiceUserIdCompletedEventHandler GetServiceUserIdCompletedEvent1;
                do {
                    GetServiceUserIdCompletedEvent1 = GetServiceUserIdCompletedEvent2;
                    // A multicast value is removed only when its whole invocation list appears as
                    // one run: [A,B,C] minus [A,B] gives [C], while [A,B,C] minus [A,C] stays
                    // [A,B,C].
                    GetServiceUserIdCompletedEvent3 = ((GetServiceUserIdCompletedEventHandler)(System.Delegate.Remove(GetServiceUserIdCompletedEvent1, value)));
                    // Each failed swap means another thread's swap succeeded, so the threads as a
                    // group always make progress. A single thread may still retry several times
                    // under heavy contention.
                    GetServiceUserIdCompletedEvent2 = System.Threading.Interlocked.CompareExchange(ref this.GetServiceUserIdCompletedEvent, GetServiceUserIdCompletedEvent3, GetServiceUserIdCompletedEvent1);
                }
                while ((object)GetServiceUserIdCompletedEvent2 != (object)GetServiceUserIdCompletedEvent1);
            }
        }
        
        /// <summary>
        /// Subscribers for GetServiceUserPublicKeyCompleted live in field GetServiceUserPublicKeyCompletedEvent. The same field must
        /// be used in the read, the ref argument and the comparand.
        /// </summary>
        public event GetServiceUserPublicKeyCompletedEventHandler GetServiceUserPublicKeyCompleted {
            // Each call appends value after every handler already stored in
            // GetServiceUserPublicKeyCompletedEvent.
            add {
                GetServiceUserPublicKeyCompletedEventHandler GetServiceUserPublicKeyCompletedEvent2;
                // Snapshot of GetServiceUserPublicKeyCompletedEvent that the loop starts from.
                GetServiceUserPublicKeyCompletedEvent2 = this.GetServiceUserPublicKeyCompletedEvent;
                GetServiceUserPublicKeyCompletedEventHandler GetServiceUserPublicKeyCompletedEvent3;
                GetServiceUserPublicKeyCompletedEventHandler GetServiceUserPublicKeyCompletedEvent1;
                do {
                    // The comparand must be refreshed on each pass. If it kept the first snapshot
                    // after the field had moved on, every swap would fail and the loop would never
                    // end.
                    GetServiceUserPublicKeyCompletedEvent1 = GetServiceUserPublicKeyCompletedEvent2;
                    GetServiceUserPublicKeyCompletedEvent3 = ((GetServiceUserPublicKeyCompletedEventHandler)(System.Delegate.Combine(GetServiceUserPublicKeyCompletedEvent1, value)));
                    // If GetServiceUserPublicKeyCompletedEvent changed since the snapshot, nothing is written and the current value
                    // comes back for another pass.
                    GetServiceUserPublicKeyCompletedEvent2 = System.Threading.Interlocked.CompareExchange(ref this.GetServiceUserPublicKeyCompletedEvent, GetServiceUserPublicKeyCompletedEvent3, GetServiceUserPublicKeyCompletedEvent1);
                }
                while ((object)GetServiceUserPublicKeyCompletedEvent2 != (object)GetServiceUserPublicKeyCompletedEvent1);
            }
            // Unsubscribing runs the same optimistic loop. A handler removed while another thread
            // holds an older copy of the list may still be called once through that copy.
            remove {
                GetServiceUserPublicKeyCompletedEventHandler GetServiceUserPublicKeyCompletedEvent2;
                GetServiceUserPublicKeyCompletedEvent2 = this.GetServiceUserPublicKeyCompletedEvent;
                GetServiceUserPublicKeyCompletedEventHandler GetServiceUserPublicKeyCompletedEvent3;
                GetServiceUserPublicKeyCompletedEventHandler GetServiceUserPublicKeyCompletedEvent1;
                do {
                    GetServiceUserPublicKeyCompletedEvent1 = GetServiceUserPublicKeyCompletedEvent2;
                    // If value is null, Remove returns the current list unchanged, so -= with a
                    // null handler leaves GetServiceUserPublicKeyCompletedEvent as it was.
                    GetServiceUserPublicKeyCompletedEvent3 = ((GetServiceUserPublicKeyCompletedEventHandler)(System.Delegate.Remove(GetServiceUserPublicKeyCompletedEvent1, value)));
                    // CompareExchange acts as a full memory barrier, so the reduced list it stores
                    // is published to other threads without extra fencing.
                    GetServiceUserPublicKeyCompletedEvent2 = System.Threading.Interlocked.CompareExchange(ref this.GetServiceUserPublicKeyCompletedEvent, GetServiceUserPublicKeyCompletedEvent3, GetServiceUserPublicKeyCompletedEvent1);
                }
                while ((object)GetServiceUserPublicKeyCompletedEvent2 != (object)GetServiceUserPublicKeyCompletedEvent1);
            }
        }
        
        /// <summary>
        /// Subscribers for UpdatePublicKeyCompleted are kept in field UpdatePublicKeyCompletedEvent and changed only through
        /// the compare-and-swap loop below.
        /// </summary>
        public event UpdatePublicKeyCompletedEventHandler UpdatePublicKeyCompleted {
            // In this accessor, UpdatePublicKeyCompletedEvent is written only by the swap below,
            // never by a plain assignment. That is what keeps concurrent adds from losing each
            // other.
            add {
                UpdatePublicKeyCompletedEventHandler UpdatePublicKeyCompletedEvent2;
                // Reading a reference is atomic, so this plain read cannot return a torn value and
                // is good enough as a first guess. The swap supplies the authoritative value.
                UpdatePublicKeyCompletedEvent2 = this.UpdatePublicKeyCompletedEvent;
                UpdatePublicKeyCompletedEventHandler UpdatePublicKeyCompletedEvent3;
                UpdatePublicKeyCompletedEventHandler UpdatePublicKeyCompletedEvent1;
                do {
                    // On the first pass this copies the initial read; on later passes it copies
                    // the value returned by the failed swap.
                    UpdatePublicKeyCompletedEvent1 = UpdatePublicKeyCompletedEvent2;
                    // Worked case with nothing subscribed: the comparand is null and Combine(null,
                    // H) is H. The swap finds null, stores H and returns null, which equals the
                    // comparand, so one pass is enough.
                    UpdatePublicKeyCompletedEvent3 = ((UpdatePublicKeyCompletedEventHandler)(System.Delegate.Combine(UpdatePublicKeyCompletedEvent1, value)));
                    // Atomic publish to UpdatePublicKeyCompletedEvent. The return value is UpdatePublicKeyCompletedEvent as it was just before the
                    // attempt.
                    UpdatePublicKeyCompletedEvent2 = System.Threading.Interlocked.CompareExchange(ref this.UpdatePublicKeyCompletedEvent, UpdatePublicKeyCompletedEvent3, UpdatePublicKeyCompletedEvent1);
                }
                while ((object)UpdatePublicKeyCompletedEvent2 != (object)UpdatePublicKeyCompletedEvent1);
            }
            // Unsubscribe path for UpdatePublicKeyCompleted. It uses the same field as add, so
            // both accessors act on one list.
            remove {
                UpdatePublicKeyCompletedEventHandler UpdatePublicKeyCompletedEvent2;
                UpdatePublicKeyCompletedEvent2 = this.UpdatePublicKeyCompletedEvent;
                UpdatePublicKeyCompletedEventHandler UpdatePublicKeyCompletedEvent3;
                UpdatePublicKeyCompletedEventHandler UpdatePublicKeyCompletedEvent1;
                do {
                    UpdatePublicKeyCompletedEvent1 = UpdatePublicKeyCompletedEvent2;
                    // Trace: [H] minus H is null. The swap stores null and returns [H], which is
                    // the comparand, so the loop ends with no handlers left.
                    UpdatePublicKeyCompletedEvent3 = ((UpdatePublicKeyCompletedEventHandler)(System.Delegate.Remove(UpdatePublicKeyCompletedEvent1, value)));
                    // If a remove and a concurrent add race, whichever swaps second retries
                    // against the first one's result, so the final list reflects both operations.
                    UpdatePublicKeyCompletedEvent2 = System.Threading.Interlocked.CompareExchange(ref this.UpdatePublicKeyCompletedEvent, UpdatePublicKeyCompletedEvent3, UpdatePublicKeyCompletedEvent1);
                }
                while ((object)UpdatePublicKeyCompletedEvent2 != (object)UpdatePublicKeyCompletedEvent1);
            }
        }
        
        /// <summary>
        /// Subscribers for GetTransactionStatusCompleted are kept in field GetTransactionStatusCompletedEvent, using the same
        /// lock-free add and remove.
        /// </summary>
        public event GetTransactionStatusCompletedEventHandler GetTransactionStatusCompleted {
            // Every successful subscription produces a new delegate object. The object previously
            // held in GetTransactionStatusCompletedEvent is left intact for anyone still holding
            // it.
            add {
                GetTransactionStatusCompletedEventHandler GetTransactionStatusCompletedEvent2;
                GetTransactionStatusCompletedEvent2 = this.GetTransactionStatusCompletedEvent;
                // Candidate built from the comparand. It is published only if the comparand is
                // still the field's value when the swap runs.
                GetTransactionStatusCompletedEventHandler GetTransactionStatusCompletedEvent3;
                GetTransactionStatusCompletedEventHandler GetTransactionStatusCompletedEvent1;
                do {
                    // The comparand must be the same reference that Combine builds from. If it
                    // came from a separate read, the swap could succeed against a newer list while
                    // publishing one built from an older base, dropping a handler.
                    GetTransactionStatusCompletedEvent1 = GetTransactionStatusCompletedEvent2;
                    // Duplicate subscriptions are kept: adding H to [H] yields [H,H], and H then
                    // runs twice per invocation.
                    GetTransactionStatusCompletedEvent3 = ((GetTransactionStatusCompletedEventHandler)(System.Delegate.Combine(GetTransactionStatusCompletedEvent1, value)));
                    // Only stores the new list if GetTransactionStatusCompletedEvent still equals the snapshot, which prevents two
                    // concurrent subscriptions from dropping each other.
                    GetTransactionStatusCompletedEvent2 = System.Threading.Interlocked.CompareExchange(ref this.GetTransactionStatusCompletedEvent, GetTransactionStatusCompletedEvent3, GetTransactionStatusCompletedEvent1);
                }
                while ((object)GetTransactionStatusCompletedEvent2 != (object)GetTransactionStatusCompletedEvent1);
            }
            // Removal matches by target and method. A -= with a method group creates a new
            // delegate, yet it still finds a subscription made with the same method group on the
            // same object.
            remove {
                GetTransactionStatusCompletedEventHandler GetTransactionStatusCompletedEvent2;
                GetTransactionStatusCompletedEvent2 = this.GetTransactionStatusCompletedEvent;
                // Candidate after removal. It may be null when value was the last handler; the
                // cast and the swap both accept null.
                GetTransactionStatusCompletedEventHandler GetTransactionStatusCompletedEvent3;
                GetTransactionStatusCompletedEventHandler GetTransactionStatusCompletedEvent1;
                do {
                    GetTransactionStatusCompletedEvent1 = GetTransactionStatusCompletedEvent2;
                    GetTransactionStatusCompletedEvent3 = ((GetTransactionStatusCompletedEventHandler)(System.Delegate.Remove(GetTransactionStatusCompletedEvent1, value)));
                    // Retries until this thread's removal is the one stored in GetTransactionStatusCompletedEvent.
                    GetTransactionStatusCompletedEvent2 = System.Threading.Interlocked.CompareExchange(ref this.GetTransactionStatusCompletedEvent, GetTransactionStatusCompletedEvent3, GetTransactionStatusCompletedEvent1);
                }
                while ((object)GetTransactionStatusCompletedEvent2 != (object)GetTransactionStatusCompletedEvent1);
            }
        }
        
        /// <summary>
        /// Field GetTransRecipientsStatusCompletedEvent holds the subscribers for GetTransRecipientsStatusCompleted.
        /// </summary>
        public event GetTransRecipientsStatusCompletedEventHandler GetTransRecipientsStatusCompleted {
            // Subscriptions from different threads may land in either order. The order of
            // successful swaps decides the invocation order.
            add {
                GetTransRecipientsStatusCompletedEventHandler GetTransRecipientsStatusCompletedEvent2;
                // Snapshot of GetTransRecipientsStatusCompletedEvent.
                GetTransRecipientsStatusCompletedEvent2 = this.GetTransRecipientsStatusCompletedEvent;
                // New list for this pass. Combine does not check for duplicates.
                GetTransRecipientsStatusCompletedEventHandler GetTransRecipientsStatusCompletedEvent3;
                GetTransRecipientsStatusCompletedEventHandler GetTransRecipientsStatusCompletedEvent1;
                do {
                    GetTransRecipientsStatusCompletedEvent1 = GetTransRecipientsStatusCompletedEvent2;
                    // Combine(null, value) returns value, so the first subscription leaves GetTransRecipientsStatusCompletedEvent
                    // holding just that handler.
                    GetTransRecipientsStatusCompletedEvent3 = ((GetTransRecipientsStatusCompletedEventHandler)(System.Delegate.Combine(GetTransRecipientsStatusCompletedEvent1, value)));
                    // When the first two subscribers race, both start from null. The loser's swap
                    // returns the winner's handler, and its second pass combines that handler with
                    // its own.
                    GetTransRecipientsStatusCompletedEvent2 = System.Threading.Interlocked.CompareExchange(ref this.GetTransRecipientsStatusCompletedEvent, GetTransRecipientsStatusCompletedEvent3, GetTransRecipientsStatusCompletedEvent1);
                }
                while ((object)GetTransRecipientsStatusCompletedEvent2 != (object)GetTransRecipientsStatusCompletedEvent1);
            }
            // Unsubscribes from GetTransRecipientsStatusCompleted. A handler that is not in the
            // list leaves the field as it is and raises no exception.
            remove {
                GetTransRecipientsStatusCompletedEventHandler GetTransRecipientsStatusCompletedEvent2;
                GetTransRecipientsStatusCompletedEvent2 = this.GetTransRecipientsStatusCompletedEvent;
                GetTransRecipientsStatusCompletedEventHandler GetTransRecipientsStatusCompletedEvent3;
                GetTransRecipientsStatusCompletedEventHandler GetTransRecipientsStatusCompletedEvent1;
                do {
                    // Comparand for this pass. The swap below succeeds only if
                    // GetTransRecipientsStatusCompletedEvent still holds exactly this reference.
                    GetTransRecipientsStatusCompletedEvent1 = GetTransRecipientsStatusCompletedEvent2;
                    GetTransRecipientsStatusCompletedEvent3 = ((GetTransRecipientsStatusCompletedEventHandler)(System.Delegate.Remove(GetTransRecipientsStatusCompletedEvent1, value)));
                    // Without contention this swap succeeds on the first pass and returns the
                    // comparand, which ends the loop.
                    GetTransRecipientsStatusCompletedEvent2 = System.Threading.Interlocked.CompareExchange(ref this.GetTransRecipientsStatusCompletedEvent, GetTransRecipientsStatusCompletedEvent3, GetTransRecipientsStatusCompletedEvent1);
                }
                while ((object)GetTransRecipientsStatusCompletedEvent2 != (object)GetTransRecipientsStatusCompletedEvent1);
            }
        }
        
        /// <summary>
        /// Subscribers for GetTransRecipientsCompleted are stored in field GetTransRecipientsCompletedEvent.
        /// </summary>
        public event GetTransRecipientsCompletedEventHandler GetTransRecipientsCompleted {
            // Subscribes to GetTransRecipientsCompleted with one compare-and-swap per attempt. No
            // other field is read or written.
            add {
                // Latest observed value of GetTransRecipientsCompletedEvent. After the loop it
                // equals the comparand of the pass that succeeded.
                GetTransRecipientsCompletedEventHandler GetTransRecipientsCompletedEvent2;
                GetTransRecipientsCompletedEvent2 = this.GetTransRecipientsCompletedEvent;
                GetTransRecipientsCompletedEventHandler GetTransRecipientsCompletedEvent3;
                GetTransRecipientsCompletedEventHandler GetTransRecipientsCompletedEvent1;
                do {
                    GetTransRecipientsCompletedEvent1 = GetTransRecipientsCompletedEvent2;
                    // value is typed as GetTransRecipientsCompletedEventHandler, so Combine never
                    // sees mismatched delegate types here; with mismatched types it would throw.
                    GetTransRecipientsCompletedEvent3 = ((GetTransRecipientsCompletedEventHandler)(System.Delegate.Combine(GetTransRecipientsCompletedEvent1, value)));
                    // Writes GetTransRecipientsCompletedEvent only if no other thread replaced it since the snapshot.
                    GetTransRecipientsCompletedEvent2 = System.Threading.Interlocked.CompareExchange(ref this.GetTransRecipientsCompletedEvent, GetTransRecipientsCompletedEvent3, GetTransRecipientsCompletedEvent1);
                }
                while ((object)GetTransRecipientsCompletedEvent2 != (object)GetTransRecipientsCompletedEvent1);
            }
            // Unsubscribe path. Like add, it can be called from any thread at any time without a
            // lock.
            remove {
                GetTransRecipientsCompletedEventHandler GetTransRecipientsCompletedEvent2;
                GetTransRecipientsCompletedEvent2 = this.GetTransRecipientsCompletedEvent;
                GetTransRecipientsCompletedEventHandler GetTransRecipientsCompletedEvent3;
                GetTransRecipientsCompletedEventHandler GetTransRecipientsCompletedEvent1;
                do {
                    GetTransRecipientsCompletedEvent1 = GetTransRecipientsCompletedEvent2;
                    // Given [A,B,C] and value B, Remove yields [A,C], keeping the remaining
                    // handlers in their relative order.
                    GetTransRecipientsCompletedEvent3 = ((GetTransRecipientsCompletedEventHandler)(System.Delegate.Remove(GetTransRecipientsCompletedEvent1, value)));
                    // If this swap fails, the candidate is discarded and the removal is redone on
                    // the list the swap returned.
                    GetTransRecipientsCompletedEvent2 = System.Threading.Interlocked.CompareExchange(ref this.GetTransRecipientsCompletedEvent, GetTransRecipientsCompletedEvent3, GetTransRecipientsCompletedEvent1);
                }
                while ((object)GetTransRecipientsCompletedEvent2 != (object)GetTransRecipientsCompletedEvent1);
            }
        }
        
        /// <summary>
        /// Field GetSenderTransStatusCompletedEvent holds the subscribers for GetSenderTransStatusCompleted.
        /// </summary>
        public event GetSenderTransStatusCompletedEventHandler GetSenderTransStatusCompleted {
            // Handlers for GetSenderTransStatusCompleted are added by replacing the whole list. A
            // handler can only be appended at the end, never inserted in the middle.
            add {
                GetSenderTransStatusCompletedEventHandler GetSenderTransStatusCompletedEvent2;
                GetSenderTransStatusCompletedEvent2 = this.GetSenderTransStatusCompletedEvent;
                GetSenderTransStatusCompletedEventHandler GetSenderTransStatusCompletedEvent3;
                GetSenderTransStatusCompletedEventHandler GetSenderTransStatusCompletedEvent1;
                do {
                    GetSenderTransStatusCompletedEvent1 = GetSenderTransStatusCompletedEvent2;
                    GetSenderTransStatusCompletedEvent3 = ((GetSenderTransStatusCompletedEventHandler)(System.Delegate.Combine(GetSenderTransStatusCompletedEvent1, value)));
                    // On success this returns the comparand, the loop condition is false, and the
                    // loop exits with value at the end of the list.
                    GetSenderTransStatusCompletedEvent2 = System.Threading.Interlocked.CompareExchange(ref this.GetSenderTransStatusCompletedEvent, GetSenderTransStatusCompletedEvent3, GetSenderTransStatusCompletedEvent1);
                }
                while ((object)GetSenderTransStatusCompletedEvent2 != (object)GetSenderTransStatusCompletedEvent1);
            }
            // Once a handler is gone, a second -= for it finds nothing and stores the same
            // reference again, so repeated removals change nothing.
            remove {
                GetSenderTransStatusCompletedEventHandler GetSenderTransStatusCompletedEvent2;
                GetSenderTransStatusCompletedEvent2 = this.GetSenderTransStatusCompletedEvent;
                GetSenderTransStatusCompletedEventHandler GetSenderTransStatusCompletedEvent3;
                GetSenderTransStatusCompletedEventHandler GetSenderTransStatusCompletedEvent1;
                do {
                    // Because the comparand is refreshed on every pass, a removal works on the
                    // newest list seen, never on the first snapshot after a failure.
                    GetSenderTransStatusCompletedEvent1 = GetSenderTransStatusCompletedEvent2;
                    // Removing the only handler sets GetSenderTransStatusCompletedEvent to null.
                    GetSenderTransStatusCompletedEvent3 = ((GetSenderTransStatusCompletedEventHandler)(System.Delegate.Remove(GetSenderTransStatusCompletedEvent1, value)));
                    // When removal leaves null, code that copies
                    // GetSenderTransStatusCompletedEvent must check that copy for null before
                    // invoking it.
                    GetSenderTransStatusCompletedEvent2 = System.Threading.Interlocked.CompareExchange(ref this.GetSenderTransStatusCompletedEvent, GetSenderTransStatusCompletedEvent3, GetSenderTransStatusCompletedEvent1);
                }
                while ((object)GetSenderTransStatusCompletedEvent2 != (object)GetSenderTransStatusCompletedEvent1);
            }
        }
        
        /// <summary>
        /// Field UpdateTransRecipientStatusCompletedEvent holds the subscribers for UpdateTransRecipientStatusCompleted.
        /// </summary>
        public event UpdateTransRecipientStatusCompletedEventHandler UpdateTransRecipientStatusCompleted {
            // Adds a handler for UpdateTransRecipientStatusCompleted. value ends up after the
            // handlers that were present when the successful swap ran.
            add {
                UpdateTransRecipientStatusCompletedEventHandler UpdateTransRecipientStatusCompletedEvent2;
                // Starting snapshot of UpdateTransRecipientStatusCompletedEvent.
                UpdateTransRecipientStatusCompletedEvent2 = this.UpdateTransRecipientStatusCompletedEvent;
                UpdateTransRecipientStatusCompletedEventHandler UpdateTransRecipientStatusCompletedEvent3;
                UpdateTransRecipientStatusCompletedEventHandler UpdateTransRecipientStatusCompletedEvent1;
                do {
                    // Comparand for this pass: the same reference Combine reads on the next line
                    // and the swap compares against.
                    UpdateTransRecipientStatusCompletedEvent1 = UpdateTransRecipientStatusCompletedEvent2;
                    // A multicast value adds all of its handlers: [A] combined with [X,Y] gives
                    // [A,X,Y].
                    UpdateTransRecipientStatusCompletedEvent3 = ((UpdateTransRecipientStatusCompletedEventHandler)(System.Delegate.Combine(UpdateTransRecipientStatusCompletedEvent1, value)));
                    // Publishes the new list only when UpdateTransRecipientStatusCompletedEvent still matches the snapshot.
                    UpdateTransRecipientStatusCompletedEvent2 = System.Threading.Interlocked.CompareExchange(ref this.UpdateTransRecipientStatusCompletedEvent, UpdateTransRecipientStatusCompletedEvent3, UpdateTransRecipientStatusCompletedEvent1);
                }
                while ((object)UpdateTransRecipientStatusCompletedEvent2 != (object)UpdateTransRecipientStatusCompletedEvent1);
            }
            // Unsubscribes from UpdateTransRecipientStatusCompleted with the same lock-free loop
            // as add.
            remove {
                UpdateTransRecipientStatusCompletedEventHandler UpdateTransRecipientStatusCompletedEvent2;
                UpdateTransRecipientStatusCompletedEvent2 = this.UpdateTransRecipientStatusCompletedEvent;
                UpdateTransRecipientStatusCompletedEventHandler UpdateTransRecipientStatusCompletedEvent3;
                UpdateTransRecipientStatusCompletedEventHandler UpdateTransRecipientStatusCompletedEvent1;
                do {
                    UpdateTransRecipientStatusCompletedEvent1 = UpdateTransRecipientStatusCompletedEvent2;
                    // Remove compares delegates by equality, not by reference. value need not be
                    // the object that was added, only equal to it.
                    UpdateTransRecipientStatusCompletedEvent3 = ((UpdateTransRecipientStatusCompletedEventHandler)(System.Delegate.Remove(UpdateTransRecipientStatusCompletedEvent1, value)));
                    // If another thread removed the same handler first, this swap fails, the retry
                    // finds no match, and the loop stores the returned list unchanged.
                    UpdateTransRecipientStatusCompletedEvent2 = System.Threading.Interlocked.CompareExchange(ref this.UpdateTransRecipientStatusCompletedEvent, UpdateTransRecipientStatusCompletedEvent3, UpdateTransRecipientStatusCompletedEvent1);
                }
                while ((object)UpdateTransRecipientStatusCompletedEvent2 != (object)UpdateTransRecipientStatusCompletedEvent1);
            }
        }
        
        /// <summary>
        /// Field CreateNewTransactionCompletedEvent holds the subscribers for CreateNewTransactionCompleted.
        /// </summary>
        public event CreateNewTransactionCompletedEventHandler CreateNewTransactionCompleted {
            // Adds to CreateNewTransactionCompleted. Other threads may add or remove any number of
            // handlers between the read and the swap; the loop retries against their combined
            // result.
            add {
                // After a failure, this holds the list published by the competing thread, which
                // becomes the base for the next candidate.
                CreateNewTransactionCompletedEventHandler CreateNewTransactionCompletedEvent2;
                CreateNewTransactionCompletedEvent2 = this.CreateNewTransactionCompletedEvent;
                CreateNewTransactionCompletedEventHandler CreateNewTransactionCompletedEvent3;
                CreateNewTransactionCompletedEventHandler CreateNewTransactionCompletedEvent1;
                do {
                    CreateNewTransactionCompletedEvent1 = CreateNewTransactionCompletedEvent2;
                    // The candidate is a new delegate and CreateNewTransactionCompletedEvent1 is
                    // not modified, so a failed pass leaves nothing to undo.
                    CreateNewTransactionCompletedEvent3 = ((CreateNewTransactionCompletedEventHandler)(System.Delegate.Combine(CreateNewTransactionCompletedEvent1, value)));
                    // Returns what CreateNewTransactionCompletedEvent held when the swap ran.
                    // Reference equality with the comparand is the sole test of success.
                    CreateNewTransactionCompletedEvent2 = System.Threading.Interlocked.CompareExchange(ref this.CreateNewTransactionCompletedEvent, CreateNewTransactionCompletedEvent3, CreateNewTransactionCompletedEvent1);
                }
                while ((object)CreateNewTransactionCompletedEvent2 != (object)CreateNewTransactionCompletedEvent1);
            }
            // Removal for CreateNewTransactionCompleted. It follows the same steps as add, using
            // Remove instead of Combine.
            remove {
                CreateNewTransactionCompletedEventHandler CreateNewTransactionCompletedEvent2;
                CreateNewTransactionCompletedEvent2 = this.CreateNewTransactionCompletedEvent;
                CreateNewTransactionCompletedEventHandler CreateNewTransactionCompletedEvent3;
                CreateNewTransactionCompletedEventHandler CreateNewTransactionCompletedEvent1;
                do {
                    CreateNewTransactionCompletedEvent1 = CreateNewTransactionCompletedEvent2;
                    // Trace with [A,B] when removing C: there is no match, so the result is the
                    // same [A,B] reference, the swap writes it back, and the loop ends.
                    CreateNewTransactionCompletedEvent3 = ((CreateNewTransactionCompletedEventHandler)(System.Delegate.Remove(CreateNewTransactionCompletedEvent1, value)));
                    CreateNewTransactionCompletedEvent2 = System.Threading.Interlocked.CompareExchange(ref this.CreateNewTransactionCompletedEvent, CreateNewTransactionCompletedEvent3, CreateNewTransactionCompletedEvent1);
                }
                while ((object)CreateNewTransactionCompletedEvent2 != (object)CreateNewTransactionCompletedEvent1);
            }
        }
        
        /// <summary>
        /// Field GetAvailableTransactionsCompletedEvent holds the subscribers for GetAvailableTransactionsCompleted.
        /// </summary>
        public event GetAvailableTransactionsCompletedEventHandler GetAvailableTransactionsCompleted {
            // Adds to GetAvailableTransactionsCompleted. A handler is called once per invocation
            // for each time it was added.
            add {
                GetAvailableTransactionsCompletedEventHandler GetAvailableTransactionsCompletedEvent2;
                // Initial read of GetAvailableTransactionsCompletedEvent.
                GetAvailableTransactionsCompletedEvent2 = this.GetAvailableTransactionsCompletedEvent;
                // Candidate list. Other threads can see it only if this pass's swap succeeds.
                GetAvailableTransactionsCompletedEventHandler GetAvailableTransactionsCompletedEvent3;
                GetAvailableTransactionsCompletedEventHandler GetAvailableTransactionsCompletedEvent1;
                do {
                    // Comparand for the swap, refreshed from the previous pass's return value
                    // whenever a retry is needed.
                    GetAvailableTransactionsCompletedEvent1 = GetAvailableTransactionsCompletedEvent2;
                    GetAvailableTransactionsCompletedEvent3 = ((GetAvailableTransactionsCompletedEventHandler)(System.Delegate.Combine(GetAvailableTransactionsCompletedEvent1, value)));
                    // Stores the result only if GetAvailableTransactionsCompletedEvent is unchanged since the snapshot.
                    GetAvailableTransactionsCompletedEvent2 = System.Threading.Interlocked.CompareExchange(ref this.GetAvailableTransactionsCompletedEvent, GetAvailableTransactionsCompletedEvent3, GetAvailableTransactionsCompletedEvent1);
                }
                while ((object)GetAvailableTransactionsCompletedEvent2 != (object)GetAvailableTransactionsCompletedEvent1);
            }
            // Removes from GetAvailableTransactionsCompleted. If the handler is present more than
            // once, one call removes one copy.
            remove {
                GetAvailableTransactionsCompletedEventHandler GetAvailableTransactionsCompletedEvent2;
                GetAvailableTransactionsCompletedEvent2 = this.GetAvailableTransactionsCompletedEvent;
                GetAvailableTransactionsCompletedEventHandler GetAvailableTransactionsCompletedEvent3;
                GetAvailableTransactionsCompletedEventHandler GetAvailableTransactionsCompletedEvent1;
                do {
                    GetAvailableTransactionsCompletedEvent1 = GetAvailableTransactionsCompletedEvent2;
                    // Example with [A,B,A] and value [B,A]: the last run B,A is removed, leaving
                    // [A].
                    GetAvailableTransactionsCompletedEvent3 = ((GetAvailableTransactionsCompletedEventHandler)(System.Delegate.Remove(GetAvailableTransactionsCompletedEvent1, value)));
                    // Success is decided by reference. A list with equal contents built by another
                    // thread still counts as a change and causes a retry.
                    GetAvailableTransactionsCompletedEvent2 = System.Threading.Interlocked.CompareExchange(ref this.GetAvailableTransactionsCompletedEvent, GetAvailableTransactionsCompletedEvent3, GetAvailableTransactionsCompletedEvent1);
                }
                while ((object)GetAvailableTransactionsCompletedEvent2 != (object)GetAvailableTransactionsCompletedEvent1);
            }
        }
        
        /// <summary>
        /// Field UploadFileFTPCompletedEvent holds the subscribers for UploadFileFTPCompleted.
        /// </summary>
        public event UploadFileFTPCompletedEventHandler UploadFileFTPCompleted {
            // Adds a handler for UploadFileFTPCompleted. The AsyncUploadFileFTPCompleted list is
            // not touched.
            add {
                UploadFileFTPCompletedEventHandler UploadFileFTPCompletedEvent2;
                // Snapshot of UploadFileFTPCompletedEvent.
                UploadFileFTPCompletedEvent2 = this.UploadFileFTPCompletedEvent;
                UploadFileFTPCompletedEventHandler UploadFileFTPCompletedEvent3;
                UploadFileFTPCompletedEventHandler UploadFileFTPCompletedEvent1;
                do {
                    // Comparand for the swap: the same reference Combine uses on the next line.
                    UploadFileFTPCompletedEvent1 = UploadFileFTPCompletedEvent2;
                    // Example: [U] plus V gives [U,V], which is published only if
                    // UploadFileFTPCompletedEvent still holds [U].
                    UploadFileFTPCompletedEvent3 = ((UploadFileFTPCompletedEventHandler)(System.Delegate.Combine(UploadFileFTPCompletedEvent1, value)));
                    // Publishes only when UploadFileFTPCompletedEvent still matches.
                    UploadFileFTPCompletedEvent2 = System.Threading.Interlocked.CompareExchange(ref this.UploadFileFTPCompletedEvent, UploadFileFTPCompletedEvent3, UploadFileFTPCompletedEvent1);
                }
                while ((object)UploadFileFTPCompletedEvent2 != (object)UploadFileFTPCompletedEvent1);
            }
            // Removal for UploadFileFTPCompleted. It has no effect on AsyncUploadFileFTPCompleted
            // subscribers, even when one method handles both events.
            remove {
                UploadFileFTPCompletedEventHandler UploadFileFTPCompletedEvent2;
                UploadFileFTPCompletedEvent2 = this.UploadFileFTPCompletedEvent;
                UploadFileFTPCompletedEventHandler UploadFileFTPCompletedEvent3;
                UploadFileFTPCompletedEventHandler UploadFileFTPCompletedEvent1;
                do {
                    UploadFileFTPCompletedEvent1 = UploadFileFTPCompletedEvent2;
                    // Remove returns Delegate, so the result is cast back to
                    // UploadFileFTPCompletedEventHandler; a null result passes the cast.
                    UploadFileFTPCompletedEvent3 = ((UploadFileFTPCompletedEventHandler)(System.Delegate.Remove(UploadFileFTPCompletedEvent1, value)));
                    // Retries when UploadFileFTPCompletedEvent was changed by another thread.
                    UploadFileFTPCompletedEvent2 = System.Threading.Interlocked.CompareExchange(ref this.UploadFileFTPCompletedEvent, UploadFileFTPCompletedEvent3, UploadFileFTPCompletedEvent1);
                }
                while ((object)UploadFileFTPCompletedEvent2 != (object)UploadFileFTPCompletedEvent1);
            }
        }
        
        /// <summary>
        /// Field AsyncUploadFileFTPCompletedEvent holds the subscribers for AsyncUploadFileFTPCompleted. This list is separate
        /// from the one for UploadFileFTPCompleted.
        /// </summary>
        public event AsyncUploadFileFTPCompletedEventHandler AsyncUploadFileFTPCompleted {
            // Adds a handler for AsyncUploadFileFTPCompleted, using only
            // AsyncUploadFileFTPCompletedEvent.
            add {
                AsyncUploadFileFTPCompletedEventHandler AsyncUploadFileFTPCompletedEvent2;
                // Snapshot of AsyncUploadFileFTPCompletedEvent.
                AsyncUploadFileFTPCompletedEvent2 = this.AsyncUploadFileFTPCompletedEvent;
                AsyncUploadFileFTPCompletedEventHandler AsyncUploadFileFTPCompletedEvent3;
                // Comparand for the swap below. It must equal the field's value at swap time for
                // the new list to be stored.
                AsyncUploadFileFTPCompletedEventHandler AsyncUploadFileFTPCompletedEvent1;
                do {
                    AsyncUploadFileFTPCompletedEvent1 = AsyncUploadFileFTPCompletedEvent2;
                    // The cast holds because combining two AsyncUploadFileFTPCompletedEventHandler
                    // values yields a delegate of that same type.
                    AsyncUploadFileFTPCompletedEvent3 = ((AsyncUploadFileFTPCompletedEventHandler)(System.Delegate.Combine(AsyncUploadFileFTPCompletedEvent1, value)));
                    // Atomic publish to AsyncUploadFileFTPCompletedEvent.
                    AsyncUploadFileFTPCompletedEvent2 = System.Threading.Interlocked.CompareExchange(ref this.AsyncUploadFileFTPCompletedEvent, AsyncUploadFileFTPCompletedEvent3, AsyncUploadFileFTPCompletedEvent1);
                }
                while ((object)AsyncUploadFileFTPCompletedEvent2 != (object)AsyncUploadFileFTPCompletedEvent1);
            }
            // Removes a handler from AsyncUploadFileFTPCompleted with the same optimistic retry
            // loop.
            remove {
                AsyncUploadFileFTPCompletedEventHandler AsyncUploadFileFTPCompletedEvent2;
                AsyncUploadFileFTPCompletedEvent2 = this.AsyncUploadFileFTPCompletedEvent;
                AsyncUploadFileFTPCompletedEventHandler AsyncUploadFileFTPCompletedEvent3;
                AsyncUploadFileFTPCompletedEventHandler AsyncUploadFileFTPCompletedEvent1;
                do {
                    AsyncUploadFileFTPCompletedEvent1 = AsyncUploadFileFTPCompletedEvent2;
                    AsyncUploadFileFTPCompletedEvent3 = ((AsyncUploadFileFTPCompletedEventHandler)(System.Delegate.Remove(AsyncUploadFileFTPCompletedEvent1, value)));
                    // The swap returns the previous value whether or not it stored the new one.
                    // The loop condition below is therefore the only way the loop learns whether
                    // its removal took effect.
                    AsyncUploadFileFTPCompletedEvent2 = System.Threading.Interlocked.CompareExchange(ref this.AsyncUploadFileFTPCompletedEvent, AsyncUploadFileFTPCompletedEvent3, AsyncUploadFileFTPCompletedEvent1);
                }
                while ((object)AsyncUploadFileFTPCompletedEvent2 != (object)AsyncUploadFileFTPCompletedEvent1);
            }
        }
        
        /// <summary>
        /// Field GetStandardsCompletedEvent holds the subscribers for GetStandardsCompleted.
        /// </summary>
        public event GetStandardsCompletedEventHandler GetStandardsCompleted {
            // Adds to GetStandardsCompleted. Contention alone decides how often the loop repeats;
            // a single caller needs one pass.
            add {
                GetStandardsCompletedEventHandler GetStandardsCompletedEvent2;
                // Snapshot of GetStandardsCompletedEvent.
                GetStandardsCompletedEvent2 = this.GetStandardsCompletedEvent;
                GetStandardsCompletedEventHandler GetStandardsCompletedEvent3;
                GetStandardsCompletedEventHandler GetStandardsCompletedEvent1;
                do {
                    // Comparand for this pass: the value GetStandardsCompletedEvent must still
                    // hold for the new list to be stored.
                    GetStandardsCompletedEvent1 = GetStandardsCompletedEvent2;
                    // The new list has one more entry than the comparand when value is a single
                    // handler, or as many more as value's own invocation list holds.
                    GetStandardsCompletedEvent3 = ((GetStandardsCompletedEventHandler)(System.Delegate.Combine(GetStandardsCompletedEvent1, value)));
                    // Stores the list only if GetStandardsCompletedEvent is unchanged.
                    GetStandardsCompletedEvent2 = System.Threading.Interlocked.CompareExchange(ref this.GetStandardsCompletedEvent, GetStandardsCompletedEvent3, GetStandardsCompletedEvent1);
                }
                while ((object)GetStandardsCompletedEvent2 != (object)GetStandardsCompletedEvent1);
            }
            // Removes from GetStandardsCompleted. Other events' lists stay unchanged even when the
            // same handler method is subscribed to several events.
            remove {
                GetStandardsCompletedEventHandler GetStandardsCompletedEvent2;
                GetStandardsCompletedEvent2 = this.GetStandardsCompletedEvent;
                GetStandardsCompletedEventHandler GetStandardsCompletedEvent3;
                GetStandardsCompletedEventHandler GetStandardsCompletedEvent1;
                do {
                    GetStandardsCompletedEvent1 = GetStandardsCompletedEvent2;
                    GetStandardsCompletedEvent3 = ((GetStandardsCompletedEventHandler)(System.Delegate.Remove(GetStandardsCompletedEvent1, value)));
                    // A failed swap returns the list another thread published, and the next pass
                    // removes value from that list instead.
                    GetStandardsCompletedEvent2 = System.Threading.Interlocked.CompareExchange(ref this.GetStandardsCompletedEvent, GetStandardsCompletedEvent3, GetStandardsCompletedEvent1);
                }
                while ((object)GetStandardsCompletedEvent2 != (object)GetStandardsCompletedEvent1);
            }
        }
        
        /// <summary>
        /// Field GetStandardLinkCompletedEvent holds the subscribers for GetStandardLinkCompleted.
        /// </summary>
        public event GetStandardLinkCompletedEventHandler GetStandardLinkCompleted {
            // Adds a handler for GetStandardLinkCompleted. Between passes the field can hold lists
            // built by any number of other threads.
            add {
                GetStandardLinkCompletedEventHandler GetStandardLinkCompletedEvent2;
                // Snapshot of GetStandardLinkCompletedEvent.
                GetStandardLinkCompletedEvent2 = this.GetStandardLinkCompletedEvent;
                GetStandardLinkCompletedEventHandler GetStandardLinkCompletedEvent3;
                GetStandardLinkCompletedEventHandler GetStandardLinkCompletedEvent1;
                do {
                    GetStandardLinkCompletedEvent1 = GetStandardLinkCompletedEvent2;
                    // Worked race: the snapshot is null and another thread stores [P] first. This
                    // swap returns [P], so the retry builds [P,Q] from it.
                    GetStandardLinkCompletedEvent3 = ((GetStandardLinkCompletedEventHandler)(System.Delegate.Combine(GetStandardLinkCompletedEvent1, value)));
                    // Atomic publish to GetStandardLinkCompletedEvent.
                    GetStandardLinkCompletedEvent2 = System.Threading.Interlocked.CompareExchange(ref this.GetStandardLinkCompletedEvent, GetStandardLinkCompletedEvent3, GetStandardLinkCompletedEvent1);
                }
                while ((object)GetStandardLinkCompletedEvent2 != (object)GetStandardLinkCompletedEvent1);
            }
            // Removes a handler from GetStandardLinkCompleted. The loop ends once the field holds
            // the reduced list, or holds the same list when value was absent.
            remove {
                GetStandardLinkCompletedEventHandler GetStandardLinkCompletedEvent2;
                GetStandardLinkCompletedEvent2 = this.GetStandardLinkCompletedEvent;
                GetStandardLinkCompletedEventHandler GetStandardLinkCompletedEvent3;
                GetStandardLinkCompletedEventHandler GetStandardLinkCompletedEvent1;
                do {
                    GetStandardLinkCompletedEvent1 = GetStandardLinkCompletedEvent2;
                    // When value occurs several times, each call takes out only its last
                    // occurrence.
                    GetStandardLinkCompletedEvent3 = ((GetStandardLinkCompletedEventHandler)(System.Delegate.Remove(GetStandardLinkCompletedEvent1, value)));
                    // Retries when GetStandardLinkCompletedEvent changed under this thread.
                    GetStandardLinkCompletedEvent2 = System.Threading.Interlocked.CompareExchange(ref this.GetStandardLinkCompletedEvent, GetStandardLinkCompletedEvent3, GetStandardLinkCompletedEvent1);
                }
                while ((object)GetStandardLinkCompletedEvent2 != (object)GetStandardLinkCompletedEvent1);
            }
        }
        
        /// <summary>
        /// Field GetEmergencySendLinkCompletedEvent holds the subscribers for GetEmergencySendLinkCompleted.
        /// </summary>
        public event GetEmergencySendLinkCompletedEventHandler GetEmergencySendLinkCompleted {
            // Adds a handler for GetEmergencySendLinkCompleted. Accessors of other events swap
            // different fields, so they never cause retries here.
            add {
                GetEmergencySendLinkCompletedEventHandler GetEmergencySendLinkCompletedEvent2;
                // Snapshot of GetEmergencySendLinkCompletedEvent.
                GetEmergencySendLinkCompletedEvent2 = this.GetEmergencySendLinkCompletedEvent;
                GetEmergencySendLinkCompletedEventHandler GetEmergencySendLinkCompletedEvent3;
                GetEmergencySendLinkCompletedEventHandler GetEmergencySendLinkCompletedEvent1;
                do {
                    // Comparand for this pass, refreshed from the swap's return value after any
                    // failure.
                    GetEmergencySendLinkCompletedEvent1 = GetEmergencySendLinkCompletedEvent2;
                    // With value null and no subscribers, Combine(null, null) is null. The swap
                    // then stores null over null and the event stays without handlers.
                    GetEmergencySendLinkCompletedEvent3 = ((GetEmergencySendLinkCompletedEventHandler)(System.Delegate.Combine(GetEmergencySendLinkCompletedEvent1, value)));
                    // Publishes only when GetEmergencySendLinkCompletedEvent matches the snapshot.
                    GetEmergencySendLinkCompletedEvent2 = System.Threading.Interlocked.CompareExchange(ref this.GetEmergencySendLinkCompletedEvent, GetEmergencySendLinkCompletedEvent3, GetEmergencySendLinkCompletedEvent1);
                }
                while ((object)GetEmergencySendLinkCompletedEvent2 != (object)GetEmergencySendLinkCompletedEvent1);
            }
            // Removes a handler from GetEmergencySendLinkCompleted using the compare-and-swap
            // loop.
            remove {
                GetEmergencySendLinkCompletedEventHandler GetEmergencySendLinkCompletedEvent2;
                GetEmergencySendLinkCompletedEvent2 = this.GetEmergencySendLinkCompletedEvent;
                GetEmergencySendLinkCompletedEventHandler GetEmergencySendLinkCompletedEvent3;
                GetEmergencySendLinkCompletedEventHandler GetEmergencySendLinkCompletedEvent1;
                do {
                    GetEmergencySendLinkCompletedEvent1 = GetEmergencySendLinkCompletedEvent2;
                    // Example: [E,F] minus E yields [F], which is stored only if
                    // GetEmergencySendLinkCompletedEvent still holds [E,F].
                    GetEmergencySendLinkCompletedEvent3 = ((GetEmergencySendLinkCompletedEventHandler)(System.Delegate.Remove(GetEmergencySendLinkCompletedEvent1, value)));
                    // On failure the newer list is returned and becomes the comparand on the next
                    // pass.
                    GetEmergencySendLinkCompletedEvent2 = System.Threading.Interlocked.CompareExchange(ref this.GetEmergencySendLinkCompletedEvent, GetEmergencySendLinkCompletedEvent3, GetEmergencySendLinkCompletedEvent1);
                }
                while ((object)GetEmergencySendLinkCompletedEvent2 != (object)GetEmergencySendLinkCompletedEvent1);
            }
        }
        
        /// <summary>
        /// Field GetOEMCompaniesCompletedEvent holds the subscribers for GetOEMCompaniesCompleted.
        /// </summary>
        public event GetOEMCompaniesCompletedEventHandler GetOEMCompaniesCompleted {
            // Adds a handler for GetOEMCompaniesCompleted. The accessor returns only after the new
            // list has been published.
            add {
                GetOEMCompaniesCompletedEventHandler GetOEMCompaniesCompletedEvent2;
                // Snapshot of GetOEMCompaniesCompletedEvent.
                GetOEMCompaniesCompletedEvent2 = this.GetOEMCompaniesCompletedEvent;
                // Candidate holding the comparand's handlers followed by value.
                GetOEMCompaniesCompletedEventHandler GetOEMCompaniesCompletedEvent3;
                GetOEMCompaniesCompletedEventHandler GetOEMCompaniesCompletedEvent1;
                do {
                    // Comparand, taken from the latest value observed in
                    // GetOEMCompaniesCompletedEvent.
                    GetOEMCompaniesCompletedEvent1 = GetOEMCompaniesCompletedEvent2;
                    GetOEMCompaniesCompletedEvent3 = ((GetOEMCompaniesCompletedEventHandler)(System.Delegate.Combine(GetOEMCompaniesCompletedEvent1, value)));
                    // Atomic publish to GetOEMCompaniesCompletedEvent.
                    GetOEMCompaniesCompletedEvent2 = System.Threading.Interlocked.CompareExchange(ref this.GetOEMCompaniesCompletedEvent, GetOEMCompaniesCompletedEvent3, GetOEMCompaniesCompletedEvent1);
                }
                while ((object)GetOEMCompaniesCompletedEvent2 != (object)GetOEMCompaniesCompletedEvent1);
            }
            // Removes a handler from GetOEMCompaniesCompleted. It returns once the field holds a
            // list without that occurrence, or value was not present.
            remove {
                GetOEMCompaniesCompletedEventHandler GetOEMCompaniesCompletedEvent2;
                GetOEMCompaniesCompletedEvent2 = this.GetOEMCompaniesCompletedEvent;
                GetOEMCompaniesCompletedEventHandler GetOEMCompaniesCompletedEvent3;
                GetOEMCompaniesCompletedEventHandler GetOEMCompaniesCompletedEvent1;
                do {
                    GetOEMCompaniesCompletedEvent1 = GetOEMCompaniesCompletedEvent2;
                    // Matching uses delegate equality, so two delegates for the same static method
                    // compare equal and either one removes the subscription.
                    GetOEMCompaniesCompletedEvent3 = ((GetOEMCompaniesCompletedEventHandler)(System.Delegate.Remove(GetOEMCompaniesCompletedEvent1, value)));
                    // Publishes the reduced list if GetOEMCompaniesCompletedEvent is unchanged;
                    // otherwise it reports the newer list for another pass.
                    GetOEMCompaniesCompletedEvent2 = System.Threading.Interlocked.CompareExchange(ref this.GetOEMCompaniesCompletedEvent, GetOEMCompaniesCompletedEvent3, GetOEMCompaniesCompletedEvent1);
                }
                while ((object)GetOEMCompaniesCompletedEvent2 != (object)GetOEMCompaniesCompletedEvent1);
            }
        }
        
        /// <summary>
        /// Field GetOEMCompanyUsersCompletedEvent holds the subscribers for GetOEMCompanyUsersCompleted.
        /// </summary>
        public event GetOEMCompanyUsersCompletedEventHandler GetOEMCompanyUsersCompleted {
            // Adds a handler for GetOEMCompanyUsersCompleted through a compare-and-swap on
            // GetOEMCompanyUsersCompletedEvent.
            add {
                GetOEMCompanyUsersCompletedEventHandler GetOEMCompanyUsersCompletedEvent2;
                // Snapshot of GetOEMCompanyUsersCompletedEvent.
                GetOEMCompanyUsersCompletedEvent2 = this.GetOEMCompanyUsersCompletedEvent;
                GetOEMCompanyUsersCompletedEventHandler GetOEMCompanyUsersCompletedEvent3;
                GetOEMCompanyUsersCompletedEventHandler GetOEMCompanyUsersCompletedEvent1;
                do {
                    // Comparand for this pass; GetOEMCompanyUsersCompletedEvent must still hold it
                    // for the swap to write.
                    GetOEMCompanyUsersCompletedEvent1 = GetOEMCompanyUsersCompletedEvent2;
                    GetOEMCompanyUsersCompletedEvent3 = ((GetOEMCompanyUsersCompletedEventHandler)(System.Delegate.Combine(GetOEMCompanyUsersCompletedEvent1, value)));
                    // Stores the list only if GetOEMCompanyUsersCompletedEvent is unchanged.
                    GetOEMCompanyUsersCompletedEvent2 = System.Threading.Interlocked.CompareExchange(ref this.GetOEMCompanyUsersCompletedEvent, GetOEMCompanyUsersCompletedEvent3, GetOEMCompanyUsersCompletedEvent1);
                }
                while ((object)GetOEMCompanyUsersCompletedEvent2 != (object)GetOEMCompanyUsersCompletedEvent1);
            }
            // Removes a handler from GetOEMCompanyUsersCompleted.
            remove {
                GetOEMCompanyUsersCompletedEventHandler GetOEMCompanyUsersCompletedEvent2;
                GetOEMCompanyUsersCompletedEvent2 = this.GetOEMCompanyUsersCompletedEvent;
                GetOEMCompanyUsersCompletedEventHandler GetOEMCompanyUsersCompletedEvent3;
                GetOEMCompanyUsersCompletedEventHandler GetOEMCompanyUsersCompletedEvent1;
                do {
                    GetOEMCompanyUsersCompletedEvent1 = GetOEMCompanyUsersCompletedEvent2;
                    // H subscribed twice, with [H,G,H]: the first removal gives [H,G] and the
                    // second gives [G].
                    GetOEMCompanyUsersCompletedEvent3 = ((GetOEMCompanyUsersCompletedEventHandler)(System.Delegate.Remove(GetOEMCompanyUsersCompletedEvent1, value)));
                    // If the swap fails, the list it returns is the base for the next removal
                    // attempt.
                    GetOEMCompanyUsersCompletedEvent2 = System.Threading.Interlocked.CompareExchange(ref this.GetOEMCompanyUsersCompletedEvent, GetOEMCompanyUsersCompletedEvent3, GetOEMCompanyUsersCompletedEvent1);
                }
                while ((object)GetOEMCompanyUsersCompletedEvent2 != (object)GetOEMCompanyUsersCompletedEvent1);
            }
        }
        
        /// <summary>
        /// Field GetOEMCompDepartmentsCompletedEvent holds the subscribers for GetOEMCompDepartmentsCompleted.
        /// </summary>
        public event GetOEMCompDepartmentsCompletedEventHandler GetOEMCompDepartmentsCompleted {
            // Adds a handler for GetOEMCompDepartmentsCompleted; value goes at the end of the
            // list.
            add {
                GetOEMCompDepartmentsCompletedEventHandler GetOEMCompDepartmentsCompletedEvent2;
                // Snapshot of GetOEMCompDepartmentsCompletedEvent.
                GetOEMCompDepartmentsCompletedEvent2 = this.GetOEMCompDepartmentsCompletedEvent;
                GetOEMCompDepartmentsCompletedEventHandler GetOEMCompDepartmentsCompletedEvent3;
                GetOEMCompDepartmentsCompletedEventHandler GetOEMCompDepartmentsCompletedEvent1;
                do {
                    // Comparand for the swap, equal to the base that Combine uses.
                    GetOEMCompDepartmentsCompletedEvent1 = GetOEMCompDepartmentsCompletedEvent2;
                    // Example: [D] combined with E gives [D,E]. That list is stored only if
                    // GetOEMCompDepartmentsCompletedEvent still holds [D] at the swap.
                    GetOEMCompDepartmentsCompletedEvent3 = ((GetOEMCompDepartmentsCompletedEventHandler)(System.Delegate.Combine(GetOEMCompDepartmentsCompletedEvent1, value)));
                    // Atomic publish to GetOEMCompDepartmentsCompletedEvent.
                    GetOEMCompDepartmentsCompletedEvent2 = System.Threading.Interlocked.CompareExchange(ref this.GetOEMCompDepartmentsCompletedEvent, GetOEMCompDepartmentsCompletedEvent3, GetOEMCompDepartmentsCompletedEvent1);
                }
                while ((object)GetOEMCompDepartmentsCompletedEvent2 != (object)GetOEMCompDepartmentsCompletedEvent1);
            }
            // Removes a handler from GetOEMCompDepartmentsCompleted.
            remove {
                GetOEMCompDepartmentsCompletedEventHandler GetOEMCompDepartmentsCompletedEvent2;
                GetOEMCompDepartmentsCompletedEvent2 = this.GetOEMCompDepartmentsCompletedEvent;
                GetOEMCompDepartmentsCompletedEventHandler GetOEMCompDepartmentsCompletedEvent3;
                GetOEMCompDepartmentsCompletedEventHandler GetOEMCompDepartmentsCompletedEvent1;
                do {
                    GetOEMCompDepartmentsCompletedEvent1 = GetOEMCompDepartmentsCompletedEvent2;
                    // If value is not in the list, the same reference comes back and the loop ends
                    // after one swap that changes nothing.
                    GetOEMCompDepartmentsCompletedEvent3 = ((GetOEMCompDepartmentsCompletedEventHandler)(System.Delegate.Remove(GetOEMCompDepartmentsCompletedEvent1, value)));
                    // A successful swap returns the comparand, which ends the loop with the
                    // reduced list stored.
                    GetOEMCompDepartmentsCompletedEvent2 = System.Threading.Interlocked.CompareExchange(ref this.GetOEMCompDepartmentsCompletedEvent, GetOEMCompDepartmentsCompletedEvent3, GetOEMCompDepartmentsCompletedEvent1);
                }
                while ((object)GetOEMCompDepartmentsCompletedEvent2 != (object)GetOEMCompDepartmentsCompletedEvent1);
            }
        }
        
        /// <summary>
        /// Field GetOEMCompDepartUsersCompletedEvent holds the subscribers for GetOEMCompDepartUsersCompleted.
        /// </summary>
        public event GetOEMCompDepartUsersCompletedEventHandler GetOEMCompDepartUsersCompleted {
            // Adds a handler for GetOEMCompDepartUsersCompleted.
            add {
                GetOEMCompDepartUsersCompletedEventHandler GetOEMCompDepartUsersCompletedEvent2;
                // Snapshot of GetOEMCompDepartUsersCompletedEvent.
                GetOEMCompDepartUsersCompletedEvent2 = this.GetOEMCompDepartUsersCompletedEvent;
                GetOEMCompDepartUsersCompletedEventHandler GetOEMCompDepartUsersCompletedEvent3;
                GetOEMCompDepartUsersCompletedEventHandler GetOEMCompDepartUsersCompletedEvent1;
                do {
                    // Comparand for this pass; after a failure it is the list another thread
                    // published.
                    GetOEMCompDepartUsersCompletedEvent1 = GetOEMCompDepartUsersCompletedEvent2;
                    // Combine builds a new list and leaves the comparand untouched, so other
                    // threads still holding the comparand see no change.
                    GetOEMCompDepartUsersCompletedEvent3 = ((GetOEMCompDepartUsersCompletedEventHandler)(System.Delegate.Combine(GetOEMCompDepartUsersCompletedEvent1, value)));
                    // Publishes only when GetOEMCompDepartUsersCompletedEvent still matches.
                    GetOEMCompDepartUsersCompletedEvent2 = System.Threading.Interlocked.CompareExchange(ref this.GetOEMCompDepartUsersCompletedEvent, GetOEMCompDepartUsersCompletedEvent3, GetOEMCompDepartUsersCompletedEvent1);
                }
                while ((object)GetOEMCompDepartUsersCompletedEvent2 != (object)GetOEMCompDepartUsersCompletedEvent1);
            }
            // Removes a handler from GetOEMCompDepartUsersCompleted.
            remove {
                GetOEMCompDepartUsersCompletedEventHandler GetOEMCompDepartUsersCompletedEvent2;
                GetOEMCompDepartUsersCompletedEvent2 = this.GetOEMCompDepartUsersCompletedEvent;
                GetOEMCompDepartUsersCompletedEventHandler GetOEMCompDepartUsersCompletedEvent3;
                GetOEMCompDepartUsersCompletedEventHandler GetOEMCompDepartUsersCompletedEvent1;
                do {
                    // Comparand refreshed on every pass, so the removal always works on the latest
                    // list seen.
                    GetOEMCompDepartUsersCompletedEvent1 = GetOEMCompDepartUsersCompletedEvent2;
                    // Remove matches by method and target: any delegate equal to a subscribed one
                    // removes its last occurrence.
                    GetOEMCompDepartUsersCompletedEvent3 = ((GetOEMCompDepartUsersCompletedEventHandler)(System.Delegate.Remove(GetOEMCompDepartUsersCompletedEvent1, value)));
                    // Retries when GetOEMCompDepartUsersCompletedEvent changed.
                    GetOEMCompDepartUsersCompletedEvent2 = System.Threading.Interlocked.CompareExchange(ref this.GetOEMCompDepartUsersCompletedEvent, GetOEMCompDepartUsersCompletedEvent3, GetOEMCompDepartUsersCompletedEvent1);
                }
                while ((object)GetOEMCompDepartUsersCompletedEvent2 != (object)GetOEMCompDepartUsersCompletedEvent1);
            }
        }
        
        /// <summary>
        /// Field GetOEMCompLocationDetailsCompletedEvent holds the subscribers for GetOEMCompLocationDetailsCompleted.
        /// </summary>
        public event GetOEMCompLocationDetailsCompletedEventHandler GetOEMCompLocationDetailsCompleted {
            // Adds a handler for GetOEMCompLocationDetailsCompleted.
            add {
                GetOEMCompLocationDetailsCompletedEventHandler GetOEMCompLocationDetailsCompletedEvent2;
                // Snapshot of GetOEMCompLocationDetailsCompletedEvent.
                GetOEMCompLocationDetailsCompletedEvent2 = this.GetOEMCompLocationDetailsCompletedEvent;
                GetOEMCompLocationDetailsCompletedEventHandler GetOEMCompLocationDetailsCompletedEvent3;
                GetOEMCompLocationDetailsCompletedEventHandler GetOEMCompLocationDetailsCompletedEvent1;
                do {
                    // Comparand for the swap; a retry replaces it with whatever the failed swap
                    // returned.
                    GetOEMCompLocationDetailsCompletedEvent1 = GetOEMCompLocationDetailsCompletedEvent2;
                    // With no subscribers yet, this yields value itself, so after the swap the
                    // field holds exactly the delegate passed in.
                    GetOEMCompLocationDetailsCompletedEvent3 = ((GetOEMCompLocationDetailsCompletedEventHandler)(System.Delegate.Combine(GetOEMCompLocationDetailsCompletedEvent1, value)));
                    // Atomic publish to GetOEMCompLocationDetailsCompletedEvent.
                    GetOEMCompLocationDetailsCompletedEvent2 = System.Threading.Interlocked.CompareExchange(ref this.GetOEMCompLocationDetailsCompletedEvent, GetOEMCompLocationDetailsCompletedEvent3, GetOEMCompLocationDetailsCompletedEvent1);
                }
                while ((object)GetOEMCompLocationDetailsCompletedEvent2 != (object)GetOEMCompLocationDetailsCompletedEvent1);
            }
            // Removes a handler from GetOEMCompLocationDetailsCompleted.
            remove {
                GetOEMCompLocationDetailsCompletedEventHandler GetOEMCompLocationDetailsCompletedEvent2;
                GetOEMCompLocationDetailsCompletedEvent2 = this.GetOEMCompLocationDetailsCompletedEvent;
                GetOEMCompLocationDetailsCompletedEventHandler GetOEMCompLocationDetailsCompletedEvent3;
                GetOEMCompLocationDetailsCompletedEventHandler GetOEMCompLocationDetailsCompletedEvent1;
                do {
                    GetOEMCompLocationDetailsCompletedEvent1 = GetOEMCompLocationDetailsCompletedEvent2;
                    // Example: [L,M,L] minus L gives [L,M]; a second removal of L leaves [M].
                    GetOEMCompLocationDetailsCompletedEvent3 = ((GetOEMCompLocationDetailsCompletedEventHandler)(System.Delegate.Remove(GetOEMCompLocationDetailsCompletedEvent1, value)));
                    // A failed swap returns the other thread's list, and the loop repeats the
                    // removal on it.
                    GetOEMCompLocationDetailsCompletedEvent2 = System.Threading.Interlocked.CompareExchange(ref this.GetOEMCompLocationDetailsCompletedEvent, GetOEMCompLocationDetailsCompletedEvent3, GetOEMCompLocationDetailsCompletedEvent1);
                }
                while ((object)GetOEMCompLocationDetailsCompletedEvent2 != (object)GetOEMCompLocationDetailsCompletedEvent1);
            }
        }
        
        /// <summary>
        /// Field GetCommonVNForLocationCompletedEvent holds the subscribers for GetCommonVNForLocationCompleted, using the same
        /// lock-free pattern.
        /// </summary>
        public event GetCommonVNForLocationCompletedEventHandler GetCommonVNForLocationCompleted
        {
            // Adds a handler for GetCommonVNForLocationCompleted; the steps are the same as the
            // other add accessors despite the different brace layout.
            add {
                GetCommonVNForLocationCompletedEventHandler GetCommonVNForLocationCompletedEvent2;
                // Snapshot of GetCommonVNForLocationCompletedEvent.
                GetCommonVNForLocationCompletedEvent2 = this.GetCommonVNForLocationCompletedEvent;
                GetCommonVNForLocationCompletedEventHandler GetCommonVNForLocationCompletedEvent3;
                GetCommonVNForLocationCompletedEventHandler GetCommonVNForLocationCompletedEvent1;
                // One attempt always runs before the reference check decides whether to retry.
                do
                {
                    // Comparand for this pass, taken from the latest value observed in
                    // GetCommonVNForLocationCompletedEvent.
                    GetCommonVNForLocationCompletedEvent1 = GetCommonVNForLocationCompletedEvent2;
                    // Example: [C] plus D gives [C,D], and D runs after C whenever the stored list
                    // is invoked.
                    GetCommonVNForLocationCompletedEvent3 = ((GetCommonVNForLocationCompletedEventHandler)(System.Delegate.Combine(GetCommonVNForLocationCompletedEvent1, value)));
                    // Stores the list only if GetCommonVNForLocationCompletedEvent is unchanged.
                    GetCommonVNForLocationCompletedEvent2 = System.Threading.Interlocked.CompareExchange(ref this.GetCommonVNForLocationCompletedEvent, GetCommonVNForLocationCompletedEvent3, GetCommonVNForLocationCompletedEvent1);
                }
                while ((object)GetCommonVNForLocationCompletedEvent2 != (object)GetCommonVNForLocationCompletedEvent1);
            }
            // Removes a handler from GetCommonVNForLocationCompleted.
            remove {
                GetCommonVNForLocationCompletedEventHandler GetCommonVNForLocationCompletedEvent2;
                GetCommonVNForLocationCompletedEvent2 = this.GetCommonVNForLocationCompletedEvent;
                GetCommonVNForLocationCompletedEventHandler GetCommonVNForLocationCompletedEvent3;
                GetCommonVNForLocationCompletedEventHandler GetCommonVNForLocationCompletedEvent1;
                // The removal loop always runs at least once, even when the field is null.
                do
                {
                    // Comparand for the removal pass. The swap stores the reduced list only if the
                    // field still holds this reference.
                    GetCommonVNForLocationCompletedEvent1 = GetCommonVNForLocationCompletedEvent2;
                    // If value is absent, the result is the comparand itself and the swap changes
                    // nothing.
                    GetCommonVNForLocationCompletedEvent3 = ((GetCommonVNForLocationCompletedEventHandler)(System.Delegate.Remove(GetCommonVNForLocationCompletedEvent1, value)));
                    // On failure this returns the list published by another thread, and the next
                    // pass removes value from it.
                    GetCommonVNForLocationCompletedEvent2 = System.Threading.Interlocked.CompareExchange(ref this.GetCommonVNForLocationCompletedEvent, GetCommonVNForLocationCompletedEvent3, GetCommonVNForLocationCompletedEvent1);
                }
                while ((object)GetCommonVNForLocationCompletedEvent2 != (object)GetCommonVNForLocationCompletedEvent1);
            }
        }

        /// <summary>
        /// Field GetRecipientVNDetailsCompletedEvent holds the subscribers for GetRecipientVNDetailsCompleted.
        /// </summary>
        public event GetRecipientVNDetailsCompletedEventHandler GetRecipientVNDetailsCompleted {
            // Adds a handler for GetRecipientVNDetailsCompleted.
            add {
                GetRecipientVNDetailsCompletedEventHandler GetRecipientVNDetailsCompletedEvent2;
                // Snapshot of GetRecipientVNDetailsCompletedEvent.
                GetRecipientVNDetailsCompletedEvent2 = this.GetRecipientVNDetailsCompletedEvent;
                GetRecipientVNDetailsCompletedEventHandler GetRecipientVNDetailsCompletedEvent3;
                GetRecipientVNDetailsCompletedEventHandler GetRecipientVNDetailsCompletedEvent1;
                do {
                    // Comparand for this pass; after a failed swap it holds the list that the swap
                    // reported.
                    GetRecipientVNDetailsCompletedEvent1 = GetRecipientVNDetailsCompletedEvent2;
                    // Adding the same handler again yields two entries, so it runs twice per
                    // invocation until removed twice.
                    GetRecipientVNDetailsCompletedEvent3 = ((GetRecipientVNDetailsCompletedEventHandler)(System.Delegate.Combine(GetRecipientVNDetailsCompletedEvent1, value)));
                    // Atomic publish to GetRecipientVNDetailsCompletedEvent.
                    GetRecipientVNDetailsCompletedEvent2 = System.Threading.Interlocked.CompareExchange(ref this.GetRecipientVNDetailsCompletedEvent, GetRecipientVNDetailsCompletedEvent3, GetRecipientVNDetailsCompletedEvent1);
                }
                while ((object)GetRecipientVNDetailsCompletedEvent2 != (object)GetRecipientVNDetailsCompletedEvent1);
            }
            // Removes a handler from GetRecipientVNDetailsCompleted.
            remove {
                GetRecipientVNDetailsCompletedEventHandler GetRecipientVNDetailsCompletedEvent2;
                GetRecipientVNDetailsCompletedEvent2 = this.GetRecipientVNDetailsCompletedEvent;
                GetRecipientVNDetailsCompletedEventHandler GetRecipientVNDetailsCompletedEvent3;
                GetRecipientVNDetailsCompletedEventHandler GetRecipientVNDetailsCompletedEvent1;
                do {
                    GetRecipientVNDetailsCompletedEvent1 = GetRecipientVNDetailsCompletedEvent2;
                    // Example: [R,S] minus [R,S] removes the whole run and gives null, leaving no
                    // subscribers.
                    GetRecipientVNDetailsCompletedEvent3 = ((GetRecipientVNDetailsCompletedEventHandler)(System.Delegate.Remove(GetRecipientVNDetailsCompletedEvent1, value)));
                    // Publishes the reduced list only if GetRecipientVNDetailsCompletedEvent is
                    // unchanged; otherwise the loop retries with the returned value.
                    GetRecipientVNDetailsCompletedEvent2 = System.Threading.Interlocked.CompareExchange(ref this.GetRecipientVNDetailsCompletedEvent, GetRecipientVNDetailsCompletedEvent3, GetRecipientVNDetailsCompletedEvent1);
                }
                while ((object)GetRecipientVNDetailsCompletedEvent2 != (object)GetRecipientVNDetailsCompletedEvent1);
            }
        }
        
        /// <summary>
        /// Field GetTransactionReferenceNumberCompletedEvent holds the subscribers for GetTransactionReferenceNumberCompleted.
        /// </summary>
        public event GetTransactionReferenceNumberCompletedEventHandler GetTransactionReferenceNumberCompleted {
            // Adds a handler for GetTransactionReferenceNumberCompleted.
            add {
                GetTransactionReferenceNumberCompletedEventHandler GetTransactionReferenceNumberCompletedEvent2;
                // Snapshot of GetTransactionReferenceNumberCompletedEvent.
                GetTransactionReferenceNumberCompletedEvent2 = this.GetTransactionReferenceNumberCompletedEvent;
                GetTransactionReferenceNumberCompletedEventHandler GetTransactionReferenceNumberCompletedEvent3;
                GetTransactionReferenceNumberCompletedEventHandler GetTransactionReferenceNumberCompletedEvent1;
                do {
                    // Comparand for this pass, matched by reference against
                    // GetTransactionReferenceNumberCompletedEvent at the swap.
                    GetTransactionReferenceNumberCompletedEvent1 = GetTransactionReferenceNumberCompletedEvent2;
                    // The candidate is built without a lock, so concurrent callers may each build
                    // one. Only a candidate whose base is still current is published.
                    GetTransactionReferenceNumberCompletedEvent3 = ((GetTransactionReferenceNumberCompletedEventHandler)(System.Delegate.Combine(GetTransactionReferenceNumberCompletedEvent1, value)));
                    // Publishes only when GetTransactionReferenceNumberCompletedEvent matches the snapshot.
                    GetTransactionReferenceNumberCompletedEvent2 = System.Threading.Interlocked.CompareExchange(ref this.GetTransactionReferenceNumberCompletedEvent, GetTransactionReferenceNumberCompletedEvent3, GetTransactionReferenceNumberCompletedEvent1);
                }
                while ((object)GetTransactionReferenceNumberCompletedEvent2 != (object)GetTransactionReferenceNumberCompletedEvent1);
            }
            // Removes a handler from GetTransactionReferenceNumberCompleted.
            remove {
                GetTransactionReferenceNumberCompletedEventHandler GetTransactionReferenceNumberCompletedEvent2;
                GetTransactionReferenceNumberCompletedEvent2 = this.GetTransactionReferenceNumberCompletedEvent;
                GetTransactionReferenceNumberCompletedEventHandler GetTransactionReferenceNumberCompletedEvent3;
                GetTransactionReferenceNumberCompletedEventHandler GetTransactionReferenceNumberCompletedEvent1;
                do {
                    GetTransactionReferenceNumberCompletedEvent1 = GetTransactionReferenceNumberCompletedEvent2;
                    // Given [T,U,V] and value U, the result is [T,V], with the order of the
                    // remaining handlers kept.
                    GetTransactionReferenceNumberCompletedEvent3 = ((GetTransactionReferenceNumberCompletedEventHandler)(System.Delegate.Remove(GetTransactionReferenceNumberCompletedEvent1, value)));
                    // The swap either stores the reduced list or returns the newer one that caused
                    // it to fail.
                    GetTransactionReferenceNumberCompletedEvent2 = System.Threading.Interlocked.CompareExchange(ref this.GetTransactionReferenceNumberCompletedEvent, GetTransactionReferenceNumberCompletedEvent3, GetTransactionReferenceNumberCompletedEvent1);
                }
                while ((object)GetTransactionReferenceNumberCompletedEvent2 != (object)GetTransactionReferenceNumberCompletedEvent1);
            }
        }
        
        /// <summary>
        /// Field UpdateDepartmentCompletedEvent holds the subscribers for UpdateDepartmentCompleted.
        /// </summary>
        public event UpdateDepartmentCompletedEventHandler UpdateDepartmentCompleted {
            // Adds a handler for UpdateDepartmentCompleted.
            add {
                UpdateDepartmentCompletedEventHandler UpdateDepartmentCompletedEvent2;
                // Snapshot of UpdateDepartmentCompletedEvent.
                UpdateDepartmentCompletedEvent2 = this.UpdateDepartmentCompletedEvent;
                UpdateDepartmentCompletedEventHandler UpdateDepartmentCompletedEvent3;
                UpdateDepartmentCompletedEventHandler UpdateDepartmentCompletedEvent1;
                do {
                    // Comparand for the swap: the exact base reference that Combine reads.
                    UpdateDepartmentCompletedEvent1 = UpdateDepartmentCompletedEvent2;
                    // Example: a null field plus W gives W; [W] plus X gives [W,X].
                    UpdateDepartmentCompletedEvent3 = ((UpdateDepartmentCompletedEventHandler)(System.Delegate.Combine(UpdateDepartmentCompletedEvent1, value)));
                    // Atomic publish to UpdateDepartmentCompletedEvent.
                    UpdateDepartmentCompletedEvent2 = System.Threading.Interlocked.CompareExchange(ref this.UpdateDepartmentCompletedEvent, UpdateDepartmentCompletedEvent3, UpdateDepartmentCompletedEvent1);
                }
                while ((object)UpdateDepartmentCompletedEvent2 != (object)UpdateDepartmentCompletedEvent1);
            }
            // Removes a handler from UpdateDepartmentCompleted.
            remove {
                UpdateDepartmentCompletedEventHandler UpdateDepartmentCompletedEvent2;
                UpdateDepartmentCompletedEvent2 = this.UpdateDepartmentCompletedEvent;
                UpdateDepartmentCompletedEventHandler UpdateDepartmentCompletedEvent3;
                UpdateDepartmentCompletedEventHandler UpdateDepartmentCompletedEvent1;
                do {
                    UpdateDepartmentCompletedEvent1 = UpdateDepartmentCompletedEvent2;
                    // Comparand for this pass; a failed swap replaces it with the list currently
                    // in the field.
                    UpdateDepartmentCompletedEvent3 = ((UpdateDepartmentCompletedEventHandler)(System.Delegate.Remove(UpdateDepartmentCompletedEvent1, value)));
                    // Reference comparison of the return value with the comparand decides whether
                    // this removal took effect or must be repeated.
                    UpdateDepartmentCompletedEvent2 = System.Threading.Interlocked.CompareExchange(ref this.UpdateDepartmentCompletedEvent, UpdateDepartmentCompletedEvent3, UpdateDepartmentCompletedEvent1);
                }
                while ((object)UpdateDepartmentCompletedEvent2 != (object)UpdateDepartmentCompletedEvent1);
            }
        }
        
        /// <summary>
        /// Field AddDepartmentToCompanyCompletedEvent holds the subscribers for AddDepartmentToCompanyCompleted.
        /// </summary>
        public event AddDepartmentToCompanyCompletedEventHandler AddDepartmentToCompanyCompleted {
            // Adds a handler for AddDepartmentToCompanyCompleted.
            add {
                AddDepartmentToCompanyCompletedEventHandler AddDepartmentToCompanyCompletedEvent2;
                // Snapshot of AddDepartmentToCompanyCompletedEvent.
                AddDepartmentToCompanyCompletedEvent2 = this.AddDepartmentToCompanyCompletedEvent;
                AddDepartmentToCompanyCompletedEventHandler AddDepartmentToCompanyCompletedEvent3;
                AddDepartmentToCompanyCompletedEventHandler AddDepartmentToCompanyCompletedEvent1;
                do {
                    // Comparand for this pass, refreshed from the swap result after a failure.
                    AddDepartmentToCompanyCompletedEvent1 = AddDepartmentToCompanyCompletedEvent2;
                    // Combine leaves the comparand intact and returns a new list with value at its
                    // end.
                    AddDepartmentToCompanyCompletedEvent3 = ((AddDepartmentToCompanyCompletedEventHandler)(System.Delegate.Combine(AddDepartmentToCompanyCompletedEvent1, value)));
                    // Stores the list only if AddDepartmentToCompanyCompletedEvent is unchanged.
                    AddDepartmentToCompanyCompletedEvent2 = System.Threading.Interlocked.CompareExchange(ref this.AddDepartmentToCompanyCompletedEvent, AddDepartmentToCompanyCompletedEvent3, AddDepartmentToCompanyCompletedEvent1);
                }
                while ((object)AddDepartmentToCompanyCompletedEvent2 != (object)AddDepartmentToCompanyCompletedEvent1);
            }
            // Removes a handler from AddDepartmentToCompanyCompleted.
            remove {
                AddDepartmentToCompanyCompletedEventHandler AddDepartmentToCompanyCompletedEvent2;
                AddDepartmentToCompanyCompletedEvent2 = this.AddDepartmentToCompanyCompletedEvent;
                AddDepartmentToCompanyCompletedEventHandler AddDepartmentToCompanyCompletedEvent3;
                AddDepartmentToCompanyCompletedEventHandler AddDepartmentToCompanyCompletedEvent1;
                do {
                    AddDepartmentToCompanyCompletedEvent1 = AddDepartmentToCompanyCompletedEvent2;
                    // A handler not in the list gives back the same reference, so the loop ends
                    // after one swap with the field unchanged.
                    AddDepartmentToCompanyCompletedEvent3 = ((AddDepartmentToCompanyCompletedEventHandler)(System.Delegate.Remove(AddDepartmentToCompanyCompletedEvent1, value)));
                    // If another thread changed the field, this returns that newer list, and the
                    // next pass removes value from it instead.
                    AddDepartmentToCompanyCompletedEvent2 = System.Threading.Interlocked.CompareExchange(ref this.AddDepartmentToCompanyCompletedEvent, AddDepartmentToCompanyCompletedEvent3, AddDepartmentToCompanyCompletedEvent1);
                }
                while ((object)AddDepartmentToCompanyCompletedEvent2 != (object)AddDepartmentToCompanyCompletedEvent1);
            }
        }
    }
}
