namespace Aras.Client.Controls
{
	using System;
	using System.Runtime.InteropServices;
	using Aras.Client.Controls.Drag;

	/// <summary>
	/// Scripts call these members by name through IDispatch, so names and casing must stay as they
	/// are, including the lowercase clipboard pair.
	/// </summary>
	[ComVisible(true), InterfaceType(ComInterfaceType.InterfaceIsIDispatch), Guid("804866EB-60FF-466b-BA94-D784D4B6158D")]
	public interface IUtilsComIncoming
	{
		IXmlHttpRequestManagerComIncoming CreateXmlHttpRequestManager();
		void StopHookingMouseInputInScript(object window, string name);
		IInnovatorUserComIncoming CurrentInnovatorUser {get;}
		void StartHookingMouseInputInScript (bool doHide, object window, string name, object checkFunctionInScript);
		void ToHideMouseInputInScript(bool doHide, object window, string name);
		/// <summary>
		/// printTemplateUri is optional, so a calling script may leave it out.
		/// </summary>
		void PrintPreviewDocument (object document, [Optional] object printTemplateUri);
		ISplashScreenComIncoming CreateSplashScreen();
		IBalloonComIncoming CreateBalloon();
		ISystemInfoComIncoming SystemInfo { get; }
		bool CheckThatFullTrustIsSetForSite();
		System.Collections.ArrayList GetArrayListForStringArray (string[] array);
		void HideKeyboardInput(int keyCode, bool doHide, int modifierCode, object window);
		bool IsValueNumber(string value, string locale);
		IShellDataObject CreateShellDataObject();
		void CloseRootWindow(object childWindow);
		void SetBrowserWindowStyle(object pIOleWindow, int style, bool addStyle);
		object QueryServiceFromServiceProvider(object serviceProvider,string guidService, string riid);
		object getClipboardData(string dataType);
		void   setClipboardData(string dataType, object data);
		bool   IsWindowVisible (object window);
		string TakeScreenshot(string screenshotObject, object window);
		int  GetWindowYPosition(object window);
		int  GetWindowXPosition(object window);
	}

	/// <summary>
	/// These types are internal, so they stay outside the COM surface that scripts see.
	/// </summary>
	internal enum ModalLoopMessageAction { Dispatch, Skip, Delay }
	internal delegate void OnTimeIntervalHandler();
	internal delegate void OnLoadHandler();
}
