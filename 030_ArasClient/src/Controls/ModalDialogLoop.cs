/*
 * Lets a thread wait for work done on another thread while still pumping its Windows message
 * queue. Synchronize takes the instance's monitor. StartLoop then registers a dispatching main
 * loop, releases that monitor and pumps messages until Break, called from the other thread, ends
 * the loop. Break locks the same monitor, so after Synchronize it cannot proceed until StartLoop
 * has joined. A static barrier shared by all instances tracks the joined loops and a one-slot
 * semaphore. A Synchronize that arrives while a main loop is registered, or while the slot is
 * taken, waits in a non-dispatching loop until a Break hands the slot on.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Threading;
using Aras.Diagnostics;

namespace Aras.Client.Controls
{
    [System.Runtime.InteropServices.Guid("78BA6950-A58E-4d44-AB72-677F27E4D154")]
    [System.Runtime.InteropServices.ComVisibleAttribute(true)]
    [System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)]
    
    public class ModalDialogLoop : IModalDialogLoopComIncoming
    {
        /// <summary>
        /// The dictionary maps each joined controller to whether it is a main, dispatching loop.
        /// The semaphore is the slot held by the currently active wait. Both public methods are
        /// MethodImplOptions.Synchronized, so they run one at a time.
        /// </summary>
        private static class BarrierLoopController
        {
            private static Dictionary<ModalDialogLoop.LoopController, bool> barrier = new Dictionary<ModalDialogLoop.LoopController, bool>();
            static Semaphore semaphore = new Semaphore(1,1);


             [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            public static bool Join(ModalDialogLoop.LoopController controller, bool isMainLoopController)
            {
                // When no main loop is registered and the slot is free, nothing needs waiting. The
                // controller is broken at once, the slot is released, and false tells Synchronize
                // to skip its loop.
                if (!isMainLoopController && !barrier.ContainsValue(true))
                {
                    if (TryLock())
                    {
                        controller.Break();
                        Unlock();
                        return false;
                    }
                }

                // Otherwise the controller is registered, and a non-main one waits until
                // ReleaseOne breaks it. Add throws if the same controller joins twice.
                barrier.Add(controller, isMainLoopController);

                // The main loop takes the slot. Taking fails when ReleaseOne kept the slot for the
                // waiter that is now starting its main loop, and that case is only logged.
                if (isMainLoopController && !TryLock())
                {
                    Console.WriteLine(UtilsResourceManager.GetString("SyncObjectWasReleasedAndLocked"));
                }

               return true;
            }


            static private bool TryLock()
            {
                return semaphore.WaitOne(TimeSpan.Zero, false);
            }

            static private void Unlock()
            {
                semaphore.Release();
            }

            /// <summary>
            /// Breaks one main loop and frees the slot. If loops remain and the slot can be
            /// retaken, it also breaks one remaining loop, keeps the slot for it and returns true.
            /// Example: one main loop plus one waiting Synchronize gives two entries; both are
            /// broken, and the result is true.
            /// </summary>
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            public static bool ReleaseOne()
            {
                // Throws when nothing is registered or no main loop is, for example on a Break
                // with no prior StartLoop.
                if (barrier.Count == 0)
                {
                    throw new InvalidOperationException("Barrier collection is empty, no one obects was suspended");
                }

                if (!barrier.ContainsValue(true))
                {
                    throw new InvalidOperationException("Main loop should be joined to barrier for controll sync loops");
                }

                foreach (KeyValuePair<ModalDialogLoop.LoopController, bool> pair in barrier)
                {
                    if (pair.Value == true)
                    {
                        pair.Key.Break();
                        barrier.Remove(pair.Key);
                        Unlock();
                        break;
                    }
                }

                if (barrier.Count == 0)
                { return false; }

                // If another thread took the slot first, the remaining loops stay registered and
                // keep waiting.
                if(!TryLock())
                { return false; }

                foreach (KeyValuePair<ModalDialogLoop.LoopController, bool> pair in barrier)
                {
                    pair.Key.Break();
                    barrier.Remove(pair.Key);
                    break;
                }

                return true;
            }

        }

        private class LoopController
        {
            public LoopController()
            {
                this.DispatchMessage = false;
            }
             
             public LoopController(bool dispatchMessage)
                {
                    this.DispatchMessage = dispatchMessage;
                }

             private bool _break = false;
             public bool LoopBreak
             {
                 get
                 { return _break; }
             }

             public void Break()
             {
                 _break = true;
             }

             private bool _dispatch = false;
             public bool DispatchMessage
             {
                 get
                 { return _dispatch; }
                 private set
                 { _dispatch = value; }
             }
        }

        /// <summary>
        /// Runs until its controller is broken. A dispatching controller takes each message from
        /// the thread's queue, and WindowsMessageFilter decides whether it is dispatched, held or
        /// dropped. A non-dispatching controller only checks the break flag every 20 ms. Held
        /// messages are reposted in arrival order after the loop ends, so their windows receive
        /// them after the wait.
        /// </summary>
        private static void ModalLoopImplementation(LoopController controller)
        {
            try
            {
                ModalLoopMessageAction whereToDispatchMessage;
                NativeStructures.Message message;
                List<NativeStructures.Message> delayList = new List<NativeStructures.Message>();

                while (!controller.LoopBreak)
                {
                    if (controller.DispatchMessage)
                    {
                        if (!NativeMethods.PeekMessage(out message,
                                                       IntPtr.Zero,
                                                       (uint)0,
                                                       (uint)0,
                                                       NativeStructures.PeekMessageParams.PM_REMOVE))
                        {
                            // An empty queue is retried immediately; the loop does not block
                            // waiting for messages.
                            continue;
                        }

                        whereToDispatchMessage = WindowsMessageFilter.IsNeedSkipMessage(message);
                        switch (whereToDispatchMessage)
                        {
                            case ModalLoopMessageAction.Dispatch:
                                NativeMethods.TranslateMessage(ref message);
                                NativeMethods.DispatchMessage(ref message);
                                break;
                            case ModalLoopMessageAction.Delay:
                                delayList.Add(message);
                                message = new NativeStructures.Message();
                                break;
                            default:
                                break;
                        }
                    }
                    else
                    {
                        Thread.Sleep(20);
                    }
                }
                for (int i = 0; i < delayList.Count; i++)
                {
                    message = delayList[i];
                    NativeMethods.PostMessage(message.HWnd, message.Msg, message.WParam, message.LParam);
                }
                delayList.Clear();
            }
            catch (ExecutionEngineException)
            { 
            }
        }

        #region IModalDialogLoopComIncoming
        public void Synchronize()
        {
            try
            {
                LoopController controller = new LoopController();
                if (BarrierLoopController.Join(controller, false))
                {
                    ModalLoopImplementation(controller);
                }
                // Taken after the loop so that StartLoop can release it, and so that Break is held
                // off until the main loop has joined.
                Monitor.Enter(this.syncroot);
            }
            catch (Exception exc)
            {
                UnhandledErrorHandler.HandleException(exc);
                throw;
            }
        }

        public void StartLoop()
        {
            try
            {
                LoopController controller = new LoopController(true);

                BarrierLoopController.Join(controller, true);
                // Must run on the thread that called Synchronize and holds this monitor; on any
                // other thread, Exit throws SynchronizationLockException.
                Monitor.Exit(this.syncroot);

                ModalLoopImplementation(controller);
            }
            catch (Exception exc)
            {
                UnhandledErrorHandler.HandleException(exc);
                throw;
            }
        }

        public void Break()
        {
            try
            {
                // Blocks until StartLoop has released syncroot, so a main loop is registered
                // before ReleaseOne checks for one.
                lock (this.syncroot)
                {
                    BarrierLoopController.ReleaseOne();
                }
            }
            catch (Exception exc)
            {
                UnhandledErrorHandler.HandleException(exc);
                throw;
            }
        }

        /// <summary>
        /// sync_object
        /// </summary>
        private object syncroot = new object();

        #endregion IModalDialogLoopComIncoming

    }
}
