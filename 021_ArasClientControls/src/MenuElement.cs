#define DEBUG_ENABLE_TRACING
namespace Aras.Client.Controls {
  using System;
  using System.Xml.Schema;

  using System.Windows.Forms;

  using System.Runtime.InteropServices;

	using Aras.Diagnostics;
  /// <summary>
  /// Aras.Client.Controls.MenuElement class - menu item class.
  /// </summary>
  /// <include file="doc.xml" path="//SourceFile[@name='Aras.Client.Controls/MenuElement.cs']/MenuElement/*" />
  [ComVisible(true)]
  [ClassInterface(ClassInterfaceType.None)]
  [GuidAttribute("9D0BC770-16F3-4293-A214-A4688F56D303")]
  public class MenuElement : ToolStripMenuItem, IMenuElement, IMenuElementComIncoming {
    #region Internal members

    /// <summary>
    /// item's parent instance of MainMenu. Set during MenuElement creation
    /// </summary>
    internal MainMenu parent;
    
    /// <summary>
    /// item's id
    /// </summary>
    internal string id;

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
    /// Sets menu item's enabled flag
    /// </summary>
    /// <param name="value">is item enabled or not</param>
    public void SetEnableFlag(bool value) {
      try {
        this.Enabled = value;
      } catch (Exception exception) {
 	      UnhandledErrorHandler.HandleException(exception);
        throw;
      }
    }    
    #endregion 

    #region Constructors
    /// <summary>
    /// Constructor of <c>Aras.Client.Controls.MenuElement</c> class.    
    /// </summary>
    /// <param name="parent">MainMenu instance. Set during MenuElement creation.</param>
    /// <param name="parentMenu">parent element</param>
    /// <param name="id">item id</param>  
    /// <param name="name">item's label name</param>
    /// <param name="isEnabled">is item enabled</param>
    internal MenuElement(MainMenu parent, IMenuElement parentMenu, string id, string name, bool isEnabled) : base(name) {
      Enabled = isEnabled;
      this.parent = parent;
      this.parentMenu = parentMenu;
      this.id = id;

      // A label of "-" marks a separator-style element. Such an element is not registered by id
      // but still forwards clicks. A null name is compared as unequal and so is registered.
      if (name != "-") {
          parent.allObjects[id] = this;
          parent.items[id] = this;
      }
      // Clicks go straight to the manager's actionPerformed, with this element as sender.
      this.Click += new EventHandler(parent.actionPerformed);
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
    /// Sets elements label
    /// </summary>
    /// <param name="label">string value of the label</param>
    public void SetLabel(string label) {
        try {
            Text = label;
            // Toggling Checked twice leaves its value unchanged. The two assignments only push the
            // item through its checked-state change handling after the new Text is set.
            Checked = !Checked;
            Checked = !Checked;
        } catch (Exception exception) {
 	      UnhandledErrorHandler.HandleException(exception);
        throw;
      }
    }
    #endregion 

  }
}
