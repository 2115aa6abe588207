/*
 * Builds a COM-visible menu control from an XML description and relays user actions back to the
 * host as events. When the control loads, it runs InitializeComponent, then parses the file named
 * by the XML property into menubars, submenus, items, check items and separators, then frames the
 * panel and shows the default menubar. Last, it raises the private load event. Every Menu node
 * registers itself by id in the owning MainMenu's hashtables, which is how FindMenu, FindItem,
 * ClickAtPath and GetButtonXY reach elements without walking the tree. ClickThroughSupport changes
 * how a mouse activation is answered so that the first click on an inactive window is not
 * discarded.
 */
#pragma warning disable CS1572, CS1591

using System;
using System.Xml;
using System.Collections;
using System.Globalization;
using System.Reflection;
using System.Drawing;
using System.Text.RegularExpressions;
using System.ComponentModel;
using System.Windows.Forms;
using System.Runtime.InteropServices;
using System.Security;
using System.Security.Permissions;
using Aras.Diagnostics;
using Aras.Net;

namespace Aras.Client.Controls
{
  /// <summary>
  /// Contains routine(s) that implement 'click-through' on a control
  /// </summary>
  internal static class ClickThroughSupport
  {
    /// <summary>
    /// WM_MOUSEACTIVATE asks a window how to react to a click that activates it. MA_ACTIVATE keeps
    /// the click and MA_ACTIVATEANDEAT discards it.
    /// </summary>
    private const uint WM_MOUSEACTIVATE = 0x21;
    private const uint MA_ACTIVATE = 1;
    internal const uint MA_ACTIVATEANDEAT = 2;

    /// <summary>
    /// Rewrites m.Result only after default processing has answered "activate and eat". The window
    /// is still activated, but the click is delivered to the control too. Any other message or
    /// answer passes through unchanged, as does everything when clickThrough is false.
    /// </summary>
    internal static void OnMouseActivateNotification(bool clickThrough, ref Message m)
    {
      if (clickThrough && m.Msg == WM_MOUSEACTIVATE && m.Result == (IntPtr)MA_ACTIVATEANDEAT)
      {
        m.Result = (IntPtr)MA_ACTIVATE;
      }
    }
  }

  /// <summary>
  /// Summary description for MenuElemenComIncomingtInfo.
  /// </summary>
  internal abstract class MenuElemenComIncomingtInfo
  {
    //For set member IIDs
    internal const int MembersNumber = 10;
    /// <summary>
    /// Defines ten consecutive member ids. LastMember is FirstMemeber plus 9, so both bounds are
    /// inclusive.
    /// </summary>
    internal const int FirstMemeber = 0x60020000;
    internal const int LastMember = FirstMemeber + MembersNumber - 1;
  }
  /// <summary>
  /// Summary description for MainMenu.
  /// </summary>
  [ComVisible(true),
   Guid("2B317E6F-85EA-468e-928B-F68B7932B5ED"),
   ClassInterface(ClassInterfaceType.None),
   ComSourceInterfaces(typeof(IMainMenuComEvents))]
  public class MainMenu : UserControl, IMainMenuComIncoming
  {
    /// <summary>
    /// Runs once per process, before the first MainMenu is created. The exception hook and visual
    /// styles are therefore in place before any instance builds its controls.
    /// </summary>
    static MainMenu()
    {
      UnhandledErrorHandler.AttachThreadExceptionHandler();
      Application.EnableVisualStyles();
    }

    /// <summary>
    /// Raised at the end of MainMenu_StartEventHandler, after the XML is parsed and the panel is
    /// built. It is private, so only code inside this class can subscribe.
    /// </summary>
    private event OnLoadHandler Onload;
    //Events
    public event OnShowHandler OnShow;
    public event OnSelectHandler OnSelect;
    public event OnCheckHandler OnCheck;
    public delegate void OnLoadHandler();
    public delegate void OnShowHandler();
    public delegate void OnSelectHandler(IMenuElementBaseComIncoming me);
    public delegate void OnCheckHandler(IMenuElementBaseComIncoming me);

    /// <summary>
    /// Loads menu form from xml-file.
    /// </summary>
    private class XMLMenuAppletDeclarator
    {
      /// <summary>
      /// Fills menu's border flags, colours, default bar id and element tree from the file.
      /// InitPanel relies on these fields, so this must run before it.
      /// </summary>
      internal void run(MainMenu menu, String RelativePath)
      {
        XmlDocument doc = WindowsAuthenticationHelper.CreateXmlDocument();
        doc.Load(menu.GetAbsoluteFilePath(RelativePath));
        // A document without a menuapplet root leaves every setting untouched. DefaultMenuBarId
        // then stays null, so InitPanel shows no bar.
        XmlElement root = (XmlElement)doc.SelectSingleNode("/menuapplet");
        if (root == null)
        {
          return;
        }

        // GetAttribute returns an empty string for a missing attribute. An absent "show" therefore
        // gives "" rather than null, and InitPanel still calls ShowMenuBar with that empty id.
        menu.DefaultMenuBarId = root.GetAttribute("show");
        String str = root.GetAttribute("bgcolor");
        // Without bgcolor, the background keeps the colour InitializeComponent already set. That
        // works because the load handler calls it first.
        if (str.Length > 0)
        {
          menu.BackColor = StringToColor(str);
        }
        str = root.GetAttribute("fgcolor");
        if (str.Length == 0)
        {
          menu.ForeColor = Color.Black;
        }
        else
        {
          menu.ForeColor = StringToColor(str);
        }
        // Only the exact text "1" turns a border on. "true", "yes" or "01" leave it off.
        menu.HasTopBorder = root.GetAttribute("top_border").Equals("1");
        menu.HasBottomBorder = root.GetAttribute("bottom_border").Equals("1");
        menu.HasLeftBorder = root.GetAttribute("left_border").Equals("1");
        menu.HasRightBorder = root.GetAttribute("right_border").Equals("1");

        XmlNodeList listOfMenuBars = root.SelectNodes("menubar");

        foreach (XmlNode menubar_tmp in listOfMenuBars)
        {
          XmlElement menubar_node = (XmlElement)menubar_tmp;

          //Create the new menubar
          MenuBar menubar = new MenuBar(menu, menubar_node.GetAttribute("id"));

          // IsTopLevel is true only for a menubar's direct children. It is the only level where
          // the visible attribute is applied.
          ParseSubMenus(menubar, menubar_node, true);
        }
      }

      /// <summary>
      /// Walks CurNd's element children in document order and appends each to CurMC at position -1,
      /// recursing into "menu" elements. An enabled item is one whose disabled attribute is missing
      /// or empty, so disabled="0" still disables it. Only visible="0" hides an item.
      /// </summary>
      private void ParseSubMenus(IMenuContainerComIncoming CurMC, XmlNode CurNd, bool IsTopLevel)
      {
        // "*" selects element children only, so the XmlElement cast in the foreach holds. Text and
        // comment nodes are skipped.
        XmlNodeList childNodes = CurNd.SelectNodes("*");
        foreach (XmlElement node in childNodes)
        {

          //Get the id
          String newId = node.GetAttribute("id");

          //Get the name
          String newName = node.GetAttribute("name");

          //Is the menu item enabled at startup?
          bool enabled = node.GetAttribute("disabled") == "";

          //Is the menu item visible at startup?
          bool visible = node.GetAttribute("visible") == "0" ? false : true;

          //Get the type
          String TagName = node.LocalName;

          //New subitem, submenu, checkbox or separator
          if (TagName == "menu")
          {
            // A submenu is created before its children are parsed, so every child is added to an
            // already existing container. Its id enters the lookup tables before any of its
            // children's ids do.
            IMenuContainerComIncoming mc = (IMenuContainerComIncoming)CurMC.AddSubmenu(newName, newId, enabled, -1);
            if (!visible)
            {
              // Hiding is applied only to a menubar's direct children, which are cast to
              // MenuBarElement. At deeper levels, visible="0" has no effect here.
              if (IsTopLevel)
              {
                MenuBarElement menuBarElement = (MenuBarElement)mc;
                menuBarElement.SetVisible(false);
              }
            }
            ParseSubMenus(mc, node, false);
          }
          else if (TagName == "item")
          {
            IMenuElement mi = CurMC.AddItem(newName, newId, enabled, -1);
            if (!visible)
            {
              if (IsTopLevel)
              {
                MenuBarElement menuBarElement = (MenuBarElement)mi;
                menuBarElement.SetVisible(false);
              }
            }
          }
          else if (TagName == "checkitem")
          {
            //Is the menu item checked at startup?
            bool isChecked = node.GetAttribute("checked") != "";

            // checked works like disabled: any non-empty value, even "0", starts the item checked.
            IMenuElement mi = CurMC.AddCheckItem(newName, newId, isChecked, enabled, -1);
            if (!visible)
            {
              if (IsTopLevel)
              {
                MenuBarElement menuBarElement = (MenuBarElement)mi;
                menuBarElement.SetVisible(false);
              }
            }
          }
          else if (TagName == "separator")
          {
            // Passing Missing.Value has the same effect as position -1 in the other Add calls: the
            // separator is appended.
            CurMC.AddSeparatorItem(System.Reflection.Missing.Value);
          }
          else
          {
            // An unknown tag stops the load at this point. Elements already added stay in the tree
            // and in the lookup tables, and the exception leaves run and the Load handler.
            throw new MenuException("Illegal tag: " + TagName);
          }
        }
      }

      /// <summary>
      /// Accepts "#RRGGBB", "RRGGBB" or a colour name. For example, "#FF8000" loses its '#', then
      /// red=0xFF=255, green=0x80=128, blue=0x00=0. A null argument gives Black.
      /// </summary>
      private static Color StringToColor(String paramValue)
      {
        if (paramValue == null)
        {
          return Color.FromName("Black");
        }
        if (paramValue.StartsWith("#"))
        {
          paramValue = paramValue.Substring(1);
        }

        Color color;
        // Only six-character strings are tried as hex. Any other length goes straight to
        // Color.FromName.
        if (paramValue.Length == 6)
        {
          try
          {
            int red = int.Parse(paramValue.Substring(0, 2), NumberStyles.HexNumber);
            int green = int.Parse(paramValue.Substring(2, 2), NumberStyles.HexNumber);
            int blue = int.Parse(paramValue.Substring(4, 2), NumberStyles.HexNumber);
            color = Color.FromArgb(red, green, blue);
          }
          catch (FormatException)
          {
            // A six-letter name such as "yellow" fails hex parsing with FormatException and is
            // looked up by name here instead.
            color = Color.FromName(paramValue);
          }
        }
        else
        {
          color = Color.FromName(paramValue);
        }
        return color;
      }
    }

    private class Border : Control
    {
      /// <summary>
      /// The border is 2 pixels thick across its docking direction. The other dimension starts at 0
      /// because docking stretches it to fill the edge.
      /// </summary>
      public Border(DockStyle docstyle)
      {
        this.Dock = docstyle;
        if (Dock == DockStyle.Left || Dock == DockStyle.Right)
        {
          Height = 0;
          Width = 2;
        }
        else if (Dock == DockStyle.Bottom || Dock == DockStyle.Top)
        {
          Height = 2;
          Width = 0;
        }
      }

      /// <summary>
      /// Draws a two-tone edge: the first pixel column or row in the dark system colour, the second
      /// in the lightest one. The result is a grooved line along the docked side.
      /// </summary>
      protected override void OnPaint(PaintEventArgs g_EventArg)
      {
        Graphics g_Graphics = g_EventArg.Graphics;
        Color g_Color = Color.FromArgb(128, 128, 128);

        using (Pen g_Pen = new Pen(g_Color))
        {
          if (Dock == DockStyle.Left || Dock == DockStyle.Right)
          {
            g_Graphics.DrawLine(DarkPen, 0, 0, 0, Size.Height);
            g_Pen.Color = Color.White;
            g_Graphics.DrawLine(LightPen, 1, 0, 1, Size.Height);
          }
          else if (Dock == DockStyle.Bottom || Dock == DockStyle.Top)
          {
            g_Graphics.DrawLine(DarkPen, 0, 0, Size.Width, 0);
            g_Pen.Color = Color.White;
            g_Graphics.DrawLine(LightPen, 0, 1, Size.Width, 1);
          }
        }
      }
    }

    /// <summary>
    /// These tables map element ids to objects. allObjects holds every registered element, and the
    /// other three hold one kind each. Hashtable returns null for a missing key, and registering an
    /// id again replaces the earlier entry.
    /// </summary>
    internal Hashtable allObjects = new Hashtable(), menubars = new Hashtable(), menus = new Hashtable(), items = new Hashtable();

    private string DefaultMenuBarId;

    private bool HasTopBorder, HasBottomBorder, HasLeftBorder, HasRightBorder;

    private System.Windows.Forms.Control mainPanel;

    private XMLMenuAppletDeclarator mad;

    /// <summary>
    /// Static, so one setting is shared by every MainMenu in the process.
    /// </summary>
    private static bool clickThrough = true;
    /// <summary>
    /// Parsing is deferred to the Load event, so XML can be assigned after construction but must be
    /// set before the control loads.
    /// </summary>
    public MainMenu()
    {
      mad = new XMLMenuAppletDeclarator();
      Load += new EventHandler(MainMenu_StartEventHandler);
    }

    /// <summary>
    /// These brushes and the pens below are system-owned objects that follow the current colour
    /// scheme. Callers use them directly and do not dispose them.
    /// </summary>
    static internal System.Drawing.Brush DarkBrush
    {
      get
      {
        return SystemBrushes.ControlDark;
      }
    }

    static internal System.Drawing.Brush MediumBrush
    {
      get
      {
        return SystemBrushes.Control;
      }
    }

    static internal System.Drawing.Brush LightBrush
    {
      get
      {
        return SystemBrushes.ControlLightLight;
      }
    }

    static internal System.Drawing.Pen DarkPen
    {
      get
      {
        return SystemPens.ControlDark;
      }
    }

    static internal System.Drawing.Pen MediumPen
    {
      get
      {
        return SystemPens.Control;
      }
    }

    static internal System.Drawing.Pen LightPen
    {
      get
      {
        return SystemPens.ControlLightLight;
      }
    }

    private string GetCodeBase()
    {
      Assembly executingAssembly = Assembly.GetExecutingAssembly();
      string codeBase = executingAssembly.CodeBase;
      int position = codeBase.LastIndexOf("/");
      codeBase.Remove(position, codeBase.Length - position);

      return codeBase;
    }
    /// <summary>
    /// Returns a full URI string, which XmlDocument.Load accepts. An absolute RelativeFilePath
    /// replaces the base entirely.
    /// </summary>
    private string GetAbsoluteFilePath(string RelativeFilePath)
    {
      Uri uriCodeBase = new Uri(GetCodeBase());
      Uri uriFilePath = new Uri(uriCodeBase, RelativeFilePath);
      return uriFilePath.AbsoluteUri;

    }
    /// <summary>
    /// Docking is laid out from the back of the z-order forward. Top and bottom borders are sent to
    /// the back so they claim the full width first. Left and right borders come forward so they fit
    /// between them, and the fill panel comes last so it takes what remains. With no borders, bars
    /// are placed directly on the control.
    /// </summary>
    private void InitPanel()
    {
      //Does the applet need any borders?
      if (HasTopBorder || HasBottomBorder || HasLeftBorder || HasRightBorder)
      {
        if (HasTopBorder)
        {
          Border borderTop = new Border(DockStyle.Top);
          Controls.Add(borderTop);
          borderTop.SendToBack();
        }
        if (HasBottomBorder)
        {
          Border borderBottom = new Border(DockStyle.Bottom);
          Controls.Add(borderBottom);
          borderBottom.SendToBack();
        }
        if (HasLeftBorder)
        {
          Border borderLeft = new Border(DockStyle.Left);
          Controls.Add(borderLeft);
          borderLeft.BringToFront();
        }
        if (HasRightBorder)
        {
          Border borderRight = new Border(DockStyle.Right);
          Controls.Add(borderRight);
          borderRight.BringToFront();
        }
        mainPanel = new Panel();
        Controls.Add(mainPanel);
        mainPanel.Dock = DockStyle.Fill;
        mainPanel.BringToFront();
      }
      //No borders, just use the applet.
      else
      {
        // ShowMenuBar always adds to mainPanel, so it must be set on both paths before any bar is
        // shown.
        mainPanel = this;
      }

      //Display the default menubar if specified
      if (DefaultMenuBarId != null)
      {
        ShowMenuBar(DefaultMenuBarId);
      }
    }

    /// <summary>
    /// Replaces whatever mainPanel shows with the bar registered under id, so only one bar is shown
    /// at a time. Controls.Clear does not dispose removed bars, so they can be shown again later.
    /// An unknown id is only reported on the console, and the current bar stays. Calling this
    /// before the control loads reaches a null mainPanel, and that exception is reported and
    /// rethrown.
    /// </summary>
    public void ShowMenuBar(String id)
    {
      try
      {
        MenuBar mb = (MenuBar)menubars[id];
        if (mb == null)
        {
          System.Console.Out.WriteLine("Menubar " + id + " not found");
          return;
        }

        if (mainPanel.Controls.Count != 0)
        {
          mainPanel.Controls.Clear();
        }
        mainPanel.Controls.Add(mb);
      }
      catch (Exception ex)
      {
        UnhandledErrorHandler.HandleException(ex);
        throw;
      }
    }

    /// <summary>
    /// Returns null for an unknown id, because Hashtable lookups do not throw.
    /// </summary>
    public virtual IMenuElement findObject(String id)
    {
      return (IMenuElement)allObjects[id];
    }

    public IMenuElementBaseComIncoming FindMenu(String id)
    {
      try
      {
        return MenuItemHelper.ConvertToBaseComIncoming((IMenuElement)menus[id]);
      }
      catch (Exception e)
      {
        UnhandledErrorHandler.HandleException(e);
        throw;
      }
    }

    public IMenuElementBaseComIncoming FindItem(String id)
    {
      try
      {
        return MenuItemHelper.ConvertToBaseComIncoming((IMenuElement)items[id]);
      }
      catch (Exception e)
      {
        UnhandledErrorHandler.HandleException(e);
        throw;
      }
    }

    /// <summary>
    /// Raises OnSelect with the element that sent the notification. The sender must implement
    /// IMenuElement or the cast throws.
    /// </summary>
    internal void actionPerformed(Object event_sender, EventArgs e)
    {
      if (OnSelect != null)
      {
        // Asserting the unmanaged-code permission stops the security stack walk here. Callers
        // further up therefore do not need that permission for the COM event call.
        SecurityPermission sp = new SecurityPermission(SecurityPermissionFlag.UnmanagedCode);

        sp.Assert();
        OnSelect(MenuItemHelper.ConvertToBaseComIncoming((IMenuElement)event_sender));
      }
    }

    internal void Menu_Popup(Object sender, EventArgs e)
    {
      if (OnShow != null)
      {
        SecurityPermission sp = new SecurityPermission(SecurityPermissionFlag.UnmanagedCode);

        sp.Assert();
        this.OnShow();
      }
    }

    /// <summary>
    /// Toggles Checked before raising OnCheck, so handlers see the new state. For example, an item
    /// that was checked arrives unchecked.
    /// </summary>
    internal void itemStateChanged(Object event_sender, EventArgs e)
    {
      MenuCheckElement mci = (MenuCheckElement)event_sender;
      mci.Checked = !mci.Checked;
      if (OnCheck != null)
      {
        SecurityPermission sp = new SecurityPermission(SecurityPermissionFlag.UnmanagedCode);

        sp.Assert();
        this.OnCheck(mci);
      }
    }

    private String XMLVar;

    /// <summary>
    /// Fixed order: base styling, then XML parsing (which may override the colours), then panel and
    /// default bar, then the private load event. Parsing and InitPanel are skipped when XML is
    /// null, leaving mainPanel unset.
    /// </summary>
    private void MainMenu_StartEventHandler(Object sender, EventArgs e)
    {
      InitializeComponent();
      String xml = XML;
      if (xml != null)
      {
        mad.run(this, xml);
        InitPanel();
      }

      if (Onload != null)
      {
        Onload();
      }
    }

    //Accessors
    public string XML
    {
      set
      {
        XMLVar = value;
      }

      get
      {
        return (XMLVar);
      }
    }

    /// <summary>
    /// Writes the static field, so the change applies to every instance, not only the one it is
    /// called on.
    /// </summary>
    public static bool ClickThrough
    {
      set
      {
        clickThrough = value;
      }

      get
      {
        return (clickThrough);
      }
    }

    /// <summary>
    /// Splits a path such as "file-&gt;open" into ids and visits them in order. A Windows Forms
    /// MenuItem is clicked; other known element types are only checked. The walk stops at the first
    /// disabled or hidden element, and ids not found match no branch and are passed over.
    /// </summary>
    public void ClickAtPath(String path)
    {
      try
      {
        String[] ids = Regex.Split(path, "->");
        foreach (string id in ids)
        {
          Object curObj = allObjects[id];
          if (curObj is MenuItem)
          {
            MenuItem si = (MenuItem)curObj;
            if (!si.Visible || !si.Enabled)
            {
              break;
            }
            else
            {
              si.PerformClick();
            }
          }
          else if (curObj is MenuElement)
          {
            // Enabled is tested before Visible, but either one failing ends the walk the same way.
            if (!((MenuElement)curObj).Enabled)
            {
              break;
            }
            else if (!((MenuElement)curObj).Visible)
            {
              break;
            }
          }
          else if (curObj is MenuBarElement)
          {
            if (!((MenuBarElement)curObj).Enabled || !((MenuBarElement)curObj).Visible)
            {
              break;
            }
          }
        }
      }
      catch (Exception ex)
      {
        UnhandledErrorHandler.HandleException(ex);
        throw;
      }
    }
    /// <summary>
    /// Helper function for getting button position on screen
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    internal struct RECT
    {
      internal int Left, Top, Right, Bottom;
    }

    /// <summary>
    /// Return top-left coordinates of button with id == Id.
    /// </summary>
    /// <param name="id"> Button's Id</param>
    /// <returns>coordinates in string format &lt;X,Y&gt;</returns>
    public String GetButtonXY(String id)
    {
      try
      {
        // Result is "X,Y" for the element's centre, or "" when the id is unknown, the type is not
        // handled, or a Win32 call fails.
        Object curObj = allObjects[id];
        if (curObj == null)
        {
          return "";
        }
        else if (curObj is System.Windows.Forms.Control)
        {
          System.Drawing.Rectangle curObjBounds = ((System.Windows.Forms.Control)curObj).Bounds;
          // Integer centre of the control's bounds, in its parent's client coordinates. For
          // example, Left 10, Right 50, Top 0, Bottom 20 gives "30,10".
          return ((curObjBounds.Left + curObjBounds.Right) / 2)+ "," +((curObjBounds.Top + curObjBounds.Bottom) / 2);
        }
        else if (curObj is MenuItem)
        {
          MenuItem mi = (MenuItem)curObj;

          RECT rcApp = new RECT();
          // The window rectangle is in screen coordinates. Subtracting its top-left corner below
          // makes the result relative to this control's window.
          bool getWRect = GetWindowRect(this.Handle, ref rcApp);
          if (!getWRect)
          {
            return "";
          }

          RECT rcButton = new RECT();
          // The menu item's index in its parent's item list is the position GetMenuItemRect
          // expects for uItem.
          bool getIRect = GetMenuItemRect(IntPtr.Zero, mi.Parent.Handle, mi.Parent.MenuItems.IndexOf(mi), ref rcButton);
          if (!getIRect)
          {
            return "";
          }

          // For example, an item spanning 100..140 by 200..220 in a window whose corner is
          // (90,180) gives "30,30".
          return ((rcButton.Left + rcButton.Right) / 2 - rcApp.Left) + "," + ((rcButton.Top + rcButton.Bottom) / 2 - rcApp.Top);
        }
        return "";
      }
      catch (Exception ex)
      {
        UnhandledErrorHandler.HandleException(ex);
        throw;
      }
    }

    /// <summary>
    /// Retrives dimensions of the specified window. The dimensions are given in screen coordinates that are relative to the upper-left corner of the screen.
    /// </summary>
    [DllImport("user32.dll", CharSet = CharSet.Auto, ExactSpelling = true)]
    internal static extern bool GetWindowRect(
        IntPtr hWnd,      // handle to window
        ref RECT lpRect   // pointer to location where coordinates are to be placed
    );

    /// <summary>
    /// Retrieves the bounding rectangle for the specified menu item.
    /// </summary>
    [DllImport("user32.dll", CharSet = CharSet.Auto, ExactSpelling = true)]
    internal static extern bool GetMenuItemRect(
        IntPtr hWnd,      // handle to window
        IntPtr hMenu,     // handle to menu
        int uItem,          // menu item
        ref RECT lpRect   // pointer to bounding rectangle
    );
    #region Component Designer generated code
    /// <summary>
    /// Required method for Designer support - do not modify
    /// the contents of this method with the code editor.
    /// </summary>
    private void InitializeComponent()
    {
      //
      // MainMenu
      //
      this.SuspendLayout();
      this.BackColor = MainMenu.MediumPen.Color;

      this.ResumeLayout(false);
    }
    #endregion
  }
}

namespace Aras.Client.Controls
{
  /// <summary>
  /// Summary description for Menu.
  /// </summary>
  [ComVisible(true),
   Guid("D74D1A1E-065B-4499-99EC-F18F53505106"),
   ClassInterface(ClassInterfaceType.None)]
  public class Menu : ToolStripMenuItem, IMenuContainerComIncoming, IMenuElement
  {

    /// <summary>
    /// A drop-down node that keeps its children in DropDownItems. Each public method reports any
    /// exception to UnhandledErrorHandler and rethrows it with the original stack trace.
    /// </summary>
    internal MainMenu parent;
    internal IMenuElement parentMenu;
    internal String id;

    public bool IsItem()
    {
      try
      {
        return false;
      }
      catch (Exception ex)
      {
        UnhandledErrorHandler.HandleException(ex);
        throw;
      }
    }

    public void SetItemName(String name)
    {
      try
      {
        this.Text = name;
      }
      catch (Exception ex)
      {
        UnhandledErrorHandler.HandleException(ex);
        throw;
      }
    }

    public String GetItemName()
    {
      try
      {
        return this.Text;
      }
      catch (Exception ex)
      {
        UnhandledErrorHandler.HandleException(ex);
        throw;
      }
    }

    public String GetId()
    {
      try
      {
        return id;
      }
      catch (Exception ex)
      {
        UnhandledErrorHandler.HandleException(ex);
        throw;
      }
    }

    public IMenuElementBaseComIncoming GetParentItem()
    {
      try
      {
        return MenuItemHelper.ConvertToBaseComIncoming(parentMenu);
      }
      catch (Exception ex)
      {
        UnhandledErrorHandler.HandleException(ex);
        throw;
      }
    }
    public int GetItemsCount()
    {
      try
      {
        return MenuItems.Count;
      }
      catch (Exception ex)
      {
        UnhandledErrorHandler.HandleException(ex);
        throw;
      }
    }

    /// <summary>
    /// Registers the node under id as soon as it is built, before the caller inserts it anywhere. A
    /// repeated id overwrites the earlier entry in both tables.
    /// </summary>
    internal Menu(MainMenu parent, IMenuElement parentMenu, String id, String name, bool isEnabled) : base(name)
    {
      this.Enabled = isEnabled;
      this.parent = parent;
      this.parentMenu = parentMenu;
      this.id = id;
      parent.allObjects[id] = this;
      parent.menus[id] = this;
    }

    /// <summary>
    /// Exposes the drop-down collection under this name. The add, find and delete methods all work
    /// on these direct children only.
    /// </summary>
    private System.Windows.Forms.ToolStripItemCollection MenuItems
    {
      get
      {
        return this.DropDownItems;
      }
    }

    /// <summary>
    /// Virtual so a derived container can report itself as a menubar.
    /// </summary>
    public virtual Boolean IsMenubar()
    {
      try
      {
        return false;
      }
      catch (Exception ex)
      {
        UnhandledErrorHandler.HandleException(ex);
        throw;
      }
    }

    public virtual bool IsMenu()
    {
      try
      {
        return true;
      }
      catch (Exception ex)
      {
        UnhandledErrorHandler.HandleException(ex);
        throw;
      }
    }

    /// <summary>
    /// num is a zero-based index into the direct children. An out-of-range index throws from the
    /// collection.
    /// </summary>
    public IMenuElementBaseComIncoming GetItemAt(int num)
    {
      try
      {
        return MenuItemHelper.ConvertToBaseComIncoming((IMenuElement)MenuItems[num]);
      }
      catch (Exception ex)
      {
        UnhandledErrorHandler.HandleException(ex);
        throw;
      }
    }

    /// <summary>
    /// Linear scan of direct children only, returning the first one whose id matches, or null.
    /// Every child must implement IMenuElement, or the cast throws.
    /// </summary>
    public IMenuElementBaseComIncoming FindItem(String id)
    {
      try
      {
        for (int i = 0; i < MenuItems.Count; i++)
        {
          IMenuElement curItem = (IMenuElement)MenuItems[i];
          if (curItem.GetId().Equals(id))
          {
            return MenuItemHelper.ConvertToBaseComIncoming(curItem);
          }
        }
        return null;
      }
      catch (Exception ex)
      {
        UnhandledErrorHandler.HandleException(ex);
        throw;
      }
    }

    /// <summary>
    /// Compares names by exact, case-sensitive match. A MenuException raised during the scan is
    /// swallowed and gives null; any other exception is reported and rethrown.
    /// </summary>
    public virtual IMenuElementBaseComIncoming FindItemName(String name)
    {
      try
      {
        try
        {
          for (int i = 0; i < MenuItems.Count; i++)
          {
            IMenuElement curItem = (IMenuElement)MenuItems[i];
            if (curItem.GetItemName().Equals(name))
            {
              return MenuItemHelper.ConvertToBaseComIncoming(curItem);
            }
          }
        }
        catch (MenuException) {}
        return null;
      }
      catch (Exception ex)
      {
        UnhandledErrorHandler.HandleException(ex);
        throw;
      }
    }

    /// <summary>
    /// pos is optional for COM callers. A missing argument arrives as Missing and means append, and
    /// a negative value also appends.
    /// </summary>
    public IMenuElementBaseComIncoming AddItem(String text, String id, bool isEnabled, [System.Runtime.InteropServices.Optional]Object pos)
    {
      try
      {
        int position;
        if (pos is System.Reflection.Missing)
        {
          position = -1;
        }
        else
        {
          // Unboxing requires a boxed int exactly. Any other boxed type throws
          // InvalidCastException, and the caught exception is reported and rethrown.
          position = (int)pos;
        }

        MenuElement mi = null, res = null;
        try
        {
          mi = new MenuElement(parent, this, id, text, isEnabled);
          if (position < 0)
          {
            MenuItems.Add(mi);
          }
          else
          {
            MenuItems.Insert(position, mi);
          }

          // Ownership passes to the collection only after Add or Insert succeeds. Clearing mi
          // keeps the finally block from disposing an element that is now in use. If Insert
          // throws, for example at position 5 in a three-item list, the new element is disposed
          // instead.
          res = mi;
          mi = null;
        }
        finally
        {
          if (mi != null)
          {
            mi.Dispose();
          }
        }

        return res;
      }
      catch (Exception ex)
      {
        UnhandledErrorHandler.HandleException(ex);
        throw;
      }
    }

    public virtual IMenuElementBaseComIncoming AddSubmenu(String text, String id, bool isEnabled, [System.Runtime.InteropServices.Optional]Object pos)
    {
      try
      {
        Menu ms = null, res = null;
        try
        {
          // The submenu is built before pos is read. A bad pos therefore also leads to the new
          // Menu being disposed in the finally block.
          ms = new Menu(parent, this, id, text, isEnabled);

          int position;
          if (pos is System.Reflection.Missing)
          {
            position = -1;
          }
          else
          {
            position = (int)pos;
          }
          if (position < 0)
          {
            MenuItems.Add(ms);
          }
          else
          {
            MenuItems.Insert(position, ms);
          }

          res = ms;
          ms = null;
        }
        finally
        {
          if (ms != null)
          {
            ms.Dispose();
          }
        }

        return res;
      }
      catch (Exception ex)
      {
        UnhandledErrorHandler.HandleException(ex);
        throw;
      }
    }

    public virtual IMenuElementBaseComIncoming AddCheckItem(String text, String id, bool isChecked, bool isEnabled, [System.Runtime.InteropServices.Optional]Object pos)
    {
      try
      {
        int position;
        if (pos is System.Reflection.Missing)
        {
          position = -1;
        }
        else
        {
          position = (int)pos;
        }

        MenuCheckElement mci = null, res = null;
        try
        {
          mci = new MenuCheckElement(parent, this, id, text, isChecked, isEnabled);
          if (position < 0)
          {
            MenuItems.Add(mci);
          }
          else
          {
            MenuItems.Insert(position, mci);
          }

          res = mci;
          mci = null;
        }
        finally
        {
          if (mci != null)
          {
            mci.Dispose();
          }
        }

        return res;
      }
      catch (Exception ex)
      {
        UnhandledErrorHandler.HandleException(ex);
        throw;
      }
    }

    /// <summary>
    /// Uses the same position rule as AddItem: a missing or negative pos appends.
    /// </summary>
    public void AddSeparatorItem([System.Runtime.InteropServices.Optional]Object pos)
    {
      try
      {
        int position;
        if (pos is System.Reflection.Missing)
        {
          position = -1;
        }
        else
        {
          position = (int)pos;
        }

        if (position < 0)
        {
          MenuItems.Add(new MenuSeparator(parent, this));
        }
        else
        {
          MenuItems.Insert(position, new MenuSeparator(parent, this));
        }
      }
      catch (Exception ex)
      {
        UnhandledErrorHandler.HandleException(ex);
        throw;
      }
    }

    /// <summary>
    /// Removes direct children whose id equals id. Only the drop-down collection is changed here.
    /// </summary>
    public void DeleteItem(String id)
    {
      try
      {
        for (int i = 0; i < MenuItems.Count; i++)
        {
          IMenuElement curItem = (IMenuElement)MenuItems[i];
          if (curItem.GetId().Equals(id))
          {
            MenuItems.Remove((ToolStripItem)curItem);
          }
        }
      }
      catch (Exception ex)
      {
        UnhandledErrorHandler.HandleException(ex);
        throw;
      }
    }

    /// <summary>
    /// pos is a zero-based index. RemoveAt throws for an index outside the collection, and that
    /// exception is reported and rethrown.
    /// </summary>
    public virtual void DeleteItemAt(int pos)
    {
      try
      {
        MenuItems.RemoveAt(pos);
      }
      catch (Exception ex)
      {
        UnhandledErrorHandler.HandleException(ex);
        throw;
      }
    }

    public void SetEnabled(Boolean b)
    {
      try
      {
        this.Enabled = b;
      }
      catch (Exception ex)
      {
        UnhandledErrorHandler.HandleException(ex);
        throw;
      }
    }

    public void SetLabel(String label)
    {
      try
      {
        this.Text = label;
      }
      catch (Exception ex)
      {
        UnhandledErrorHandler.HandleException(ex);
        throw;
      }
    }

    /// <summary>
    /// Goes through SetEnabled, so both entry points share one path for changing the enabled state.
    /// </summary>
    public void SetEnableFlag(bool isEnabled)
    {
      try
      {
        this.SetEnabled(isEnabled);
      }
      catch (Exception ex)
      {
        UnhandledErrorHandler.HandleException(ex);
        throw;
      }
    }

    public void SetVisible(bool value)
    {
    }

    public bool IsVisible()
    {
      try
      {
        return true;
      }
      catch (Exception ex)
      {
        UnhandledErrorHandler.HandleException(ex);
        throw;
      }
    }

    protected override void Dispose(bool disposing)
    {
      base.Dispose(disposing);
    }
  }
}
