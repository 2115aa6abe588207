/*
 * Provides COM connection-point events for two sources: shell window registration
 * (DShellWindowsEvents) and, from DWebBrowserEvents2, only StatusTextChange and PropertyChange.
 * Each sink helper implements the COM event interface and calls the delegates stored in its
 * fields. Each event provider finds the connection point in its constructor and creates one sink
 * on the first subscription. It advises that sink once and unadvises it when both of its delegates
 * become null. Dispose or the finalizer unadvise the sink if it is still connected and drop both
 * references.
 */
using SHDocVW;
using System;
using System.Runtime.InteropServices;

namespace SHDocVW
{
    // http://msdn.microsoft.com/en-us/library/aa752084(v=vs.85).aspx   
    // Event handler for DShellWindowsEventsEvents Conneciton point events
    [ComImport, InterfaceType(ComInterfaceType.InterfaceIsDual), Guid("125E7431-EEE4-4142-8AA9-B7E15AFD5A69")]
    internal interface IDShellWindowsEvents  // DShellWindowsEvents
    {
        /// <summary>
        /// The source calls through IDispatch using these DispIds, so they must match the
        /// DShellWindowsEvents dispinterface.
        /// </summary>
        [DispId(200)]
        void WindowRegistered(Int32 lCookie);
        [DispId(201)]
        void WindowRevoked(Int32 lCookie);
    }

    // http://msdn.microsoft.com/en-us/library/aa752085(v=vs.85).aspx
    // Signature of the handler delegate for the WindowRegistered event.
    public delegate void DShellWindowsEventsWindowRegisteredEventHandler(Int32 lCookie);
    // http://msdn.microsoft.com/en-us/library/aa752082(v=vs.85).aspx
    // Signature of the handler delegate for the WindowRevoked event.
    public delegate void DShellWindowsEventsWindowRevokedEventHandler(Int32 lCookie);

    /// <summary>
    /// Receives the COM calls and forwards each one to its delegate field. When the field is null,
    /// the event is ignored.
    /// </summary>
    [ClassInterface(ClassInterfaceType.None)]
    [TypeLibType(TypeLibTypeFlags.FHidden)]
    internal sealed class DShellWindowsEvents_SinkHelper : IDShellWindowsEvents
    {    
        /// <summary>
        /// These delegate fields are combined and removed only by the provider's add and remove
        /// accessors, while holding the provider's lock.
        /// </summary>
        public DShellWindowsEventsWindowRegisteredEventHandler m_WindowRegisteredDelegate;
        public DShellWindowsEventsWindowRevokedEventHandler m_WindowRevokedDelegate;
        /// <summary>
        /// Filled by Advise. Unadvise needs this value to detach the sink.
        /// </summary>
        public int Cookie;
        public void WindowRegistered(int lCookie)
        {
            if (m_WindowRegisteredDelegate != null)
            {
                m_WindowRegisteredDelegate(lCookie);
            }
        }
        public void WindowRevoked(int lCookie)
        {
            if (m_WindowRevokedDelegate != null)
            {
                m_WindowRevokedDelegate(lCookie);
            }
        }
    }

    [ClassInterface(ClassInterfaceType.None)]
    internal sealed class DShellWindowsEvents_EventProvider : DShellWindowsEvents_Event, IDisposable
    {
        #region Public Interface
        /// <summary>
        /// pointContainer must implement IConnectionPointContainer; otherwise the as-cast yields
        /// null and FindConnectionPoint throws. The connection point is looked up by the Guid
        /// attribute of IDShellWindowsEvents.
        /// </summary>
        public DShellWindowsEvents_EventProvider(System.Object pointContainer)
        {
            lock (this)
            {
                if (m_ConnectionPoint == null)
                {
                    System.Guid SourceGuid = typeof(IDShellWindowsEvents).GUID;
                    System.Runtime.InteropServices.ComTypes.IConnectionPointContainer cpContainer =
                        (pointContainer as System.Runtime.InteropServices.ComTypes.IConnectionPointContainer);
                    cpContainer.FindConnectionPoint(ref SourceGuid, out m_ConnectionPoint);
                }
            }
        }
        // Subscribe and unsubscribe methods for DShellWindowsEventsWindowRegisteredEventHandler
        public event
            DShellWindowsEventsWindowRegisteredEventHandler WindowRegistered
        {
            // Both events share one sink. For example, adding a WindowRegistered handler and then
            // a WindowRevoked handler calls Advise once; the second add only combines its
            // delegate.
            add
            {
                lock (this)
                {
                    if (m_SinkHelper == null)
                    {
                        m_SinkHelper = new DShellWindowsEvents_SinkHelper();
                    }
                    m_SinkHelper.m_WindowRegisteredDelegate += value;
                    if (m_NeedsAdvise)
                    {
                        m_ConnectionPoint.Advise(m_SinkHelper, out m_SinkHelper.Cookie);
                        m_NeedsAdvise = false;
                    }
                }
            }
            // Unadvises only when neither delegate remains. The sink object is kept, so a later
            // add advises it again and gets a new cookie.
            remove
            {
                lock (this)
                {
                    if (m_SinkHelper != null)
                    {
                        // Skips removal when no handler of this kind exists, so removing from an
                        // empty event changes nothing and never unadvises.
                        if (m_SinkHelper.m_WindowRegisteredDelegate != null)
                        {
                            m_SinkHelper.m_WindowRegisteredDelegate -= value;
                            if (m_SinkHelper.m_WindowRegisteredDelegate == null && m_SinkHelper.m_WindowRevokedDelegate == null)
                            {
                                m_ConnectionPoint.Unadvise(m_SinkHelper.Cookie);
                                m_NeedsAdvise = true;
                            }
                        }
                    }
                }

            }
        }

        // Subscribe and unsubscribe methods for DShellWindowsEventsWindowRevokedEventHandler
        public event
            DShellWindowsEventsWindowRevokedEventHandler WindowRevoked
        {
            // Same pattern as WindowRegistered: the shared sink is created if needed and advised
            // only when no advise is active.
            add
            {
                lock (this)
                {
                    if (m_SinkHelper == null)
                    {
                        m_SinkHelper = new DShellWindowsEvents_SinkHelper();
                    }
                    m_SinkHelper.m_WindowRevokedDelegate += value;
                    if (m_NeedsAdvise)
                    {
                        m_ConnectionPoint.Advise(m_SinkHelper, out m_SinkHelper.Cookie);
                        m_NeedsAdvise = false;
                    }
                }
            }
            // Mirrors the WindowRegistered remove. The connection stays advised while either
            // delegate is still set.
            remove
            {
                lock (this)
                {
                    if (m_SinkHelper != null)
                    {
                        if (m_SinkHelper.m_WindowRevokedDelegate != null)
                        {
                            m_SinkHelper.m_WindowRevokedDelegate -= value;
                            if (m_SinkHelper.m_WindowRevokedDelegate == null && m_SinkHelper.m_WindowRegisteredDelegate == null)
                            {
                                m_ConnectionPoint.Unadvise(m_SinkHelper.Cookie);
                                m_NeedsAdvise = true;
                            }
                        }
                    }
                }

            }
        }

        #endregion Public Interface

        #region IDisposable Members
        /// <summary>
        /// After an explicit cleanup the finalizer is no longer needed, so it is suppressed.
        /// </summary>
        public void Dispose()
        {
            Cleanup();
            System.GC.SuppressFinalize(this);
        }
        /// <summary>
        /// Runs only if Dispose was never called. The unadvise then happens from the finalizer
        /// thread.
        /// </summary>
        ~DShellWindowsEvents_EventProvider()
        {
            Cleanup();
        }
        #endregion IDisposable Members
        #region Private
        /// <summary>
        /// Can be called repeatedly. After the first call m_NeedsAdvise is true, so a later call
        /// only clears references. Clearing m_ConnectionPoint means a later subscription fails on
        /// Advise.
        /// </summary>
        void Cleanup()
        {
            lock (this)
            {
                if (!m_NeedsAdvise)
                {
                    m_ConnectionPoint.Unadvise(m_SinkHelper.Cookie);
                    m_NeedsAdvise = true;
                }
                m_SinkHelper = null;
                m_ConnectionPoint = null;
            }
        }

        /// <summary>
        /// True while no sink is advised. Every add, remove and Cleanup checks or flips it under
        /// the lock.
        /// </summary>
        bool m_NeedsAdvise = true;
        System.Runtime.InteropServices.ComTypes.IConnectionPoint m_ConnectionPoint;
        DShellWindowsEvents_SinkHelper m_SinkHelper;
        #endregion Private
    }
}

namespace SHDocVW
{
    /// <summary>
    /// <b>DWebBrowserEvents2 StatusTextChange event handler</b>.
    /// <para>Supported by the redistributable Microsoft Internet controls (shdocvw.dll) version 4.70 and later,
    /// Microsoft Internet Explorer 5 and later.</para>
    /// </summary>
    /// <remarks>
    /// <para>The StatusTextChange event fires when the text on the status bar changes.</para>
    /// <note type="inheritinfo">
    /// The WebBrowser and the InternetExplorer objects and DWebBrowserEvents2 
    /// are members of the SHDocVw
    /// namespace exposed by shdocvw.dll.
    /// </note>
    /// </remarks>
    /// <param name="text">Status message text.</param>
    public delegate void DWebBrowserEvents2StatusTextChangeEventHandler(System.String text);

    /// <summary>
    /// <b>DWebBrowserEvents2 PropertyChange event handler</b>.
    /// <para>Supported by the redistributable Microsoft Internet controls (shdocvw.dll) version 4.70 and later,
    /// Microsoft Internet Explorer 5 and later.</para>
    /// </summary>
    /// <remarks>
    /// <para>The PropertyChange event fires when the PutProperty method or the ExecWB method executing the OLECMDID_SETPROGRESSPOS 
    /// command is used to change a property value.</para>
    /// <para>The SHDVID_GETPENDINGOBJECTRESULT constant defined on tagDVCHGPROP is explicitly raised externally. If PutProperty 
    /// raises this property change results in an error.</para>
    /// <note type="inheritinfo">
    /// The WebBrowser and the InternetExplorer objects and DWebBrowserEvents2 
    /// are members of the SHDocVw
    /// namespace exposed by shdocvw.dll.
    /// </note>
    /// </remarks>
    /// <param name="szProperty">Name of the property that changed.</param>
    public delegate void DWebBrowserEvents2PropertyChangeEventHandler(System.String szProperty);
}

namespace SHDocVW
{
    /// <summary>
    /// Implements the whole DWebBrowserEvents2 interface because the source calls every method.
    /// Only PropertyChange and StatusTextChange forward to delegates; the rest do nothing.
    /// </summary>
    [ClassInterface(ClassInterfaceType.None)]
    [TypeLibType(TypeLibTypeFlags.FHidden)]
    internal sealed class DWebBrowserEvents2_SinkHelper : DWebBrowserEvents2
    {
        public DWebBrowserEvents2StatusTextChangeEventHandler m_StatusTextChangeDelegate;
        public DWebBrowserEvents2PropertyChangeEventHandler m_PropertyChangeDelegate;
        /// <summary>
        /// Cookie from Advise, which Unadvise and Cleanup pass back to detach this sink.
        /// </summary>
        public int Cookie;

        public void ProgressChange(int progress, int progressMax)
        {
        }

        public void CommandStateChange(long command, bool enable)
        {
        }

        public void DownloadBegin()
        {
        }

        public void DownloadComplete()
        {
        }
        public void TitleChange(string text)
        {
        }
        /// <summary>
        /// Forwards to the subscribed handlers. With no PropertyChange subscriber the event is
        /// dropped.
        /// </summary>
        public void PropertyChange(string szProperty)
        {
            if (m_PropertyChangeDelegate != null)
            {
                m_PropertyChangeDelegate(szProperty);
            }
        }
        public void BeforeNavigate2(object pDisp, ref object URL, ref object flags, ref object targetFrameName, ref object postData, ref object headers, ref bool cancel)
        {
        }

        public void NewWindow2(ref object pDisp, ref bool cancel)
        {
        }

        public void NavigateComplete2(object pDisp, ref object URL)
        {
        }

        public void DocumentComplete(object pDisp, ref object URL)
        {
        }

        public void OnQuit()
        {
        }

        public void OnVisible(bool visible)
        {
        }

        public void OnToolBar(bool toolBar)
        {
        }

        public void OnMenuBar(bool menuBar)
        {
        }

        public void OnStatusBar(bool statusBar)
        {
        }

        public void OnFullScreen(bool fullScreen)
        {
        }

        public void OnTheaterMode(bool theaterMode)
        {
        }

        public void WindowSetResizable(bool resizable)
        {
        }

        public void WindowSetLeft(int left)
        {
        }

        public void WindowSetTop(int top)
        {
        }

        public void WindowSetWidth(int width)
        {
        }

        public void WindowSetHeight(int height)
        {
        }

        public void WindowClosing(bool isChildWindow, ref bool cancel)
        {
        }

        public void ClientToHostWindow(ref long cx, ref long cy)
        {
        }

        public void SetSecureLockIcon(int secureLockIcon)
        {
        }

        public void FileDownload(ref bool cancel)
        {
        }

        public void NavigateError(object pDisp, ref object URL, ref object frame, ref object statusCode, ref bool cancel)
        {
        }

        public void PrintTemplateInstantiation(object pDisp)
        {
        }

        public void PrintTemplateTeardown(object pDisp)
        {
        }

        public void UpdatePageStatus(object pDisp, ref object nPage, ref object fDone)
        {
        }

        public void PrivacyImpactedStateChange(bool bImpacted)
        {
        }

        /// <summary>
        /// Forwards status text. With no subscriber the event is dropped.
        /// </summary>
        public void StatusTextChange(string text)
        {
            if (m_StatusTextChangeDelegate != null)
            {
                m_StatusTextChangeDelegate(text);
            }
        }
    }

    /// <summary>
    /// Event provider for DWebBrowserEvents2, with the same advise and unadvise rules as the shell
    /// windows provider.
    /// </summary>
    [ClassInterface(ClassInterfaceType.None)]
    internal sealed class DWebBrowserEvents2_EventProvider : DWebBrowserEvents2_Event, IDisposable
    {
        #region Public Interface
        /// <summary>
        /// The connection point is looked up by the DWebBrowserEvents2 interface GUID.
        /// pointContainer must implement IConnectionPointContainer, or the call on the null cast
        /// result throws.
        /// </summary>
        public DWebBrowserEvents2_EventProvider(System.Object pointContainer)
        {
            lock (this)
            {
                if (m_ConnectionPoint == null)
                {
                    System.Guid SourceGuid = typeof(DWebBrowserEvents2).GUID;
                    System.Runtime.InteropServices.ComTypes.IConnectionPointContainer cpContainer =
                        (pointContainer as System.Runtime.InteropServices.ComTypes.IConnectionPointContainer);
                    cpContainer.FindConnectionPoint(ref SourceGuid, out m_ConnectionPoint);                    
                }
            }
    
        }
    
        // Subscribe and unsubscribe methods for DWebBrowserEvents2StatusTextChangeEventHandler
        public event
            DWebBrowserEvents2StatusTextChangeEventHandler StatusTextChange
        {
            // The first handler of either event creates the sink and advises it. Later handlers
            // only combine into the delegate field.
            add
            {
                lock (this)
                {
                    if (m_SinkHelper == null)
                    {
                        m_SinkHelper = new DWebBrowserEvents2_SinkHelper();
                    }
                    m_SinkHelper.m_StatusTextChangeDelegate += value;
                    if (m_NeedsAdvise)
                    {
                        m_ConnectionPoint.Advise(m_SinkHelper, out m_SinkHelper.Cookie);
                        m_NeedsAdvise = false;
                    }
                }
            }
            // The advise ends only when both StatusTextChange and PropertyChange have no handlers
            // left.
            remove
            {
                lock (this)
                {
                    if (m_SinkHelper != null)
                    {
                        if (m_SinkHelper.m_StatusTextChangeDelegate != null)
                        {
                            m_SinkHelper.m_StatusTextChangeDelegate -= value;
                            if (m_SinkHelper.m_StatusTextChangeDelegate == null && m_SinkHelper.m_PropertyChangeDelegate == null)
                            {
                                m_ConnectionPoint.Unadvise(m_SinkHelper.Cookie);
                                m_NeedsAdvise = true;
                            }
                        }
                    }
                }
            }
        }
    
        // Subscribe and unsubscribe methods for DWebBrowserEvents2PropertyChangeEventHandler
        public event
            DWebBrowserEvents2PropertyChangeEventHandler PropertyChange
        {
            // Shares the single sink and cookie with StatusTextChange, so subscribing to both
            // events advises only once.
            add
            {
                lock (this)
                {
                    if (m_SinkHelper == null)
                    {
                        m_SinkHelper = new DWebBrowserEvents2_SinkHelper();
                    }
                    m_SinkHelper.m_PropertyChangeDelegate += value;
                    if (m_NeedsAdvise)
                    {
                        m_ConnectionPoint.Advise(m_SinkHelper, out m_SinkHelper.Cookie);
                        m_NeedsAdvise = false;
                    }
                }
            }
            // Removing a handler that was never added leaves the delegate unchanged, so no
            // unadvise happens.
            remove
            {
                lock (this)
                {
                    if (m_SinkHelper != null)
                    {
                        if (m_SinkHelper.m_PropertyChangeDelegate != null)
                        {
                            m_SinkHelper.m_PropertyChangeDelegate -= value;
                            if (m_SinkHelper.m_PropertyChangeDelegate == null && m_SinkHelper.m_StatusTextChangeDelegate == null)
                            {
                                m_ConnectionPoint.Unadvise(m_SinkHelper.Cookie);
                                m_NeedsAdvise = true;
                            }
                        }
                    }
                }
            }
        }
    
        #endregion Public Interface
    
        #region IDisposable Members
        /// <summary>
        /// Unadvises and releases the connection point, then stops the finalizer from repeating
        /// that work.
        /// </summary>
        public void Dispose()
        {
            Cleanup();
            System.GC.SuppressFinalize(this);
        }
        ~DWebBrowserEvents2_EventProvider()
        {
            Cleanup();
        }
        #endregion IDisposable Members

        #region Private
        /// <summary>
        /// Unadvises only if an advise is active, then drops the sink and the connection point. Any
        /// event provider method used afterwards throws on the null connection point.
        /// </summary>
        void Cleanup()
        {
            lock (this)
            {
                if (!m_NeedsAdvise)
                {
                    m_ConnectionPoint.Unadvise(m_SinkHelper.Cookie);
                    m_NeedsAdvise = true;
                }
                m_SinkHelper = null;
                m_ConnectionPoint = null;
            }
        }

        /// <summary>
        /// Starts true because no sink is advised until the first handler is added.
        /// </summary>
        bool m_NeedsAdvise = true;
        System.Runtime.InteropServices.ComTypes.IConnectionPoint m_ConnectionPoint;
        DWebBrowserEvents2_SinkHelper m_SinkHelper;
        #endregion Private
    }
}
