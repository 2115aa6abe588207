namespace Aras.Client.Controls {
  /// <summary>
  /// Converts menu elements to their COM visible base interface.
  /// </summary>
  internal abstract class MenuItemHelper {
    /// <summary>
    /// Returns the given element as IMenuElementBaseComIncoming if it is one of the known menu element classes.
    /// </summary>
    /// <param name="menuElement">element to convert</param>
    /// <returns>converted element or null</returns>
    internal static IMenuElementBaseComIncoming ConvertToBaseComIncoming(IMenuElement menuElement) {
      // A null input yields null. The concrete types are tried in a fixed order, and any other
      // IMenuElement implementation also yields null, so callers must allow for null.
      if (menuElement == null) {
        return null;
      }

      MenuElement element = menuElement as MenuElement;
      if (element != null) {
        return element;
      }

      Menu menu = menuElement as Menu;
      if (menu != null) {
        return menu;
      }

      MenuBar menuBar = menuElement as MenuBar;
      if (menuBar != null) {
        return menuBar;
      }

      MenuBarElement menuBarElement = menuElement as MenuBarElement;
      if (menuBarElement != null) {
        return menuBarElement;
      }

      MenuCheckElement checkElement = menuElement as MenuCheckElement;
      if (checkElement != null) {
        return checkElement;
      }

      MenuSeparator separator = menuElement as MenuSeparator;
      if (separator != null) {
        return separator;
      }

      return null;
    }

    /// <summary>
    /// The protected constructor keeps this static-only helper from being created outside derived
    /// classes.
    /// </summary>
    protected MenuItemHelper() {
    }
  }
}
