/*
 * Decides what the modal loop does with each message it takes while waiting. User input and timers
 * are dropped, and everything else is dispatched. Stacks kept for each window record the left,
 * middle and right button presses seen during the wait. A release whose press came before the wait
 * is therefore held and reposted afterwards rather than dropped.
 */
using System;
using System.Collections.Generic;

namespace Aras.Client.Controls
{
    internal static class WindowsMessageFilter
    {
        /// <summary>
        /// Membership in this set routes a message through IsNeedSkipMouseMessage.
        /// </summary>
        static private HashSet<NativeStructures.WndMsg> mouseMessages = InitializeMouseMessages();
        /// <summary>
        /// Keyboard and hotkey messages in this set are always dropped during the wait.
        /// </summary>
        static private HashSet<NativeStructures.WndMsg> keyboardMessages = InitializeKeyboardMessages();

        private static HashSet<NativeStructures.WndMsg> InitializeMouseMessages()
        {
            return new HashSet<NativeStructures.WndMsg> 
            {
                NativeStructures.WndMsg.WM_MOUSEACTIVATE,
                NativeStructures.WndMsg.WM_MOUSEFIRST,
                NativeStructures.WndMsg.WM_MOUSEHOVER,
                NativeStructures.WndMsg.WM_MOUSEHWHEEL,
                NativeStructures.WndMsg.WM_MOUSELAST,
                NativeStructures.WndMsg.WM_MOUSELEAVE,
                NativeStructures.WndMsg.WM_MOUSEFIRST,
                NativeStructures.WndMsg.WM_MOUSEWHEEL,
                NativeStructures.WndMsg.WM_LBUTTONDBLCLK,
                NativeStructures.WndMsg.WM_LBUTTONDOWN,
                NativeStructures.WndMsg.WM_LBUTTONUP,
                NativeStructures.WndMsg.WM_MBUTTONDBLCLK,
                NativeStructures.WndMsg.WM_MBUTTONDOWN,
                NativeStructures.WndMsg.WM_MBUTTONUP,
                NativeStructures.WndMsg.WM_RBUTTONDBLCLK,
                NativeStructures.WndMsg.WM_RBUTTONDOWN,
                NativeStructures.WndMsg.WM_RBUTTONUP,
                NativeStructures.WndMsg.WM_MOUSELAST,
                NativeStructures.WndMsg.WM_XBUTTONDOWN,
                NativeStructures.WndMsg.WM_XBUTTONUP,
                NativeStructures.WndMsg.WM_NCMOUSEMOVE,
                NativeStructures.WndMsg.WM_NCLBUTTONDBLCLK,
                NativeStructures.WndMsg.WM_NCLBUTTONDOWN,
                NativeStructures.WndMsg.WM_NCLBUTTONUP,
                NativeStructures.WndMsg.WM_NCMBUTTONDBLCLK,
                NativeStructures.WndMsg.WM_NCMBUTTONDOWN,
                NativeStructures.WndMsg.WM_NCMBUTTONUP,
                NativeStructures.WndMsg.WM_NCRBUTTONDBLCLK,
                NativeStructures.WndMsg.WM_NCRBUTTONDOWN,
                NativeStructures.WndMsg.WM_NCRBUTTONUP,
                NativeStructures.WndMsg.WM_PARENTNOTIFY,
                NativeStructures.WndMsg.WM_SETCURSOR,
                NativeStructures.WndMsg.WM_DROPFILES
            };
        }

        private static HashSet<NativeStructures.WndMsg> InitializeKeyboardMessages()
        {
            return new HashSet<NativeStructures.WndMsg>
            {
                NativeStructures.WndMsg.WM_CHAR,
                NativeStructures.WndMsg.WM_CHARTOITEM,
                NativeStructures.WndMsg.WM_DEADCHAR,
                NativeStructures.WndMsg.WM_GETHOTKEY,
                NativeStructures.WndMsg.WM_HOTKEY,
                NativeStructures.WndMsg.WM_KEYDOWN,
                NativeStructures.WndMsg.WM_KEYUP,
                NativeStructures.WndMsg.WM_SETHOTKEY,
                NativeStructures.WndMsg.WM_SYSCHAR,
                NativeStructures.WndMsg.WM_SYSDEADCHAR,
                NativeStructures.WndMsg.WM_SYSKEYDOWN,
                NativeStructures.WndMsg.WM_SYSKEYUP,
                NativeStructures.WndMsg.WM_VKEYTOITEM
            };
        }

        /// <summary>
        /// Keyed by window handle. Each stack holds the button-down messages seen for that window
        /// since its last matching button-up. Entries are added here and never removed.
        /// </summary>
        static private Dictionary<IntPtr, Stack<NativeStructures.WndMsg>> LButtonMessageStackCollection = new Dictionary<IntPtr, Stack<NativeStructures.WndMsg>>();
        static private Dictionary<IntPtr, Stack<NativeStructures.WndMsg>> MButtonMessageStackCollection = new Dictionary<IntPtr, Stack<NativeStructures.WndMsg>>(); 
        static private Dictionary<IntPtr, Stack<NativeStructures.WndMsg>> RButtonMessageStackCollection = new Dictionary<IntPtr, Stack<NativeStructures.WndMsg>>(); 

        
        /// <summary>
        /// Returns true to drop the message and false to hold it. A button-down is pushed and
        /// dropped. A button-up is dropped, and clears the record, when a down for that button and
        /// window is recorded; otherwise it is held. isPushAction is false exactly for downs, which
        /// are the messages that get pushed.
        /// </summary>
        static private bool IsNeedSkipMouseMessage(NativeStructures.Message message)
        {
            NativeStructures.WndMsg msg_type = (NativeStructures.WndMsg)message.Msg;
            Stack<NativeStructures.WndMsg> s;
            bool isPushAction = true;

            switch (msg_type)
            {
                case NativeStructures.WndMsg.WM_LBUTTONDOWN:
                case NativeStructures.WndMsg.WM_LBUTTONUP:
                    #region LBUTTON processing
                    if (msg_type == NativeStructures.WndMsg.WM_LBUTTONDOWN)
                    {
                        isPushAction = false;
                    }
                    
                    // The stack is created on the first button message for a window, so a first
                    // button-up for that window finds it empty.
                    if (!LButtonMessageStackCollection.TryGetValue(message.HWnd, out s))
                    {
                        s = new Stack<NativeStructures.WndMsg>();
                        LButtonMessageStackCollection[message.HWnd] = s;
                    }
                    #endregion
                    break;
                case NativeStructures.WndMsg.WM_MBUTTONDOWN:
                case NativeStructures.WndMsg.WM_MBUTTONUP:
                    #region MBUTTON processing
                    if (msg_type == NativeStructures.WndMsg.WM_MBUTTONDOWN)
                    {
                        isPushAction = false;
                    }

                    if (!MButtonMessageStackCollection.TryGetValue(message.HWnd, out s))
                    {
                        s = new Stack<NativeStructures.WndMsg>();
                        MButtonMessageStackCollection[message.HWnd] = s;
                    }
                    #endregion
                    break;
                case NativeStructures.WndMsg.WM_RBUTTONDOWN:
                case NativeStructures.WndMsg.WM_RBUTTONUP:
                    #region RBUTTON processing
                    if (msg_type == NativeStructures.WndMsg.WM_RBUTTONDOWN)
                    {
                        isPushAction = false;
                    }
                    if (!RButtonMessageStackCollection.TryGetValue(message.HWnd, out s))
                    {
                        s = new Stack<NativeStructures.WndMsg>();
                        RButtonMessageStackCollection[message.HWnd] = s;
                    }
                    #endregion
                    break;
                default:
                    s = null;
                    break;
             }
             // Any mouse message other than the six button down and up messages ends here and is
             // dropped, including double clicks, X buttons, wheel and non-client messages.
             if (s == null)
                 return true;
             if (!isPushAction)
             {
                 s.Push(msg_type);
             }
             else
             {
                // Example: the left button is pressed before the wait and released during it, so
                // WM_LBUTTONUP finds an empty stack, returns false and is reposted after the loop.
                // A press and release that both happen during the wait are both dropped.
                if (s.Count == 0)
                    return false;
                // Clear rather than Pop, so one release cancels every recorded press of that
                // button on that window. Example: two downs and then one up leave the stack empty.
                s.Clear();
             }
             return true;
        }

        /// <summary>
        /// Mouse messages give Delay when IsNeedSkipMouseMessage returns false and Skip otherwise.
        /// Keyboard messages and WM_TIMER give Skip, and anything else gives Dispatch.
        /// </summary>
        static public ModalLoopMessageAction IsNeedSkipMessage(NativeStructures.Message message)
        {
            ModalLoopMessageAction whereToDispatch = ModalLoopMessageAction.Dispatch;
            
            // A zero message number, as in an empty message structure, goes straight to Dispatch.
            if (message.Msg == 0)
            {
                return whereToDispatch;
            }

            // The cast only relabels the number, so values that are in neither set are dispatched.
            NativeStructures.WndMsg mess_type = (NativeStructures.WndMsg)message.Msg;
            
            if (mouseMessages.Contains(mess_type))
            {
                if (!IsNeedSkipMouseMessage(message))
                {
                    whereToDispatch=ModalLoopMessageAction.Delay;
                }
                else
                {
                    whereToDispatch = ModalLoopMessageAction.Skip;
                }
            }
            else if (keyboardMessages.Contains(mess_type) || mess_type == NativeStructures.WndMsg.WM_TIMER)
            {
                whereToDispatch = ModalLoopMessageAction.Skip;
            }

            return whereToDispatch;
        }

    }
}
