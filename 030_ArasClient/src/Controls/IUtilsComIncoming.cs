/*
 * Declares the delegates used by the utility control and the main dispatch interface through which
 * script reaches it. That interface covers factories for splash screens, balloons, shell data
 * objects and request managers; window style and closing helpers; keyboard and mouse input hooks;
 * clipboard access, number checks, print preview, screenshots and window position queries. A
 * second interface carries the current user's name, password, database, server connection and
 * session context. Members marked with PermissionSetAttribute demand an unrestricted permission
 * set from callers before they run.
 */
using System;
using System.Collections;
using System.Runtime.InteropServices;
using System.Security.Permissions;
using System.Windows.Forms;

using Aras.IOM;

namespace Aras.Client.Controls
{
    #region Delegates and eventargs

    internal delegate void DeActivateEventHandler();

    /// <summary>
    /// The handler returns bool, so a subscriber can answer the hook with a decision rather than
    /// only being notified.
    /// </summary>
    public delegate bool HookEventHandler(object sender, HookEventArgs e);
    #endregion

    #region IUtilsComIncoming

    [Guid("8FD930B9-2E5B-41b8-A9D6-3037B4CA8F76"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch), ComVisible(true)]
    public partial interface IUtilsComIncoming
    {
        IInnovatorUserComIncoming CurrentInnovatorUser
        {
            get;
        }

        ISplashScreenComIncoming CreateSplashScreen();
        IBalloonComIncoming CreateBalloon();
        ISystemInfoComIncoming SystemInfo
        {
            get;
        }

        bool CheckThatFullTrustIsSetForSite();
        ArrayList GetArrayListForStringArray(string[] array);
        void HideKeyboardInput(int keyCode, bool doHide, int modifierCode, object window);

        [PermissionSetAttribute(SecurityAction.Demand, Unrestricted = true)]
        void SetBrowserWindowStyle(object pIOleWindow, int style, bool addStyle);

        IShellDataObject CreateShellDataObject();
        void CloseRootWindow(object childWindow);

        void ToHideMouseInputInScript(bool doHide, object window, string name);
        void StartHookingMouseInputInScript(bool doHide, object window, string name, object checkFunctionInScript);
        void StopHookingMouseInputInScript(object window, string name);

        bool IsValueNumber(string value, string locale);
        /// <summary>
        /// Both GUIDs arrive as strings and are parsed by the implementation, so script can name
        /// services without GUID types.
        /// </summary>
        object QueryServiceFromServiceProvider(object serviceProvider, string guidService, string riid);
        IXmlHttpRequestManagerComIncoming CreateXmlHttpRequestManager();

        [PermissionSetAttribute(SecurityAction.Demand, Unrestricted = true)]
        void PrintPreviewDocument(object document, [Optional] object printTemplateUri);

        object getClipboardData(string dataType);
        void setClipboardData(string dataType, object data);

        string TakeScreenshot(string param, object window);
        int GetWindowYPosition(object childWindow);
        int GetWindowXPosition(object childWindow);

    }
    #endregion

    #region IInnovatorUserComIncoming

    [Guid("1C36C334-BA3B-492c-87E1-309C2B6D796B"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch), ComVisible(true)]
    public interface IInnovatorUserComIncoming
    {
        void Init(string userName, string password, string dbName, IServerConnection connection, I18NSessionContext context);
        string UserName { get; set; }
        string Password { get; set; }
        string DatabaseName { get; set; }
        IServerConnection ISConnection { get; set; }
        I18NSessionContext SessionContext { get; set; }

    }
    #endregion
}
