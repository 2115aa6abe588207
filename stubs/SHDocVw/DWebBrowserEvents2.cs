// Stand-in for the browser's DWebBrowserEvents2 event interface (shdocvw.dll, Internet Explorer):
// the events that 019's sinks (InnovatorWindow.WebBrowserEvent, DWebBrowserEvents2_SinkHelper)
// implement, with their signatures. No browser here raises them.
namespace SHDocVW
{
    public interface DWebBrowserEvents2
    {
        void StatusTextChange(string text);
        void ProgressChange(int progress, int progressMax);
        /// <summary>
        /// The browser's type library declares Command here, and cx and cy in ClientToHostWindow,
        /// as 32-bit long, which the shdocvw interop maps to int; this stub uses C#'s 64-bit long.
        /// </summary>
        void CommandStateChange(long command, bool enable);
        void DownloadBegin();
        void DownloadComplete();
        void TitleChange(string text);
        void PropertyChange(string szProperty);
        void BeforeNavigate2(object pDisp, ref object URL, ref object flags, ref object targetFrameName, ref object postData, ref object headers, ref bool cancel);
        void NewWindow2(ref object ppDisp, ref bool cancel);
        void NavigateComplete2(object pDisp, ref object URL);
        void DocumentComplete(object pDisp, ref object URL);
        void OnQuit();
        void OnVisible(bool visible);
        void OnToolBar(bool toolBar);
        void OnMenuBar(bool menuBar);
        void OnStatusBar(bool statusBar);
        void OnFullScreen(bool fullScreen);
        void OnTheaterMode(bool theaterMode);
        void WindowSetResizable(bool resizable);
        void WindowSetLeft(int left);
        void WindowSetTop(int top);
        void WindowSetWidth(int width);
        void WindowSetHeight(int height);
        void WindowClosing(bool isChildWindow, ref bool cancel);
        void ClientToHostWindow(ref long cx, ref long cy);
        void SetSecureLockIcon(int secureLockIcon);
        void FileDownload(ref bool cancel);
        void NavigateError(object pDisp, ref object URL, ref object frame, ref object statusCode, ref bool cancel);
        void PrintTemplateInstantiation(object pDisp);
        void PrintTemplateTeardown(object pDisp);
        void UpdatePageStatus(object pDisp, ref object nPage, ref object fDone);
        void PrivacyImpactedStateChange(bool bImpacted);
    }
}
