namespace Aras.Client.Controls {
  using System;
  using System.Windows.Forms;
  using System.Runtime.InteropServices;

  using Aras.Diagnostics;

  /// <summary>
  /// Aras.Client.Controls.MenuSeparator class - menu separator item.
  /// </summary>
  [ComVisible(true)]
  [ClassInterface(ClassInterfaceType.None)]
  [GuidAttribute("756304DB-09F8-4129-A0FC-4401D909D4C9")]
  public class MenuSeparator : ToolStripSeparator, IMenuElementComIncoming, IMenuElementBaseComIncoming, IMenuElement {
    private MainMenu parent;
    private IMenuElement parentMenu;

    /// <summary>
    /// Constructor of <c>Aras.Client.Controls.MenuSeparator</c> class.
    /// </summary>
    /// <param name="parent">MainMenu instance</param>
    /// <param name="parentMenu">parent element</param>
    internal MenuSeparator(MainMenu parent, IMenuElement parentMenu) {
      // A separator has no id field or manager registration. Its Name serves as both label and id,
      // and Name starts out as the ToolStrip default.
      this.parent = parent;
      this.parentMenu = parentMenu;
    }

    protected override void Dispose(bool disposing) {
      base.Dispose (disposing);
    }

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
    /// Sets separator's name
    /// </summary>
    /// <param name="name">new name</param>
    public void SetItemName(string name) {
      try {
        this.Name = name;
      } catch (Exception exception) {
        UnhandledErrorHandler.HandleException(exception);
        throw;
      }
    }

    /// <summary>
    /// Returns separator's name
    /// </summary>
    /// <returns>separator name</returns>
    public string GetItemName() {
      try {
        return this.Name;
      } catch (Exception exception) {
        UnhandledErrorHandler.HandleException(exception);
        throw;
      }
    }

    /// <summary>
    /// Returns separator's name as its id
    /// </summary>
    /// <returns>separator id</returns>
    public string GetId() {
      // GetId returns Name, so SetItemName also changes the id that lookups by id will match.
      try {
        return this.Name;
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
      // The stored parent is mapped back to its COM interface. A parent type unknown to
      // MenuItemHelper comes back as null.
      try {
        return MenuItemHelper.ConvertToBaseComIncoming(parentMenu);
      } catch (Exception exception) {
        UnhandledErrorHandler.HandleException(exception);
        throw;
      }
    }

    /// <summary>
    /// Returns false for separator
    /// </summary>
    /// <returns>false</returns>
    public bool IsMenubar() {
      try {
        return false;
      } catch (Exception exception) {
        UnhandledErrorHandler.HandleException(exception);
        throw;
      }
    }

    /// <summary>
    /// Returns false for separator
    /// </summary>
    /// <returns>false</returns>
    public bool IsMenu() {
      try {
        return false;
      } catch (Exception exception) {
        UnhandledErrorHandler.HandleException(exception);
        throw;
      }
    }

    /// <summary>
    /// Separator can't be enabled or disabled - does nothing
    /// </summary>
    /// <param name="isEnabled">ignored</param>
    public void SetEnableFlag(bool isEnabled) {
    }

    /// <summary>
    /// Separator can't be enabled or disabled - does nothing
    /// </summary>
    /// <param name="b">ignored</param>
    public void SetEnabled(bool b) {
    }

    /// <summary>
    /// Separator has no label - does nothing
    /// </summary>
    /// <param name="label">ignored</param>
    public void SetLabel(string label) {
    }
  }
}
