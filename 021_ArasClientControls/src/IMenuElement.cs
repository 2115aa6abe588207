#define DEBUG_ENABLE_TRACING

using System.Xml.Schema;

using System.Windows.Forms;
using System.Runtime.InteropServices;

#if DEBUG_ENABLE_TRACING
#endif

namespace Aras.Client.Controls {
  /// <summary>
  /// Aras.Client.Controls.IMainMenuComEvents COM interface definition. Events of MainMenu.
  /// </summary>
  [InterfaceTypeAttribute(ComInterfaceType.InterfaceIsIDispatch)]
  [GuidAttribute("9C181276-9856-4297-8136-F094D59DC2CE")]
  [ComVisibleAttribute(true)]
  public interface IMainMenuComEvents {
    [DispId(0x60020000)]
    void Onload();
    [DispId(0x60020001)]
    void OnShow();
    [DispId(0x60020002)]
    void OnSelect(IMenuElementBaseComIncoming me);
    [DispId(0x60020003)]
    void OnCheck(IMenuElementBaseComIncoming me);
  }

  /// <summary>
  /// Aras.Client.Controls.IMainMenuComIncoming COM interface definition
  /// </summary>
  [ComVisible(true)]
  [GuidAttribute("60AF8A04-8D57-4ca5-8408-8508A109DD0F")]
  [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
  public interface IMainMenuComIncoming {
    IMenuElementBaseComIncoming FindItem(string id);  
    IMenuElementBaseComIncoming FindMenu(string id);  
    void ShowMenuBar(string id);
    void ClickAtPath(string path);
    string GetButtonXY(string id);
  }
}
