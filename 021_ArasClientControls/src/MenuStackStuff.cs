#define DEBUG_ENABLE_TRACING
namespace Aras.Client.Controls {
  using System;
  using System.Xml.Schema;
  using System.Reflection;


  using System.Windows.Forms;
  using System.Runtime.InteropServices;

using Aras.Diagnostics;

  /// <summary>
  /// Aras.Client.Controls.MenuException class. Is thrown from methods of MenuBar,
  /// Menu and MenuElement classes.
  /// Has no fields and additional methods.
  /// </summary>
  public class MenuException : Exception {
    internal MenuException() {}
    internal MenuException(string s) : base(s) {}
  };

  /// <summary>
  /// Aras.Client.Controls.MenuBar class - custom menubar
  /// Should be just added to invisible ActiveX control on HTML page.
  /// </summary>
  [ComVisible(true)]
  [ClassInterface(ClassInterfaceType.None)]
  [GuidAttribute("F14FE9C8-AAB9-4e68-B9D1-35684993A2F3")]
  public class MenuBar : MenuStrip, IMenuContainerComIncoming {
    /// <summary>
    /// Menubar's parent MainMenu instance. Is set during MenuBar creation
    /// </summary>
    internal MainMenu parent;
    /// <summary>
    /// Menubar's unique ide (has no meenig for applications - only for widgets). Is set during MenuBar creation
    /// </summary>
    internal string id;

    #region Interface implementations
    #region IMenuElementBaseComIncoming interface

    /// <summary>
    /// Returns false for menubar
    /// </summary>
    /// <returns>false</returns>
    public bool IsItem() {
      // Every public member wraps its body this way so the shared handler sees each failure. The
      // original exception is still rethrown to the COM caller unchanged.
      try {
        return false; 
      } catch (Exception exception) {
 	      UnhandledErrorHandler.HandleException(exception);
        throw;
      }
    }

    /// <summary>
    /// This method has no sense for menubar - throws MenuException
    /// </summary>
    /// <param name="name"> new name</param>
    public void SetItemName(string name) {
      try {
        // A bar has no label of its own through this interface. Callers that walk mixed elements
        // should expect this MenuException, as FindItemName does.
        throw new MenuException("NAME is't property of menubar");
      } catch (Exception exception) {
 	      UnhandledErrorHandler.HandleException(exception);
        throw;
      }
    }

    /// <summary>
    /// This method has no sense for menubar - throws MenuException
    /// </summary>
    /// <returns>menu name</returns>
    public string GetItemName() {
      try {
        throw new MenuException("NAME is't property of menubar");
      } catch (Exception exception) {
 	      UnhandledErrorHandler.HandleException(exception);
        throw;
      }
    }

    /// <summary>
    /// Returns menubar's unique id
    /// </summary>
    /// <returns>menubar unique id</returns>
    public string GetId() {
      try {
        return id; 
      } catch (Exception exception) {
 	      UnhandledErrorHandler.HandleException(exception);
        throw;
      }
    }

    /// <summary>
    /// Menubar's parent is always null
    /// </summary>
    /// <returns>null</returns>
    public IMenuElementBaseComIncoming GetParentItem() {
      try {
        return null; 
      } catch (Exception exception) {
 	      UnhandledErrorHandler.HandleException(exception);
        throw;
      }
    }
    #endregion

    #region IMenuContainerComIncoming interface

    /// <summary>
    /// returns items count
    /// </summary>
    /// <returns>items count</returns>
    public int GetItemsCount() {
      try {
        // This counts Items, the ToolStrip items
        // shown on the bar.
        return this.Items.Count; 
      } catch (Exception exception) {
 	      UnhandledErrorHandler.HandleException(exception);
        throw;
      }
    }
    #endregion
    #endregion

    #region Constructors

    /// <summary>
    /// MenuBar constructor. Also sets viewing mode to Professional.
    /// </summary>
    /// <param name="parent">Menubar's parent MainMenu instance</param>
    /// <param name="id">Menubar's unique ide (has no meenig for applications - only for widgets)</param>
    internal MenuBar(MainMenu parent, string id) : base() {
      // Registers the bar in the manager's allObjects and menubars tables under its id. A later
      // bar with the same id replaces the earlier entry in both tables.
      this.parent = parent;
      this.id = id;
      this.RenderMode = ToolStripRenderMode.Professional;
      // The parent must not be null here, because the registration below dereferences it before
      // any other use.
      parent.allObjects[id] = this;
      parent.menubars[id] = this;
    }
    #endregion    

    #region Check item methods

    /// <summary>
    /// Returns true for menubar.
    /// </summary>
    /// <returns>true</returns>
    public virtual bool IsMenubar() {
      try {
        return true; 
      } catch (Exception exception) {
 	      UnhandledErrorHandler.HandleException(exception);
        throw;
      }
    }

    /// <summary>
    /// Returns false for menubar.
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

    #region Access methods

    /// <summary>
    /// Access (Find) submenu by index.
    /// </summary>
    /// <param name="num">index of element to find</param>    
    /// <returns>submenu</returns>
    public IMenuElementBaseComIncoming GetItemAt(int num) {
      try {
        // num must be a valid index into Items, or the indexer throws. The element must also
        // implement IMenuElement, or the cast throws InvalidCastException.
        return MenuItemHelper.ConvertToBaseComIncoming((IMenuElement)this.Items[num]); 
      } catch (Exception exception) {
 	      UnhandledErrorHandler.HandleException(exception);
        throw;
      }
    }

    /// <summary>
    /// Returns IMenuElement object with specified unique id. 
    /// </summary>
    /// <param name="id">element's id</param>
    /// <returns>item object or null if not found</returns>
    public IMenuElementBaseComIncoming FindItem(string id) {
      try {
        // This is a linear scan in Items order, and the first match wins. A null id on an
        // element is skipped rather than compared.
        for (int step = 0; step < this.Items.Count; step++) {
          string itemId = ((IMenuElement)this.Items[step]).GetId();
          if (itemId != null && itemId.Equals(id)) {
            return MenuItemHelper.ConvertToBaseComIncoming((IMenuElement)this.Items[step]);
          }
        }
        return null; 
      } catch (Exception exception) {
 	      UnhandledErrorHandler.HandleException(exception);
        throw;
      }
    }

    /// <summary>
    /// Returns IMenuElement object with specified label. 
    /// </summary>
    /// <param name="name">elements's label</param>
    /// <returns>item object or null if not found</returns>
    public IMenuElementBaseComIncoming FindItemName(string name) {
      try {
        // A child that refuses GetItemName with MenuException ends the whole search, and the
        // method returns null rather than failing.
        try {
          for (int step = 0; step < this.Items.Count; step++) {
            string itemName = ((IMenuElement)this.Items[step]).GetItemName();
            if (itemName != null && itemName.Equals(name)) {
              return MenuItemHelper.ConvertToBaseComIncoming((IMenuElement)this.Items[step]);
            }
          }
        }
        catch(MenuException) {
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
    /// adds submenu to the end of menu
    /// </summary>
    /// <param name="text">submenu label</param>
    /// <param name="id">submenu id</param>
    /// <param name="isEnabled">submenu enable flag</param>
    /// <param name="pos">position to add to. missing for end of menu</param>
    /// <returns>submenu object</returns>
    public IMenuElementBaseComIncoming AddSubmenu(
        string text, 
        string id, 
        bool isEnabled, 
        [Optional] object pos) {
      try {
        // The new element registers itself in allObjects and menus inside its constructor. The two
        // assignments below repeat that with the same values.
        MenuBarElement result = new MenuBarElement(this.parent, this, id, text, isEnabled, true);
        // pos is accepted for interface compatibility but is not read, so submenus always go to
        // the end of the bar.
        this.Items.Add(result);
        this.parent.allObjects[id] = result;
        this.parent.menus[id] = result;
        this.Invalidate();
        return result; 
      } catch (Exception exception) {
 	      UnhandledErrorHandler.HandleException(exception);
        throw;
      }
    }
    
    /// <summary>
    /// Adds menu item to the end of menu
    /// </summary>
    /// <param name="text">item label</param>
    /// <param name="id">item id</param>
    /// <param name="isEnabled">item enable flag</param>
    /// <param name="pos">position to add to. missing for end of menu</param>
    /// <returns>item object</returns>
    public IMenuElementBaseComIncoming AddItem(
        string text, 
        string id, 
        bool isEnabled, 
        [Optional] object pos) {
      try {
        MenuBarElement result = new MenuBarElement(this.parent, this, id, text, isEnabled, false);
        this.Items.Add(result);
        int position;

        // Missing is what COM passes for an omitted [Optional] argument. Any other value must
        // unbox to int, or the cast throws InvalidCastException.
        if (pos is Missing) {
          position = -1;
        } else {
          position = (int) pos;
        }
        if (position >= 0) {
          this.Items.Insert(position, result);
        }
        this.parent.allObjects[id] = result;
        this.parent.items[id] = result;
        this.Invalidate();
        return result; 
      } catch (Exception exception) {
 	      UnhandledErrorHandler.HandleException(exception);
        throw;
      }
    }

    /// <summary>
    /// Removes menu item with specified id
    /// </summary>
    /// <param name="id">item unique id</param>
    public virtual void DeleteItem(string id) {
      try {
        ToolStripItem[] items = new ToolStripItem[this.Items.Count];
        this.Items.CopyTo(items, 0);
        for (int i = 0; i < items.Length; i++) {
          if (((IMenuElement)items[i]).GetId().Equals(id)) {
            this.Items.Remove(items[i]);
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
        // pos must be within Items, or RemoveAt throws ArgumentOutOfRangeException.
        this.Items.RemoveAt(pos);
      } catch (Exception exception) {
 	      UnhandledErrorHandler.HandleException(exception);
        throw;
      }
    }

    /// <summary>
    /// Adds separator. Doesn't support this operation
    /// </summary>
    /// <param name="pos">position </param>
    public virtual void AddSeparatorItem([Optional] object pos) {
      try {
        throw new MenuException("Menubar doesn't support separators");
      } catch (Exception exception) {
 	      UnhandledErrorHandler.HandleException(exception);
        throw;
      }
    }

    /// <summary>
    /// Doesn't spport check items
    /// </summary>
    /// <param name="text">item label</param>
    /// <param name="id">item unique id</param>
    /// <param name="isEnabled">item enable flag</param>
    /// <param name="isChecked">item check flag</param>
    /// <param name="pos">position</param>
    /// <returns>item object</returns>
    public IMenuElementBaseComIncoming AddCheckItem(
        string text, 
        string id, 
        bool isChecked, 
        bool isEnabled, 
        [Optional] object pos) {
      try {
        throw new MenuException("Menubar doesn't support check items");
      } catch (Exception exception) {
 	      UnhandledErrorHandler.HandleException(exception);
        throw;
      }
    }

    /// <summary>
    /// sets menubar's label
    /// </summary>
    /// <param name="label">new label</param>
    public void SetLabel(string label) {
      try {
        // This writes Name, not Text, so nothing visible on the bar changes.
        this.Name = label;
      } catch (Exception exception) {
 	      UnhandledErrorHandler.HandleException(exception);
        throw;
      }
    }

    /// <summary>
    /// enables or disables menubar
    /// </summary>
    /// <param name="isEnabled">is menubar enabled</param>
    public void SetEnableFlag(bool isEnabled) {
      try {
        this.Enabled = isEnabled;
      } catch (Exception exception) {
 	      UnhandledErrorHandler.HandleException(exception);
        throw;
      }
    }

    /// <summary>
    /// Sets enabled flag
    /// </summary>
    /// <param name="b"></param>
    public void SetEnabled(bool b) {
      try {
        Enabled = b;
      } catch (Exception exception) {
 	      UnhandledErrorHandler.HandleException(exception);
        throw;
      }
    }
    
    /// <summary>
    /// Visible flag is not supported for menubar - does nothing
    /// </summary>
    /// <param name="value">new flag value</param>
    public void SetVisible(bool value) {
    }

    /// <summary>
    /// Returns menu's visible flag
    /// </summary>
    /// <returns>flag value</returns>
    public bool IsVisible() {
      try {
        // The bar always reports itself as visible, to match SetVisible ignoring its argument.
        return true; 
      } catch (Exception exception) {
 	      UnhandledErrorHandler.HandleException(exception);
        throw;
      }
    }

    #endregion    

    #region Overriden WindowProcedure handler
    /// <summary>
    /// if ClickThrough input is enabled
    /// </summary><include file="Aras.Client.Controls.doc.xml" path="doc/members/WndProc_params/*"/>
    /// <include file="Aras.Client.Controls.doc.xml" path="doc/members/WndProc_exceptions/*"/>
    /// <include file="Aras.Client.Controls.doc.xml" path="doc/specific/WndProc/*"/>
    protected override void WndProc(ref Message m) {
      // The base handler runs first. The click-through hook then sees the message after normal
      // processing and may rewrite its result.
      base.WndProc (ref m);
      ClickThroughSupport.OnMouseActivateNotification(MainMenu.ClickThrough, ref m);
    }
    #endregion

    protected override void Dispose(bool disposing) {
      base.Dispose (disposing);
    }
  }
}
