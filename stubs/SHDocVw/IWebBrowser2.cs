// Stand-in for the browser control's IWebBrowser2 interface (shdocvw.dll, Internet Explorer),
// which cannot be had here: the members that 019 and 030 call, and nothing behind them.
namespace SHDocVW
{
    public interface IWebBrowser2
    {
        string LocationURL { get; }
        int HWND { get; }
        bool Visible { get; }
        bool RegisterAsDropTarget { get; set; }
        bool FullScreen { get; set; }
        bool MenuBar { get; set; }
        bool Resizable { get; set; }
        bool StatusBar { get; set; }
        int ToolBar { get; set; }
        int Left { get; set; }
        int Top { get; set; }
        int Width { get; set; }
        int Height { get; set; }

        void PutProperty(string property, object value);
        void Navigate(string url, ref object flags, ref object targetFrameName, ref object postData, ref object headers);
        void Quit();
    }
}
