#define DEBUG_ENABLE_TRACING
namespace Aras.Client.Controls {
  using System;
  using System.Xml.Schema;
  using System.Reflection;

  using System.Windows.Forms;
  using System.Drawing.Drawing2D;
  using System.Runtime.InteropServices;

  using Aras.Diagnostics;

  /// <summary>
  /// Aras.Client.Controls.MenuBarElement class - menubar item class.
  /// </summary>
  [ComVisible(true)]
  [ClassInterface(ClassInterfaceType.None)]
  [GuidAttribute("4BE5496F-D8A7-47c6-9C02-A649BBD312BA")]
  public class MenuBarElement : ToolStripMenuItem, IMenuContainerComIncoming {
    #region Member definitions
    /// <summary>
    /// 0x7B is the Win32 WM_CONTEXTMENU message number.
    /// </summary>
    const int WM_CONTEXTMENU = 0x7B;

    //used to maintain button states
    enum ItemStates {
      Normal = 0,
      UnderMouse = 1,
      Pressed = 2

    };
    #endregion

    #region Internal constants
    internal const string strNOT_MENU = "Item doesn't support menu operations";
    internal const string strNO_SUBITEMS = "Item has no subitems";
    #endregion
    #region Internal members

    /// <summary>
    /// item unique id. Set during MenuBarElement creation
    /// </summary>
    internal string id;

    /// <summary>
    /// menubar item's parent instance of MainMenu. Set during MenuBarElement creation
    /// </summary>
    internal MainMenu parent;
    
    /// <summary>
    /// menubar item's parend instance of menubar. Set during MenuBarElement creation
    /// </summary>
    internal MenuBar parentMenu;
    #endregion
    #region Interface implementations
    /// <summary>
    /// Returns whether IMenuElement instance is item or not. 
    /// </summary>
    /// <returns>true for all subitems except separators</returns>
    public bool IsItem() {
      try {
        return true; 
      } catch (Exception exception) {
 	      UnhandledErrorHandler.HandleException(exception);
        throw;
      }
    }
    /// <summary>
    /// Sets item's label
    /// </summary>
    /// <param name="name">new label</param>
    public void SetItemName(string name) {
      try {
        this.Text = name; 
        Invalidate();
      } catch (Exception exception) {
 	      UnhandledErrorHandler.HandleException(exception);
        throw;
      }
    }

    /// <summary>
    /// Returns item's label
    /// </summary>
    /// <returns>item label</returns>
    public string GetItemName() {
      try {
        return this.Text; 
      } catch (Exception exception) {
 	      UnhandledErrorHandler.HandleException(exception);
        throw;
      }
    }

    /// <summary>
    /// Returns menubar item's unique id
    /// </summary>
    /// <returns>item id</returns>
    public string GetId() {
      try {
        return id; 
      } catch (Exception exception) {
 	      UnhandledErrorHandler.HandleException(exception);
        throw;
      }
    }

    /// <summary>
    /// Returns instance of IMenuElement as a parent for this
    /// </summary>
    /// <returns>parent item instance</returns>
    public IMenuElementBaseComIncoming GetParentItem() {
      try {
        return parentMenu; 
      } catch (Exception exception) {
 	      UnhandledErrorHandler.HandleException(exception);
        throw;
      }
    }
    /// <summary>
    /// returns items count
    /// </summary>
    /// <returns>items count</returns>
    public int GetItemsCount() {
      try {
        if (ContextMenu == null) {
          throw new MenuException(strNO_SUBITEMS);
        }
        return ContextMenu.MenuItems.Count; 
      } catch (Exception exception) {
 	      UnhandledErrorHandler.HandleException(exception);
        throw;
      }
    }

    /// <summary>
    /// sets item enabling flag
    /// </summary>
    /// <param name="isEnabled">is item enabled</param>
    public void SetEnableFlag(bool isEnabled) {
      try {
        this.Enabled = isEnabled;
      } catch (Exception exception) {
 	      UnhandledErrorHandler.HandleException(exception);
        throw;
      }
    }

    /// <summary>
    /// Sets item's visible flag
    /// </summary>
    /// <param name="value">new flag value</param>
    public void SetVisible(bool value) {
      try {
        this.Visible = value;
        parent.Invalidate();
      } catch (Exception exception) {
 	      UnhandledErrorHandler.HandleException(exception);
        throw;
      }
    }

    /// <summary>
    /// Returns menu's visible flag
    /// </summary>
    /// <returns>flag value</returns>
    public bool IsVisible() {
      try {
        return this.Visible; 
      } catch (Exception exception) {
 	      UnhandledErrorHandler.HandleException(exception);
        throw;
      }
    }
    #endregion

    #region Service methods
    internal int shortcutPos = -1;
    internal char shortcutChar;
    #endregion

    #region Constructors
  /// <summary>
  /// This constructor is used to create initial submenus for menu bar.
  /// </summary>
  /// <param name="parent">the parent MainMenu for this object</param>
  /// <param name="parentMenu">the parent menu bar for this object</param>
  /// <param name="id">menu item's unique id</param>
  /// <param name="name">menu item's label</param>
  /// <param name="isEnabled">whether the menu item is enabled</param>
  /// <param name="hasSubmenu">whether the menu has submenu</param>
    internal MenuBarElement(
        MainMenu parent, 
        MenuBar parentMenu,
        string id,
        string name, 
        bool isEnabled, 
        bool hasSubmenu) {
      this.parent = parent;
      this.parentMenu = parentMenu;
      this.id = id;

      // Find if there's '&' char in line, remove it and remember the shortcut
      int shortcutPosition;

      // Only the first '&' is stripped and remembered. For example, "&File" becomes Text "File",
      // with shortcutChar 'F' and shortcutPos 0. A trailing '&' would leave no character at that
      // position, and the index read throws IndexOutOfRangeException. A null name throws
      // NullReferenceException.
      if ((shortcutPosition = name.IndexOf("&")) != -1) {
        name = name.Substring(0, shortcutPosition) + name.Substring(shortcutPosition + 1);
        shortcutChar = name[shortcutPosition];
        shortcutPos = shortcutPosition;
      }

      this.Text = name;

      Enabled = isEnabled;

      // The element registers itself with the manager. hasSubmenu decides whether it goes in the
      // menus table or the items table. A duplicate id overwrites the previous entry.
      parent.allObjects[id] = this;

      if (hasSubmenu) {
        parent.menus[id] = this;
      }
      else {
        parent.items[id] = this;
      }
    }

    #endregion

    /// <summary>
    /// This returns the item itself, so subitems are kept in its own DropDownItems. The null checks
    /// that follow therefore always pass for a constructed item.
    /// </summary>
    private MenuBarElement ContextMenu {
      get {
        return this;
      }
    }
    private ToolStripItemCollection MenuItems {
      get {
        return this.DropDownItems;
      }
    }
    #region Check methods
    /// <summary>
    /// Returns false for menubar item
    /// </summary>
    /// <returns>false</returns>
    public virtual bool IsMenubar() {
      try {
        return false; 
      } catch (Exception exception) {
 	      UnhandledErrorHandler.HandleException(exception);
        throw;
      }
    }

    /// <summary>
    /// Returns false if item has no submenu.
    /// </summary>
    /// <returns>
    /// <para>true if has submenu</para>
    /// <para>false if has no submenu</para>
    /// </returns>
    public virtual bool IsMenu() {
      try {
        // Because ContextMenu is this item, every menubar element reports true here, even one
        // created without a submenu.
        return ContextMenu != null;
      } catch (Exception exception) {
 	      UnhandledErrorHandler.HandleException(exception);
        throw;
      }
    }
    #endregion

    #region Access methods

    /// <summary>
    /// Access (Find) submenu item by index.
    /// </summary>
    /// <param name="num">index of element to find</param>    
    /// <returns>submenu item</returns>
    public IMenuElementBaseComIncoming GetItemAt(int num) {
      try {
        if (ContextMenu == null) {
          throw new MenuException(strNO_SUBITEMS);
        }
        return MenuItemHelper.ConvertToBaseComIncoming((IMenuElement)ContextMenu.MenuItems[num]); 
      } catch (Exception exception) {
 	      UnhandledErrorHandler.HandleException(exception);
        throw;
      }
    }

    /// <summary>
    /// Returns subitem with specified unique id. 
    /// </summary>
    /// <param name="id">element's id</param>
    /// <returns>item object or null if not found</returns>
    public IMenuElementBaseComIncoming FindItem(string id) {
      try {
        if (ContextMenu == null) {
          throw new MenuException(strNO_SUBITEMS);
        }

        for (int step = 0; step < ContextMenu.MenuItems.Count; step++) {
          IMenuElement me = ContextMenu.MenuItems[step] as IMenuElement;
          // Every IMenuElement subitem must have a non-null id. Subitems that do not implement
          // IMenuElement are skipped.
          if (me == null) {
            continue;
          }
          if (me.GetId().Equals(id)) {
            return MenuItemHelper.ConvertToBaseComIncoming(me);
          }
        }

        return null; 
      } catch (Exception exception) {
 	      UnhandledErrorHandler.HandleException(exception);
        throw;
      }
    }

    /// <summary>
    /// Returns IMenuElement subitem with specified label. 
    /// </summary>
    /// <param name="name">elements's label</param>
    /// <returns>subitem object or null if not found</returns>
    public IMenuElementBaseComIncoming FindItemName(string name) {
      try {
        if (ContextMenu == null) {
          throw new MenuException(strNO_SUBITEMS);
        }

        for (int step = 0; step < ContextMenu.MenuItems.Count; step++) {
          IMenuElement me = ContextMenu.MenuItems[step] as IMenuElement;
          if (me == null) {
            continue;
          }
          // This comparison is case-sensitive and ordinal. A subitem whose label is null throws
          // NullReferenceException instead of being skipped.
          if (me.GetItemName().Equals(name)) {
            return MenuItemHelper.ConvertToBaseComIncoming(me);
          }
        }
        return null; 
      } catch (Exception exception) {
 	      UnhandledErrorHandler.HandleException(exception);
        throw;
      }
    }
    #endregion

    #region Change methods

    /// <summary>
    /// Adds subitem to menu item. Throws exception if item has no submenu
    /// </summary>
    /// <param name="text">subitem label</param>
    /// <param name="id">subitem unique id</param>
    /// <param name="isEnabled">subitem enabling flag</param>
    /// <param name="pos">subitem position in container</param>
    /// <returns></returns>
    public IMenuElementBaseComIncoming AddItem(
        string text, 
        string id, 
        bool isEnabled, 
        [Optional] object pos) {
      try {
        if (ContextMenu == null) {
          throw new MenuException(strNOT_MENU);
        }

        int position;

        if (pos is Missing) {
          position = -1;
        } else {
          position = (int) pos;
        }

        // Ownership pattern: newelem stays set until the collection takes the item. If Add or
        // Insert throws, the finally block disposes the orphan instead of leaking it. The
        // constructor has already registered the id with the manager, and that entry is not undone
        // on failure.
        MenuElement newelem = null;
        MenuElement result = null;
        try {
          newelem = new MenuElement(this.parent, this, id, text, isEnabled);

          // A negative pos appends to the end. A non-negative pos must be no greater than the
          // current count, or Insert throws ArgumentOutOfRangeException.
          if (position < 0) {
            ContextMenu.MenuItems.Add(newelem);
          } else {
            ContextMenu.MenuItems.Insert(position, newelem);
          }

          result = newelem;
          newelem = null; // We have ownership now - don't dispose
        }
        finally {
          // If an exception was thrown before we got ownership, dispose
          if (newelem != null) {
              newelem.Dispose();
          }
        }
        return result; 
      } catch (Exception exception) {
 	      UnhandledErrorHandler.HandleException(exception);
        throw;
      }
    }

    /// <summary>
    /// Adds submenu to menu item. Throws exception if item has no submenu
    /// </summary>
    /// <param name="text">subitem label</param>
    /// <param name="id">subitem unique id</param>
    /// <param name="isEnabled">subitem enabling flag</param>
    /// <param name="pos">subitem position</param>
    /// <returns>subitem object</returns>
    public IMenuElementBaseComIncoming AddSubmenu(
        string text, 
        string id, 
        bool isEnabled, 
        [Optional] object pos) {
      try {
        if (ContextMenu == null) {
          throw new MenuException(strNOT_MENU);
        }

        int position;

        if (pos is Missing) {
          position = -1;
        } else {
          position = (int) pos;
        }

        Menu newsubmenu = null;
        Menu result = null;
        try {
          // Menu registers itself with the manager in its own constructor.
          newsubmenu = new Menu(this.parent, this, id, text, isEnabled);

          if (position < 0) {
            ContextMenu.MenuItems.Add(newsubmenu);
          } else {
            ContextMenu.MenuItems.Insert(position, newsubmenu);
          }

          result = newsubmenu;
          newsubmenu = null; // We have ownership now - don't dispose
        } finally {
          // If an exception was thrown before we got ownership, dispose
          if (newsubmenu != null) {
            newsubmenu.Dispose();
          }
        }
        return result; 
      } catch (Exception exception) {
 	      UnhandledErrorHandler.HandleException(exception);
        throw;
      }
    }

    /// <summary>
    /// Adds check subitem to menu item. Throws exception if item has no submenu
    /// </summary>
    /// <param name="text">subitem label</param>
    /// <param name="id">subitem unique id</param>
    /// <param name="isChecked">subitem checked state</param>
    /// <param name="isEnabled">subitem enabling flag</param>
    /// <param name="pos">subitem position</param>
    /// <returns>subitem object</returns>
    public IMenuElementBaseComIncoming AddCheckItem(
        string text, 
        string id, 
        bool isChecked, 
        bool isEnabled, 
        [Optional] object pos) {
      try {
        if (ContextMenu == null) {
          throw new MenuException(strNOT_MENU);
        }

        int position;

        if (pos is Missing) {
          position = -1;
        } else {
          position = (int) pos;
        }

        MenuCheckElement newelem = null;
		    MenuCheckElement result = null;
        try {
          // The check item wires its Click to the manager before it is inserted, so the handler
          // stays attached even if disposal follows a failed insert.
          newelem = new MenuCheckElement(this.parent, this, id, text, isChecked, isEnabled);

          if (position < 0) {
            ContextMenu.MenuItems.Add(newelem);
          } else {
            ContextMenu.MenuItems.Insert(position, newelem);
          }

          result = newelem;
          newelem = null; // We have ownership now - don't dispose
        }
        finally {
          // If an exception was thrown before we got ownership, dispose
          if (newelem != null) {
              newelem.Dispose();
          }
        }
        return result; 
      } catch (Exception exception) {
 	      UnhandledErrorHandler.HandleException(exception);
        throw;
      }
    }

    /// <summary>
    /// Adds separator. Throws exception if item has no submenu
    /// </summary>
    /// <param name="pos">position</param>
    public void AddSeparatorItem([Optional] object pos) {
      try {
        if (ContextMenu == null) {
          throw new MenuException(strNOT_MENU);
        }

        int position;

        if (pos is Missing) {
          position = -1;
        } else {
          position = (int) pos;
        }

        if (position < 0) {
          // Separators get no manager registration, so lookups by id through MainMenu cannot reach
          // them.
          MenuItems.Add(new MenuSeparator(parent, this));
        }
        else {
          MenuItems.Insert(position, new MenuSeparator(parent, this));
        }
      } catch (Exception exception) {
 	      UnhandledErrorHandler.HandleException(exception);
        throw;
      }
    }

    /// <summary>
    /// Removes menu item with specified id
    /// </summary>
    /// <param name="id">item unique id</param>
    public void DeleteItem(string id) {
      try {
        if (ContextMenu == null) {
          throw new MenuException(strNOT_MENU);
        }

        for (int step = 0; step < ContextMenu.MenuItems.Count; step++) {
          ToolStripItem item = ContextMenu.MenuItems[step];

          // The id "-" is reserved for separators. The first separator found is removed and the
          // method returns at once, so repeated calls remove them one at a time.
          if (item is ToolStripSeparator) {
            if (id != "-") {
              continue;
            }

            ContextMenu.MenuItems.Remove(item);
            return;
          }
          IMenuElement me = (IMenuElement)item;
          if (me.GetId().Equals(id)) {
            // Removing an item shifts later items down one place. The loop then advances anyway,
            // so an adjacent duplicate id can be passed over. Ids remain in the manager's tables
            // after removal.
            ContextMenu.MenuItems.Remove(item);
          }
        }
      } catch (Exception exception) {
 	      UnhandledErrorHandler.HandleException(exception);
        throw;
      }
    }

    /// <summary>
    /// Removes menu item removes item with specified position
    /// </summary>
    /// <param name="pos">item position to delete from</param>
    public virtual void DeleteItemAt(int pos) {
      try {
        if (ContextMenu == null) {
          throw new MenuException(strNOT_MENU);
        }
        ContextMenu.MenuItems.RemoveAt(pos);
      } catch (Exception exception) {
 	      UnhandledErrorHandler.HandleException(exception);
        throw;
      }
    }

    /// <summary>
    /// Sets item's enabled flag
    /// </summary>
    /// <param name="b">enabled flag value</param>
    public void SetEnabled(bool b) {
      try {
        Enabled = b;
      } catch (Exception exception) {
 	      UnhandledErrorHandler.HandleException(exception);
        throw;
      }
    }

    /// <summary>
    /// Sets item's label
    /// </summary>
    /// <param name="label">label value</param>
    public void SetLabel(string label) {
      try {
        Text = label;
      } catch (Exception exception) {
 	      UnhandledErrorHandler.HandleException(exception);
        throw;
      }
    }
    #endregion    

 
    /// <include file="Aras.Client.Controls.doc.xml" path="doc/members/OnMouseDown_params/*"/>
    protected override void OnMouseDown(MouseEventArgs e) {
      base.OnMouseDown (e);
      // Focusing the owning bar on mouse-down keeps keyboard handling on the bar while its
      // drop-down opens.
      if (!parentMenu.Focused) {
        parentMenu.Focus();
      }
    }

    protected override void Dispose(bool disposing) {
      base.Dispose (disposing);
    }
  }

  /// <summary>
  /// Aras.Client.Controls.MenuCheckElement class - menu item class.
  /// </summary>
  [ComVisible(true)]
  [ClassInterface(ClassInterfaceType.None)]
  [GuidAttribute("841B1648-FDA2-4e82-B1C5-2F8C5DF66DB8")]
  public class MenuCheckElement : ToolStripMenuItem, IMenuCheckedElementComIncoming {
    #region Internal members

    /// <summary>
    /// item's parent instance of MainMenu. Set during MenuCheckElement creation
    /// </summary>
    internal MainMenu parent;
    
    /// <summary>
    /// item's id
    /// </summary>
    internal string id;

    /// <summary>
    /// parentMenu may be a MenuBarElement or a Menu. GetParentItem maps it to the COM interface
    /// through MenuItemHelper.
    /// </summary>
    internal IMenuElement parentMenu;
    #endregion
    protected override void Dispose(bool disposing) {
      base.Dispose (disposing);
    }

    #region Interface implementations
    /// <summary>
    /// Returns whether IMenuElement instance is item or not. 
    /// </summary>
    /// <returns>true</returns>
    public bool IsItem() {
      try {
        return true; 
      } catch (Exception exception) {
 	      UnhandledErrorHandler.HandleException(exception);
        throw;
      }
    }
    /// <summary>
    /// Sets item's label
    /// </summary>
    /// <param name="name">new label</param>
    public void SetItemName(string name) {
      try {
        this.Text = name;
      } catch (Exception exception) {
 	      UnhandledErrorHandler.HandleException(exception);
        throw;
      }
    }

    /// <summary>
    /// Returns item's label
    /// </summary>
    /// <returns>item label</returns>
    public string GetItemName() {
      try {
        return this.Text; 
      } catch (Exception exception) {
 	      UnhandledErrorHandler.HandleException(exception);
        throw;
      }
    }

    /// <summary>
    /// Returns menu item's unique id
    /// </summary>
    /// <returns>item id</returns>
    public string GetId() {
      try {
        return id; 
      } catch (Exception exception) {
 	      UnhandledErrorHandler.HandleException(exception);
        throw;
      }
    }

    /// <summary>
    /// Returns IMenuElement as a parent for this
    /// </summary>
    /// <returns>parent item instance</returns>
    public IMenuElementBaseComIncoming GetParentItem() {
      try {
        return MenuItemHelper.ConvertToBaseComIncoming(parentMenu); 
      } catch (Exception exception) {
 	      UnhandledErrorHandler.HandleException(exception);
        throw;
      }
    }
    #endregion

    #region Change methods

    /// <summary>
    /// Sets check element check state
    /// </summary>
    /// <param name="b">object containing check state bool value</param>
    public void SetState(object b) {
      try {
        bool newState = false;

        // A null value or a non-bool value both leave newState false, so the item is unchecked
        // rather than an error being raised. A boxed COM VARIANT_BOOL arrives as bool.
        if (b != null) {
          try {
            newState = (bool)b;
          } catch (InvalidCastException) {
          }
        }

        Checked = newState;
      } catch (Exception exception) {
 	      UnhandledErrorHandler.HandleException(exception);
        throw;
      }
    }

    /// <summary>
    /// enables or disables menu item
    /// </summary>
    /// <param name="value">is menu item enabled</param>
    public virtual bool EnableFlag {
      set {
        Enabled = value;
      }
    }
    #endregion 

    #region Constructors
    /// <summary>
    /// Constructor of <c>Aras.Client.Controls.MenuCheckElement</c> class.    
    /// </summary>
    /// <param name="parent">MainMenu instance. Set during MenuCheckElement creation.</param>
    /// <param name="parentMenu">a parent <see cref="Menu"/> the check item will belong to.</param>
    /// <param name="id">check element's unique id</param>
    /// <param name="name">check item's label</param>
    /// <param name="isChecked">is element checed</param>
    /// <param name="isEnabled">is menu item enabled</param>
    internal MenuCheckElement(
        MainMenu parent, 
        IMenuElement parentMenu, 
        string id, 
        string name, 
        bool isChecked, 
        bool isEnabled) : base(name) {
      Enabled = isEnabled;
      Checked = isChecked;
      this.parent = parent;
      this.parentMenu = parentMenu;
      this.id = id;

      // Check items go into the items table, so the manager can find them by id as well as plain
      // items.
      parent.allObjects[id] = this;
      parent.items[id] = this;
      // The handler is attached after the initial Checked value is set, so that construction-time
      // value does not reach the manager.
      this.Click += new EventHandler(MenuCheckItem_Click);
	  }
    #endregion    

    #region Check item methods
    /// <summary>
    /// Returns false for menubar item
    /// </summary>
    /// <returns>false</returns>
    public virtual bool IsMenubar() {
      try {
        return false; 
      } catch (Exception exception) {
 	      UnhandledErrorHandler.HandleException(exception);
        throw;
      }
    }

    /// <summary>
    /// Returns false for check item
    /// </summary>
    /// <returns>false</returns>
    public virtual bool IsMenu() {
      try {
        return false; 
      } catch (Exception exception) {
 	      UnhandledErrorHandler.HandleException(exception);
        throw;
      }
    }

    #endregion
    #region Menu event redirect handlers
    private void MenuCheckItem_Click(Object sender, EventArgs e) {
        // The order is fixed: the manager first sees the click as an action, and then as a state
        // change. Both calls receive the same sender.
        parent.actionPerformed(sender, e);

        parent.itemStateChanged(sender, e);
    }
    #endregion 

    #region Change methods
    /// <summary>
    /// Sets item's enabled flag
    /// </summary>
    /// <param name="b">enabled flag value</param>
    public void SetEnabled(bool b) {
      try {
        Enabled = b;
      } catch (Exception exception) {
 	      UnhandledErrorHandler.HandleException(exception);
        throw;
      }
    }

    /// <summary>
    /// Returns item's check state
    /// </summary>
    /// <returns>check state</returns>
    public bool GetCheck() {
      try {
        return Checked; 
      } catch (Exception exception) {
 	      UnhandledErrorHandler.HandleException(exception);
        throw;
      }
    }

    /// <summary>
    /// Sets elements label
    /// </summary>
    /// <param name="label">string value of the label</param>
    public void SetLabel(string label) {
      try {
        Text = label;
      } catch (Exception exception) {
 	      UnhandledErrorHandler.HandleException(exception);
        throw;
      }
    }

    /// <summary>
    /// Sets menu item's enabled flag
    /// </summary>
    /// <param name="isEnabled">enabled flag value</param>
    public void SetEnableFlag(bool isEnabled) {
      try {
        Enabled = isEnabled;
      } catch (Exception exception) {
 	      UnhandledErrorHandler.HandleException(exception);
        throw;
      }
    }    
    #endregion 

  }


}
