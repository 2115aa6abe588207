/*
 * Keeps one node of a drawn tree whose parent, child and sibling links are held directly on each
 * node, and does that node's sizing, placement, drawing, hit-testing and editing. Sizing runs in
 * two steps: RecalculateSize measures the node's own text and image box, then GetSize adds up the
 * visible open subtree into maxWidth and maxHeight. Paint reads those extents to place each node
 * from its parent and its previous visible sibling, so the parent-first walk in PaintAll must
 * reach a node only after both are placed. Layout, spacing, scroll offset, selection, editing and
 * prune state live on the owning Structure and are shared by all nodes. Most public methods report
 * any exception to the shared handler and then rethrow it.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using System.Runtime.InteropServices;
using System.Xml;

namespace Aras.Client.Controls
{
  /// <summary>
  /// With ClassInterfaceType.None, COM clients reach the object only through
  /// IStructureItemComIncoming. The explicit GetItem, AddNextItem and AddChildItem methods below
  /// return that interface for them.
  /// </summary>
  [ComVisible(true)]
  [Guid("B5F9689D-9AF8-4620-AB65-00E76E965609")]
  [ClassInterface(ClassInterfaceType.None)]
  public class StructureItem : IStructureItemComIncoming
  {
    /// <summary>
    /// The owning control. It supplies the layout code, spacing properties, scroll position,
    /// selection and edit state, and the prune list. The constructor rejects null, so later code
    /// reads it without checks.
    /// </summary>
    internal Structure structure;
    /// <summary>
    /// Sibling list links. The first child has null i_prev and the last child has null i_next;
    /// Sort, Remove and the add methods keep both ends consistent.
    /// </summary>
    internal StructureItem i_prev;
    internal StructureItem i_next;
    internal StructureItem i_parent;
    /// <summary>
    /// i_child is the first child and i_last_child is the last. Appends go through i_last_child, so
    /// every splice has to keep it current.
    /// </summary>
    internal StructureItem i_child;
    internal StructureItem i_last_child;

    /// <summary>
    /// Depth in the tree. SetLevel sets it to the parent's level plus one, or 0 when there is no
    /// parent, so a parent must get its level first.
    /// </summary>
    internal int     level;
    /// <summary>
    /// drawLine builds its pen from this link's colour.
    /// </summary>
    internal Link link;        // to parent
    internal string label;
    internal string id;
    internal Image image;

    /// <summary>
    /// The hit and cull box in unscrolled document coordinates. It is the item's own size plus room
    /// for two expander boxes and their indents, added along the axis the children extend from.
    /// </summary>
    internal Rectangle clientRectangle;
    /// <summary>
    /// Expander hit boxes. They are refreshed only when GetChildPlusPoint or GetParentPlusPoint
    /// runs, so hit tests match the most recent drawing.
    /// </summary>
    private Rectangle childPlusPointRectangle;
    private Rectangle parentPlusPointRectangle;

    internal int     textWidth;
    internal int     textHeight;
    internal int     imageWidth;
    internal int     imageHeight;

    /// <summary>
    /// The extent of the item together with its open, visible subtree, as computed by GetSize.
    /// Paint reads these to spread siblings apart and to align items within their subtrees.
    /// </summary>
    internal int     maxWidth;
    internal int     maxHeight;

    internal ItemProperties properties;

    internal bool    selected;
    internal bool    opened;
    /// <summary>
    /// True while the item is listed in structure.prunes. Paint leaves a pruned item's location as
    /// it is and drawLink draws no line to it.
    /// </summary>
    internal bool    pruned;
    internal bool    edit_label;

    internal bool     enabled = true;
    internal bool     visible = true;
    /// <summary>
    /// GetItem matches ids against this value as well as against id.
    /// </summary>
    internal string uniqueId = "";
    
    /// <summary>
    /// Top-left corner of the item's own box in unscrolled coordinates. The drawing methods add the
    /// scroll offset when they paint.
    /// </summary>
    internal Point   location = Point.Empty;
    /// <summary>
    /// Size of the item's own text and image box only; the subtree extent is kept in maxWidth and
    /// maxHeight.
    /// </summary>
    internal Size  size = new Size(0, 0);

    private Point    parentLinkPoint = Point.Empty;
    private Point    childLinkPoint = Point.Empty;
    /// <summary>
    /// DrawLabel uses only the height of this font, to shift the text up from its baseline point.
    /// </summary>
    private static Font font
    {
      get
      {
        return new Font("Microsoft Sans Serif", 8.25f, FontStyle.Regular, GraphicsUnit.Point, (byte)0);
      }
    }
    /// <summary>
    /// Free string storage for callers. InitItem stores "itemTypeName" here and AddStub stores
    /// "stubID".
    /// </summary>
    internal Dictionary<string, string> userdata = new Dictionary<string, string>(3);
    /// <summary>
    /// Starts true so the first Paint measures the item. RecalculateSize clears it.
    /// </summary>
    internal bool need_recalculateSize = true;
    
    /// <summary>
    /// Suffix for the stub ids that AddStub creates on this item; it goes up by one for each stub.
    /// </summary>
    private int counter = 0;
    private Pen pen = Pens.Black;

    /// <summary>
    /// The Point-to-Size-to-Point round trip keeps the same X and Y.
    /// </summary>
    internal void SetLocation(Point value)
    {
      location = new Point(new System.Drawing.Size(value));
    }
    
    /// <summary>
    /// NoPrefix draws an ampersand in a label as a literal character rather than as a mnemonic
    /// underline. Measuring and drawing use the same flags, so the measured width matches the drawn
    /// text.
    /// </summary>
    private TextFormatFlags _DefaultTextFormat = TextFormatFlags.NoPrefix;

    /// <summary>
    /// The WinForms AutoScrollPosition is zero or negative once the control is scrolled. Adding it
    /// turns document coordinates into client coordinates.
    /// </summary>
    private int StructureAutoScrollX { get { return this.structure.AutoScrollPosition.X; } }
    private int StructureAutoScrollY { get { return this.structure.AutoScrollPosition.Y; } }

    /// <summary>
    /// Returns the top-left of the prune box. In horizontal layouts the box is centred horizontally
    /// on the top-centre link point; in vertical layouts the two X shifts cancel and Y moves up by
    /// half the box width. Example, vertical layout with plus_width 10 and link point (100,50): the
    /// box covers 100..110 by 45..55.
    /// </summary>
    internal Point GetParentPlusPoint()
    {
      Point p = this.parentLinkPoint;
      if (this.structure.layout >= Structure.LAYOUT_VTOP)
      {
        p.X += structure.properties.plus_width/2;
        p.Y -= this.structure.properties.plus_width / 2;
      }
      p.X -= this.structure.properties.plus_width / 2;
      parentPlusPointRectangle = new Rectangle(p.X, p.Y, this.structure.properties.plus_width, this.structure.properties.plus_width);
      return p;
    }

    /// <summary>
    /// Returns the top-left of the expander box. Horizontal layouts put it just above the
    /// bottom-centre child link point. Vertical layouts put it at the right end of the client
    /// rectangle, centred on the item's mid-height. Example: location (0,0), size 100x40,
    /// plus_width 10, plus_indent 2 gives (119,25), which becomes (114,15) after the shifts.
    /// </summary>
    internal Point GetChildPlusPoint()
    {
      Point p = this.structure.layout < Structure.LAYOUT_VTOP ? childLinkPoint :
        new Point(this.location.X + this.structure.properties.plus_width * 3 / 2 + this.size.Width + this.structure.properties.plus_indent * 2,
          this.location.Y + this.size.Height / 2 + this.structure.properties.plus_width / 2);
      p.X -= this.structure.properties.plus_width / 2;
      p.Y -= this.structure.properties.plus_width;
      childPlusPointRectangle = new Rectangle(p.X, p.Y, this.structure.properties.plus_width, this.structure.properties.plus_width);
      return p;
    }

    /// <summary>
    /// Recursive: each visible child of an open item returns its own extent first. The flag is
    /// saved and restored so that this measuring pass leaves need_recalculateSize as it was for
    /// Paint's own check.
    /// </summary>
    internal Size GetSize()
    {
      bool change_need_recalculateSize = need_recalculateSize;
      if (this.structure.recalculateSize)
      {
        RecalculateSize();
      }
      need_recalculateSize = change_need_recalculateSize;
      Size childrenSize = new Size(0, 0);
      // Closed items skip the loop, so they count only their own box plus the expander area.
      // Hidden children are skipped entirely.
      for (StructureItem item = GetFirstVisibleChildItem(); opened && item != null; item = item.GetNextVisibleItem())
      {
        Size itemSize = item.GetSize();
        if (this.structure.layout < Structure.LAYOUT_VTOP)
        {
          // Horizontal layouts put children side by side: widths add up with an hindent gap
          // between them, and the height is the tallest child.
          childrenSize.Width += itemSize.Width + this.structure.properties.hindent;
          childrenSize.Height = Math.Max(childrenSize.Height, itemSize.Height);
        }
        else
        {
          // Vertical layouts stack children: heights add up with vvindent each, and the width is
          // the widest child.
          childrenSize.Width = Math.Max(childrenSize.Width, itemSize.Width);
          childrenSize.Height += itemSize.Height + this.structure.properties.vvindent;
        }
      }

      // Space for two expander boxes and their indents. Example: plus_width 10 and plus_indent 2
      // give 24.
      int plus_size = this.structure.properties.plus_width * 2 + this.structure.properties.plus_indent * 2;
      if (this.structure.layout < Structure.LAYOUT_VTOP)
      {
        // Removes the trailing gap. Example: children 50 and 70 wide with hindent 10 sum to 60 +
        // 80 = 140, minus 10 gives 130.
        if (childrenSize.Width > 0) childrenSize.Width -= this.structure.properties.hindent;
        this.maxWidth = Math.Max(childrenSize.Width, this.size.Width);
        if (childrenSize.Height > 0) childrenSize.Height += this.structure.properties.vindent / 2;
        this.maxHeight = this.size.Height + plus_size + childrenSize.Height;
      }
      else
      {
        if (childrenSize.Width > 0) childrenSize.Width += this.structure.properties.vhindent / 2;

        // Centred vertical layouts put the children to the right of the item, so widths add up;
        // the trailing vvindent is taken off the height.
        if (structure.layout == Structure.LAYOUT_VCENTER || structure.layout == Structure.LAYOUT_VACENTER)
        {
          this.maxWidth = this.size.Width + plus_size + childrenSize.Width;
          this.maxHeight = Math.Max(this.size.Height, childrenSize.Height - structure.properties.vvindent);
        }
        else
        {
          // The other vertical layouts put children beside a line at half the image width, so the
          // subtree width starts from there. Their heights add up below or above the item.
          this.maxWidth = Math.Max(this.size.Width + plus_size, this.imageWidth / 2 + plus_size + childrenSize.Width);
          this.maxHeight = this.size.Height + childrenSize.Height;
        }
      }

      childrenSize.Width = this.maxWidth;
      childrenSize.Height = this.maxHeight;
      return childrenSize;
    }

    /// <summary>
    /// Behaves the same as SetImageSRC.
    /// </summary>
    public void SetImageID(string value)
    {
      try
      {
        SetImageSRC(value);
      }
      catch(Exception ex)
      {
        Aras.Diagnostics.UnhandledErrorHandler.HandleException(ex);
        throw;
      }
    }

    public void SetImageSRC(string value)
    {
      try
      {
        // A null source leaves the current image in place. The new image's size is picked up at
        // the next RecalculateSize.
        if (value == null) return;

        image = this.structure.GetImage(value);
      }
      catch(Exception ex)
      {
        Aras.Diagnostics.UnhandledErrorHandler.HandleException(ex);
        throw;
      }
    }

    internal void SetEdit(bool value)
    {
      this.edit_label = value;
    }

    /// <summary>
    /// Stores the new text and repaints the control straight away.
    /// </summary>
    public void SetLabel(string value)
    {
      try
      {
        this.label = value;
        structure.Refresh();
      }
      catch(Exception ex)
      {
        Aras.Diagnostics.UnhandledErrorHandler.HandleException(ex);
        throw;
      }
    }

    public string GetLabel()
    {
      try
      {
        return label;
      }
      catch(Exception ex)
      {
        Aras.Diagnostics.UnhandledErrorHandler.HandleException(ex);
        throw;
      }
    }

    /// <summary>
    /// Returns the depth as a string for COM callers.
    /// </summary>
    public string GetLevel()
    {
      try
      {
        return level.ToString();
      }
      catch (Exception ex)
      {
        Aras.Diagnostics.UnhandledErrorHandler.HandleException(ex);
        throw;
      }
    }

    /// <summary>
    /// Sorts only the direct children, by label, and then rebuilds their sibling links in the new
    /// order. Grandchildren keep their own order.
    /// </summary>
    public void Sort(SortType sortType)
    {
      var children = new List<StructureItem>();

      for (var child = i_child; child != null; child = child.i_next)
      {
        children.Add(child);
      }
      
      // Ascending order comes from string.CompareTo on the labels; Descending reverses that list.
      // List.Sort is not stable, so children with equal labels may swap places.
      children.Sort(new StructureItemComparer());
      switch (sortType)
      {
        case SortType.Descending:
          children.Reverse();
          break;
        case SortType.Ascending:
          break;
      }

      // Relinks every child to its list neighbours. The first child and the last child get null at
      // their outer ends.
      for (int i = 0; i < children.Count; i++)
      {
        var child = children[i];

        if (i == 0)
        {
          child.i_prev = null;  
        }
        else
        {
          var prev = children[i - 1];
          child.i_prev = prev;
        }

        if (i == children.Count - 1)
        {
          child.i_next = null;
        }
        else
        {
          var next = children[i + 1];
          child.i_next = next;
        }
      }

      // With no children, the parent's first-child and last-child links stay as they were.
      if (children.Count != 0)
      {
        this.i_child = children[0];
        this.i_last_child = children[children.Count - 1];
      }

      // Forces the next paint to place the children again in their new order.
      structure.recalculateSize = true;
      structure.Refresh();
    }

    /// <summary>
    /// Fills the item from an Item element. Each property is read from an attribute first and then
    /// from a child element. The item counts as disabled only when "enabled" is exactly "0"; a
    /// missing value leaves it enabled.
    /// </summary>
    internal void InitItem(XmlElement itemElem)
    {
      this.id = GetItemProperty(itemElem, "id");

      this.label = GetItemProperty(itemElem, "keyed_name");

      string isEnabled = GetItemProperty(itemElem, "enabled");
      this.enabled = (isEnabled != "0");
      TextColor = GetItemProperty(itemElem, "textColor");

      string iconUrl = GetItemProperty(itemElem, "icon");

      // Without an icon value, the text of an open_icon child element is used. When neither
      // exists, the item keeps no image and is drawn as an empty frame.
      if (string.IsNullOrEmpty(iconUrl))
      {
        XmlNode openIcon = itemElem.SelectSingleNode("open_icon");
        if (openIcon != null) iconUrl = openIcon.InnerText;
      }

      if (!string.IsNullOrEmpty(iconUrl)) this.SetImageSRC(iconUrl);
      // Applies the italic font when the item was loaded as disabled.
      this.SetSpecialPropertiesIfDisabled();

      // GetAttribute returns an empty string when "type" is missing, so the key is always stored.
      this.SetUserdata("itemTypeName", itemElem.GetAttribute("type"));
    }

    /// <summary>
    /// Example: &lt;Item id="A"/&gt; gives "A", and &lt;Item&gt;&lt;id&gt;B&lt;/id&gt;&lt;/Item&gt;
    /// gives "B". An attribute that is present but empty also falls through to the child element.
    /// Returns an empty string for a null element or when neither form exists.
    /// </summary>
    private static string GetItemProperty(XmlElement item, string propName)
    {
      string propValue = string.Empty;

      if (item == null) return propValue;

      propValue = item.GetAttribute(propName);

      if (string.IsNullOrEmpty(propValue))
      {
        XmlNode itemProp = item.SelectSingleNode(propName);
        if (itemProp != null) propValue = itemProp.InnerText;
      }

      return propValue;
    }

    /// <summary>
    /// Changes only the id value; lookups through GetItem see the new value straight away.
    /// </summary>
    public void SetId(string value)
    {
      try
      {
        id = value;
      }
      catch (Exception ex)
      {
        Aras.Diagnostics.UnhandledErrorHandler.HandleException(ex);
        throw;
      }
    }

    private void SetUniqueId(string uniquieId)
    {
      this.uniqueId = uniquieId;
    }

    /// <summary>
    /// The setter ignores empty text and keeps the current colour when the text cannot be parsed.
    /// It writes the backup as well, so that re-enabling the item restores this colour.
    /// </summary>
    private string TextColor
    {
      get
      {
        return properties.textColor.ToString();
      }
      set
      {
        if (string.IsNullOrEmpty(value)) return;

        this.properties.textColor = ItemProperties.Str2Color(value, this.properties.textColor);
        this.properties.textColorBackup = this.properties.textColor;
      }
    }

    /// <summary>
    /// Computes the depth from the parent's stored level.
    /// </summary>
    internal void SetLevel(string level)
    {
      if (i_parent != null)
      {
        this.level = i_parent.level + 1;
      }
      else
      {
        this.level = 0;
      }
    }

    /// <summary>
    /// Enabled items get back their backed-up colour and font. Disabled items only switch the
    /// current font to italic; the text colour stays the same.
    /// </summary>
    internal void SetSpecialPropertiesIfDisabled()
    {
      if (this.enabled)
      {
        this.properties.textColor = this.properties.textColorBackup;
        this.properties.font = this.properties.fontBackup;
      }
      else
      {
        if (this.properties.font != null)
        {
          this.properties.font = new Font(this.properties.font, FontStyle.Italic);
        }
      }
    }

    public string GetUniqueId()
    {
      try
      {
        return uniqueId;
      }
      catch (Exception ex)
      {
        Aras.Diagnostics.UnhandledErrorHandler.HandleException(ex);
        throw;
      }
    }

    public string GetId()
    {
      try
      {
        return id;
      }
      catch (Exception ex)
      {
        Aras.Diagnostics.UnhandledErrorHandler.HandleException(ex);
        throw;
      }
    }

    public IStructureItemComIncoming GetParentItem()
    {
      try
      {
        return i_parent;
      }
      catch (Exception ex)
      {
        Aras.Diagnostics.UnhandledErrorHandler.HandleException(ex);
        throw;
      }
    }

    public IStructureItemComIncoming GetChildItem()
    {
      try
      {
        return i_child;
      }
      catch (Exception ex)
      {
        Aras.Diagnostics.UnhandledErrorHandler.HandleException(ex);
        throw;
      }
    }

    public IStructureItemComIncoming GetPrevItem()
    {
      try
      {
        return i_prev;
      }
      catch (Exception ex)
      {
        Aras.Diagnostics.UnhandledErrorHandler.HandleException(ex);
        throw;
      }
    }

    public IStructureItemComIncoming GetNextItem()
    {
      try
      {
        return i_next;
      }
      catch (Exception ex)
      {
        Aras.Diagnostics.UnhandledErrorHandler.HandleException(ex);
        throw;
      }
    }

    /// <summary>
    /// Skips hidden children and returns the first visible one, or null. The two methods below walk
    /// siblings in the same way.
    /// </summary>
    internal StructureItem GetFirstVisibleChildItem()
    {
      StructureItem item = i_child;
      for (; (item != null && !item.visible);
        item = item.i_next)
        ;
      return item;
    }

    internal StructureItem GetPrevVisibleItem()
    {
      StructureItem item = i_prev;
      for (; (item != null && !item.visible);
        item = item.i_prev)
        ;
      return item;
    }

    internal StructureItem GetNextVisibleItem()
    {
      StructureItem item = i_next;
      for (; (item != null && !item.visible);
        item = item.i_next)
        ;
      return item;
    }

    /// <summary>
    /// Serialises this item and every sibling after it, each with its children nested inside, into
    /// a string of item elements. Labels are escaped with SecurityElement.Escape. Hidden and
    /// collapsed items are included, and ids are not. Example: item A with child B gives &lt;item
    /// label="A" enabled="1"&gt; containing &lt;item label="B" enabled="1" /&gt;.
    /// </summary>
    public string GetXML()
    {
      try
      {
        string xml = "";
        for (StructureItem item = this; item != null; item = item.i_next)
        {
          string label = "label=\"" + System.Security.SecurityElement.Escape(item.label) + "\" enabled=\"" + (item.enabled ? "1" : "0") + "\"";
          xml += "\n<item " + label;
          if (item.i_child != null)
          {
            xml += ">"+item.i_child.GetXML()+"\n</item>";
          }
          else
          {
            xml += " />";
          }
        }
        return xml;
      }
      catch (Exception ex)
      {
        Aras.Diagnostics.UnhandledErrorHandler.HandleException(ex);
        throw;
      }
    }

    /// <summary>
    /// Disabled items ignore the call. Selecting an item clears the flag on the previously selected
    /// item. Passing false clears only this item's flag and does not touch selected_item. Either
    /// way the control is asked to scroll to the selection on the next paint.
    /// </summary>
    public void SetSelected(bool value)
    {
      try
      {
        if (!enabled) return;
        if (value && this.structure.selected_item != null)
          this.structure.selected_item.selected = false;
        this.selected = value;
        if (value)
          this.structure.selected_item = this;

        structure.scroll_to_selected_item = true;

        structure.Invalidate();
      }
      catch(Exception ex)
      {
        Aras.Diagnostics.UnhandledErrorHandler.HandleException(ex);
        throw;
      }
    }

    /// <summary>
    /// Reapplies the disabled or enabled styling before the control is invalidated.
    /// </summary>
    public void SetEnabled(bool isEnabled)
    {
      try
      {
        this.enabled = isEnabled;
        this.SetSpecialPropertiesIfDisabled();
        structure.Invalidate();
      }
      catch(Exception ex)
      {
        Aras.Diagnostics.UnhandledErrorHandler.HandleException(ex);
        throw;
      }
    }

    /// <summary>
    /// Hidden items drop out of GetSize and out of sibling placement, so the whole layout has to be
    /// recomputed.
    /// </summary>
    public void SetVisibility(bool isVisible)
    {
      try
      {
        this.visible = isVisible;
        structure.recalculateSize = true;
        structure.Invalidate();
      }
      catch(Exception ex)
      {
        Aras.Diagnostics.UnhandledErrorHandler.HandleException(ex);
        throw;
      }
    }

    public bool GetSelected()
    {
      try
      {
        return this.selected;
      }
      catch(Exception ex)
      {
        Aras.Diagnostics.UnhandledErrorHandler.HandleException(ex);
        throw;
      }
    }

    public bool GetEnabled()
    {
      try
      {
        return this.enabled;
      }
      catch(Exception ex)
      {
        Aras.Diagnostics.UnhandledErrorHandler.HandleException(ex);
        throw;
      }
    }

    public bool GetVisibility()
    {
      try
      {
        return this.visible;
      }
      catch(Exception ex)
      {
        Aras.Diagnostics.UnhandledErrorHandler.HandleException(ex);
        throw;
      }
    }

    /// <summary>
    /// The link style and item properties come from the structure's defaults; each item gets its
    /// own copy of the default ItemProperties, as its colour and font change alone.
    /// </summary>
    public StructureItem(Structure structure, string label)
    {
      if (structure == null) throw new ArgumentNullException("structure");
      this.structure = structure;
      this.label = label;
      this.link = structure.def_link;
      if (structure.def_itemproperties != null)
        properties = structure.def_itemproperties.Copy();
      else
        properties = new ItemProperties();
    }

    /// <summary>
    /// Builds an item with an empty label.
    /// </summary>
    internal StructureItem(Structure structure) : this(structure, string.Empty)
    {
    }

    /// <summary>
    /// Hidden items are never hit. The point must be in the same unscrolled coordinates as
    /// clientRectangle.
    /// </summary>
    internal bool Contains(ref Point p)
    {
      if (!visible) return false;

      return this.clientRectangle.Contains(p);
    }

    /// <summary>
    /// Only items with children have a live expander box.
    /// </summary>
    internal bool IsOpenPoint(ref Point p)
    {
      return this.i_child != null && childPlusPointRectangle.Contains(p);
    }

    /// <summary>
    /// The root has no prune box.
    /// </summary>
    internal bool IsPrunePoint(ref Point p)
    {
      return this.i_parent != null && parentPlusPointRectangle.Contains(p);
    }

    /// <summary>
    /// Order matters: a hit on the expander toggles open or closed even for a disabled item, and
    /// the method returns before selection. Any other hit on an enabled item selects it, and a hit
    /// on the prune box also toggles pruning. A miss clears the control's selection and returns
    /// false.
    /// </summary>
    internal bool ClickHandler(ref Point p)
    {
      if (Contains(ref p))
      {
        if (IsOpenPoint(ref p))
        {
          if (opened)
          {
            Collapse(false);
          }
          else
          {
            Expand(false);
          }
          return true;
        }

        if (!enabled) return false;

        if (structure.selected_item != null)
          structure.selected_item.selected = false;
        selected = true;
        structure.selected_item = this;

        if (IsPrunePoint(ref p))
        {
          if (pruned)
          {
            structure.prunes.Remove(this);
            pruned = false;
          }
          else
          {
            // Pruning waits for any label edit in progress to be submitted. If the edit is still
            // open afterwards, the item is not pruned.
            bool success = true;

            if (structure.edited_item != null)
            {
              structure.SubmitEdit();
              success = structure.edited_item == null;
            }

            if (success)
            {
              structure.prunes.Add(this);
              pruned = true;
            }
          }
          structure.recalculateSize = true;
        }

        structure.Refresh();

        return true;
      }
      else
      {
        if (structure.selected_item != null)
        {
          structure.selected_item.selected = false;
          structure.selected_item = null;
          structure.Refresh();
        }

        return false;
      }
    }

    private void Paint(Graphics g)
    {
      // Placement runs only during a full recalculation. The root and pruned items keep their
      // current location, and other items are placed from their parent and previous visible
      // sibling, which PaintAll has already painted in this pass.
      if (structure.recalculateSize)
      {
        if (!pruned && i_parent != null)
        {
          StructureItem prev = GetPrevVisibleItem();
          this.location = new System.Drawing.Point(0, 0);
          if (structure.layout < Structure.LAYOUT_VTOP)
          {
            // Horizontal layouts put a child one vindent below its parent's box.
            location.Y = i_parent.location.Y + i_parent.size.Height + structure.properties.vindent;
            if (prev == null)
            {
              switch (structure.layout)
              {
                case Structure.LAYOUT_HLEFT:
                case Structure.LAYOUT_HALEFT:
                  location.X = i_parent.location.X;
                  break;
                case Structure.LAYOUT_HCENTER:
                case Structure.LAYOUT_HACENTER:
                  // Centres the item inside its own subtree under the parent's subtree. Example:
                  // parent maxWidth 200 and width 100 give delta1 50; child maxWidth 80 and width
                  // 60 give delta2 10, so X = parent X - 50 + 10.
                  int delta1 = (i_parent.maxWidth - i_parent.size.Width) / 2;
                  int delta2 = (this.maxWidth - this.size.Width) / 2;
                  location.X = i_parent.location.X - delta1 + delta2;
                  break;
                case Structure.LAYOUT_HRIGHT:
                case Structure.LAYOUT_HARIGHT:
                  var diff1 = (i_parent.maxWidth - i_parent.size.Width);
                  var diff2 = (this.maxWidth - this.size.Width);
                  location.X = i_parent.location.X - diff1 + diff2;
                  break;
              }
            }
            else
            {
              switch (structure.layout)
              {
                case Structure.LAYOUT_HLEFT:
                case Structure.LAYOUT_HALEFT: 
                  // Each following sibling starts one hindent past the previous sibling's subtree.
                  location.X = prev.location.X + prev.maxWidth + structure.properties.hindent;
                  break;
                case Structure.LAYOUT_HCENTER:
                case Structure.LAYOUT_HACENTER:
                  int delta1 = (prev.maxWidth - prev.size.Width) / 2;
                  int delta2 = (this.maxWidth - this.size.Width) / 2;
                  location.X = prev.location.X - delta1 + delta2 + prev.maxWidth + structure.properties.hindent;
                  break;
                case Structure.LAYOUT_HRIGHT:
                case Structure.LAYOUT_HARIGHT:
                  var diff = (this.maxWidth - this.size.Width);
                  location.X = prev.location.X + diff + prev.size.Width + structure.properties.hindent;
                  break;
              }
            }
          }
          else
          {
            // Vertical layouts indent children from the middle of the parent's image. Centred
            // layouts replace this X with a position to the right of the parent's box.
            location.X = i_parent.location.X + structure.properties.vhindent + i_parent.imageWidth / 2;
            if (prev == null)
            {
              switch (structure.layout)
              {
                case Structure.LAYOUT_VTOP:
                case Structure.LAYOUT_VATOP:
                  location.Y = i_parent.location.Y + i_parent.size.Height + structure.properties.vvindent;
                  break;
                case Structure.LAYOUT_VCENTER:
                case Structure.LAYOUT_VACENTER:
                  location.X = i_parent.location.X + i_parent.size.Width + structure.properties.vhindent;
                  // Puts the item at the middle of its own subtree, starting from the top of the
                  // parent's subtree.
                  location.Y = i_parent.location.Y - (i_parent.maxHeight - i_parent.size.Height) / 2 + (this.maxHeight - this.size.Height) / 2;
                  break;
                case Structure.LAYOUT_VBOTTOM:
                case Structure.LAYOUT_VABOTTOM:
                  // Bottom layouts put the item at the bottom of its subtree, starting from the
                  // top of the parent's subtree.
                  location.Y = i_parent.location.Y + i_parent.size.Height - i_parent.maxHeight + this.maxHeight - this.size.Height;
                  break;
              }
            }
            else
            {
              switch (structure.layout)
              {
                case Structure.LAYOUT_VTOP:
                case Structure.LAYOUT_VATOP:
                  location.Y = prev.location.Y + prev.maxHeight + structure.properties.vvindent;
                  break;
                case Structure.LAYOUT_VCENTER:
                case Structure.LAYOUT_VACENTER:
                  location.X = i_parent.location.X + i_parent.size.Width + structure.properties.vhindent;
                  location.Y = prev.location.Y + (prev.maxHeight + prev.size.Height) / 2 + (this.maxHeight - this.size.Height)/2 + structure.properties.vvindent;
                  break;
                case Structure.LAYOUT_VBOTTOM:
                case Structure.LAYOUT_VABOTTOM:
                  location.Y = prev.location.Y + prev.size.Height + structure.properties.vvindent + this.maxHeight - this.size.Height;
                  break;
              }
            }
          }
        }

        // Runs for every item during recalculation, the root included. Links and expanders then
        // use the new location.
        UpdateItemLocation();
        if(need_recalculateSize)
        {
          RecalculateSize();
        }
      }

      //  Draw tree links
      drawLink(g);

      // Culling margin: the item is drawn when its box is within one control height above or below
      // the view, and within the next visible sibling's width, or the control's width, to the left
      // or right. Links are drawn before this check.
      StructureItem nextItem = GetNextVisibleItem();
      int nextWidth = structure.Width;
      if (nextItem != null)
        nextWidth = nextItem.clientRectangle.Width;
      if (visible && clientRectangle.Bottom <= structure.Height - StructureAutoScrollY + structure.Height &&
        clientRectangle.Right <= structure.Width - StructureAutoScrollX + nextWidth &&
        clientRectangle.Top >= -StructureAutoScrollY - structure.Height &&
        clientRectangle.Left >= -StructureAutoScrollX - nextWidth)
      {
        DrawParentPlus(g);
        DrawLabel(g);
        DrawImg(g);
        DrawChildPlus(g);
      }
    }

    /// <summary>
    /// The client rectangle comes first, then the two link points that drawLink and the expander
    /// boxes read.
    /// </summary>
    private void UpdateItemLocation()
    {
      UpdateClientRectangle();
      CalculateParentLinkPoint();
      CalculateChildLinkPoint();
    }

    private void UpdateClientRectangle()
    {
      if (structure.layout < Structure.LAYOUT_VTOP)
      {
        // Horizontal layouts add the expander space below the box. Example: size 100x40 with
        // plus_width 10 and plus_indent 2 gives 100x64.
        clientRectangle = new Rectangle(
          this.location.X,
          this.location.Y,
          this.size.Width,
          this.size.Height+structure.properties.plus_width*2+
            structure.properties.plus_indent*2);
      }
      else
      {
        clientRectangle = new Rectangle(
          this.location.X,
          this.location.Y,
          this.size.Width+structure.properties.plus_width*2+
            structure.properties.plus_indent*2,
          this.size.Height);
      }
    }

    /// <summary>
    /// Top-centre in horizontal layouts, left-middle in vertical layouts.
    /// </summary>
    private void CalculateParentLinkPoint()
    {
      if (structure.layout < Structure.LAYOUT_VTOP)
        parentLinkPoint = new Point(
          this.location.X+this.size.Width/2,
          this.location.Y);
      else
        parentLinkPoint = new Point(
          this.location.X,
          this.location.Y+this.size.Height/2);
    }

    /// <summary>
    /// Where lines to the children start: the bottom-centre of the client rectangle in horizontal
    /// layouts, under the image centre for top-aligned layouts, and the right-middle for centred
    /// layouts. Bottom-aligned layouts use the item's top edge, because their children sit above
    /// it.
    /// </summary>
    private Point CalculateChildLinkPoint()
    {
      if (structure.layout < Structure.LAYOUT_VTOP)
      {
        this.childLinkPoint = new Point(
          this.location.X + this.size.Width / 2, 
          this.location.Y + this.size.Height + structure.properties.plus_width * 2 + structure.properties.plus_indent * 2);
      }
      else if (structure.layout == Structure.LAYOUT_VTOP || structure.layout == Structure.LAYOUT_VATOP)
      {
        this.childLinkPoint = new Point(
          this.location.X + structure.properties.plus_width + imageWidth / 2, 
          this.location.Y + this.size.Height);
      }
      else if (structure.layout == Structure.LAYOUT_VCENTER || structure.layout == Structure.LAYOUT_VACENTER)
      {
        this.childLinkPoint = new Point(
          this.location.X + structure.properties.plus_width * 2 + structure.properties.plus_indent * 2 + this.size.Width, 
          this.location.Y + this.size.Height / 2);
      }
      else if (structure.layout == Structure.LAYOUT_VBOTTOM || structure.layout == Structure.LAYOUT_VABOTTOM)
      {
        this.childLinkPoint = new Point(
          this.location.X + structure.properties.plus_width + imageWidth / 2, 
          this.location.Y);
      }

      return childLinkPoint;
    }

    private void RecalculateSize()
    {
      if (properties.font != null)
      {
        // Measures with the same flags that drawing uses; the height is the font's line spacing.
        SizeF textSize = TextRenderer.MeasureText(label, properties.font, new Size(), _DefaultTextFormat);
        textWidth = ((label == null) ? 0 : (int)textSize.Width);
        textHeight = (int)properties.font.GetHeight();
      }
      else
      {
        // Without a font, the width is estimated from default character metrics. Example: "abcd"
        // with defCharWidth 7 gives 28.
        textWidth = ((label == null) ? 0 : label.Length * structure.properties.defCharWidth);
        textHeight = structure.properties.defCharHeight;
      }

      // A missing image is sized as 44x40, the same size as the empty frame DrawImg draws in its
      // place.
      imageWidth = 44;
      imageHeight = 40;
      if (image != null)
      {
        int w = image.Width;
        if (w > -1) imageWidth = w;
        w = image.Height;
        if (w > -1) imageHeight = w;
      }

      // Horizontal layouts stack text over image; vertical layouts put them side by side.
      if (structure.layout < Structure.LAYOUT_VTOP)
      {
        this.size.Width = Math.Max(textWidth, imageWidth);
        this.size.Height = textHeight + imageHeight + structure.properties.text_vindent;
      }
      else
      {
        this.size.Width = textWidth + imageWidth + structure.properties.text_hindent;
        this.size.Height = Math.Max(textHeight, imageHeight);
      }

      UpdateClientRectangle();
      need_recalculateSize = false;
    }

    /// <summary>
    /// No line is drawn for the root, for pruned items or for hidden items. The culling margin is
    /// ten times the control size, so lines to items well off-screen still get drawn.
    /// </summary>
    internal void drawLink(Graphics g)
    {
      if (i_parent == null || pruned || !visible) return;

      const int thresholdMultiplier = 10; // to draw, when link is "a little" out of window.
      if (clientRectangle.Bottom <= structure.Height * thresholdMultiplier - StructureAutoScrollY &&
        clientRectangle.Right <= structure.Width * thresholdMultiplier - StructureAutoScrollX &&
        clientRectangle.Top >= -StructureAutoScrollY - structure.Height * thresholdMultiplier &&
        clientRectangle.Left >= -StructureAutoScrollX - structure.Height * thresholdMultiplier)
      {
        Point point1 = i_parent.childLinkPoint;
        Point point2 = parentLinkPoint;
        // Moves the start one pixel toward the child side of the parent.
        if (structure.layout < Structure.LAYOUT_VTOP || structure.layout == Structure.LAYOUT_VTOP || structure.layout == Structure.LAYOUT_VATOP)
        {
          point1.Y += 1; // To avoid gap between points because of zooming.
        }
        else if (structure.layout == Structure.LAYOUT_VBOTTOM || structure.layout == Structure.LAYOUT_VABOTTOM)
        {
           point1.Y -= 1;
        }
        else if (structure.layout == Structure.LAYOUT_VCENTER || structure.layout == Structure.LAYOUT_VACENTER)
        {
          point1.X += 1;
        }

        point1 = new Point(point1.X + StructureAutoScrollX, point1.Y + StructureAutoScrollY);
        point2 = new Point(point2.X + StructureAutoScrollX, point2.Y + StructureAutoScrollY);

        drawLine(g, point1, point2);
      }
    }

    /// <summary>
    /// Elbowed layouts draw right-angled connectors: HA* layouts bend at the midpoint height, VATOP
    /// and VABOTTOM make an L, and VACENTER bends at the midpoint X. All other layouts draw a
    /// straight line.
    /// </summary>
    private void drawLine(Graphics g, Point p0, Point p1)
    {
      Pen drawing_pen = new Pen(link.color);

      if (structure.layout == Structure.LAYOUT_HALEFT || structure.layout == Structure.LAYOUT_HACENTER || structure.layout == Structure.LAYOUT_HARIGHT)
      {
        int mid = (p0.Y + p1.Y) / 2;
        g.DrawLine(drawing_pen, p0.X, p0.Y, p0.X, mid);
        g.DrawLine(drawing_pen, p0.X, mid, p1.X, mid);
        g.DrawLine(drawing_pen, p1.X, mid, p1.X, p1.Y);
      }
      else if (structure.layout == Structure.LAYOUT_VATOP || structure.layout == Structure.LAYOUT_VABOTTOM)
      {
        g.DrawLine(drawing_pen, p0.X, p0.Y, p0.X, p1.Y);
        g.DrawLine(drawing_pen, p0.X, p1.Y, p1.X, p1.Y);
      }
      else if (structure.layout == Structure.LAYOUT_VACENTER)
      {
        int mid = (p0.X + p1.X) / 2;
        g.DrawLine(drawing_pen, p0.X, p0.Y, mid, p0.Y);
        g.DrawLine(drawing_pen, mid, p0.Y, mid, p1.Y);
        g.DrawLine(drawing_pen, mid, p1.Y, p1.X, p1.Y);
      }
      else
      {
        g.DrawLine(drawing_pen, p0.X, p0.Y, p1.X, p1.Y);
      }
      drawing_pen.Dispose();
    }

    /// <summary>
    /// Shows a plus while the item is pruned and a minus otherwise.
    /// </summary>
    private void DrawParentPlus(Graphics g)
    {
      if (i_parent == null) return;

      Point p = GetParentPlusPoint();
      p = new Point(p.X + StructureAutoScrollX, p.Y + StructureAutoScrollY);

      DrawPlus(g, ref p, pruned);
    }

    /// <summary>
    /// Shows a plus while the item is closed and a minus while it is open.
    /// </summary>
    private void DrawChildPlus(Graphics g)
    {
      if (i_child == null) return;

      Point p = GetChildPlusPoint();
      p = new Point(p.X + StructureAutoScrollX, p.Y + StructureAutoScrollY);

      DrawPlus(g, ref p, !opened);
    }

    /// <summary>
    /// Draws a square of plus_width with a horizontal bar inset by 2 pixels. The vertical bar is
    /// added only for the plus state.
    /// </summary>
    private void DrawPlus(Graphics g, ref Point p, bool plus)
    {
      using (pen = new Pen(structure.properties.plus_bordercolor))
      {
        //  Border
        g.DrawRectangle(pen, p.X, p.Y, structure.properties.plus_width, structure.properties.plus_width);
        //  Minus
        g.DrawLine(pen, p.X + 2, p.Y + structure.properties.plus_width / 2, p.X + structure.properties.plus_width - 2, p.Y + structure.properties.plus_width / 2);
        if (plus)
        {    //  Plus
          g.DrawLine(pen, p.X + structure.properties.plus_width / 2, p.Y + 2, p.X + structure.properties.plus_width / 2, p.Y + structure.properties.plus_width - 2);
        }
      }
    }

    /// <summary>
    /// The computed point is the left end of the text's bottom edge. EditLabel uses the same
    /// calculation, so the text box lands over the drawn label.
    /// </summary>
    private void DrawLabel(Graphics g)
    {
      if (label == null) return;

      Point point = new System.Drawing.Point(new System.Drawing.Size(location));

      if (structure.layout < Structure.LAYOUT_VTOP)
      {
        point = parentLinkPoint;
        point.X -= textWidth / 2;
        point.Y += structure.properties.plus_width + structure.properties.plus_indent + textHeight;
      }
      else
      {
        point.X += structure.properties.plus_width + structure.properties.plus_indent + imageWidth + structure.properties.text_hindent;
        point.Y += (size.Height + textHeight) / 2;
      }

      point = new Point(point.X + StructureAutoScrollX, point.Y + StructureAutoScrollY);

      Color textColorToUse;
      if (selected)
      {
        // The selection background covers the measured text height above the bottom edge, widened
        // by one pixel on each side.
        using (SolidBrush brush = new SolidBrush(properties.selBgColor))
        {
          g.FillRectangle(brush, point.X - 1, point.Y - textHeight, textWidth + 2, textHeight);
          textColorToUse = properties.selTextColor;
        }
      }
      else
      {
        textColorToUse = properties.textColor;
      }

      TextRenderer.DrawText(g, label, properties.font,
        new Point(point.X, point.Y - 2 - (int)font.GetHeight()), textColorToUse, _DefaultTextFormat);
    }

    internal void DrawImg(Graphics g)
    {
      //  Show image, if it is not null
      if (image != null)
      {
        Point point = new Point(new System.Drawing.Size(location));
        if (structure.layout < Structure.LAYOUT_VTOP)
        {
          // Horizontal layouts centre the image under the text; vertical layouts put it after the
          // prune box, centred vertically. The image is drawn at its natural size.
          point.X += (size.Width - imageWidth) / 2;
          point.Y += structure.properties.plus_width + structure.properties.plus_indent + textHeight + structure.properties.text_vindent;
        }
        else
        {
          point.X += structure.properties.plus_width + structure.properties.plus_indent;
          point.Y += (size.Height - imageHeight) / 2;
        }

        point = new Point(point.X + StructureAutoScrollX, point.Y + StructureAutoScrollY);

        g.DrawImage(image, point.X, point.Y);
        if (selected)
        {
          using (Pen p = new Pen(properties.selBgColor))
          {
            g.DrawRectangle(p, point.X, point.Y, imageWidth, imageHeight);
          }
        }
      }
      else
      {
        //  Draw empty rect image is empty
        Point point = new Point(new System.Drawing.Size(location));
        if (structure.layout < Structure.LAYOUT_VTOP)
        {
          point.Y += structure.properties.plus_width + structure.properties.plus_indent + textHeight + structure.properties.text_vindent;
        }
        else
        {
          point.X += structure.properties.plus_width + structure.properties.plus_indent;
          point.Y += (size.Height - imageHeight) / 2;
        }

        point = new Point(point.X + StructureAutoScrollX, point.Y + StructureAutoScrollY);

        using (Pen p = new Pen(selected ? properties.selBgColor : properties.imgBorderColor))
        {
          // Placeholder frame at the fixed 44x40 size that RecalculateSize assumes for a missing
          // image.
          g.DrawRectangle(p, point.X, point.Y, 44, 40);
        }
      }
    }

    /// <summary>
    /// Preorder walk: each item is placed and drawn before its children. A hidden item hides its
    /// whole subtree, and a closed item skips its children.
    /// </summary>
    internal void PaintAll(Graphics g)
    {
      if (visible)
      {
        // Draw root element
        Paint(g);

        //  Then draw children if opened
        if (opened && visible)
        {
          for (StructureItem item = i_child; item != null; item = item.i_next)
          {
            item.PaintAll(g);
          }
        }
      }
    }

    public void SetUserdata(string key, string value_Renamed)
    {
      try
      {
        // Overwrites any earlier value for the same key.
        userdata[key] = value_Renamed;
      }
      catch(Exception ex)
      {
        Aras.Diagnostics.UnhandledErrorHandler.HandleException(ex);
        throw;
      }
    }

    public string GetUserdata(string key)
    {
      try
      {
        string value_Renamed;
        // Returns null when the key is missing.
        userdata.TryGetValue(key, out value_Renamed);
        return value_Renamed;
      }
      catch(Exception ex)
      {
        Aras.Diagnostics.UnhandledErrorHandler.HandleException(ex);
        throw;
      }
    }

    public void EditLabel()
    {
      try
      {
        // An edit in progress is first written back to its item from the text box, and editing is
        // turned off. Whatever TurnEditOff leaves in edited_item decides the next branch.
        if (structure.edited_item != null)
        {
          structure.edited_item.label = structure.tf.Text;
          this.structure.TurnEditOff();
        }

        edit_label = true;

        if (structure.edited_item != this)
        {
          if (structure.edited_item != null)
          {
            structure.SubmitEdit();
          }

          bool edit = structure.BeginEdit(this);

          // When BeginEdit refuses, the item leaves edit mode and the text box is not shown.
          if (edit)
          {
            structure.edited_item = this;
          }
          else
          {
            edit_label = false;
            return;
          }
        }

        Point point = new Point(new System.Drawing.Size(location));

        if (structure.layout < Structure.LAYOUT_VTOP)
        {
          point = parentLinkPoint;
          point.X -= textWidth / 2;
          point.Y += structure.properties.plus_width + structure.properties.plus_indent + textHeight;
        }
        else
        {
          point.X += structure.properties.plus_width + structure.properties.plus_indent + imageWidth + structure.properties.text_hindent;
          point.Y += (size.Height + textHeight) / 2;
        }

        point.Offset (structure.AutoScrollPosition.X, structure.AutoScrollPosition.Y);

        structure.tf.Text = label;
        // Places the text box over the drawn label, one pixel wider on each side and two pixels
        // taller, then focuses it with all text selected.
        structure.tf.Bounds = new Rectangle(point.X - 1, point.Y - textHeight, textWidth + 2, textHeight + 2);

        if (!structure.tf.Visible)
        {
          structure.tf.Visible = true;
        }
        structure.tf.Focus();
        structure.tf.SelectAll();
      }
      catch(Exception ex)
      {
        Aras.Diagnostics.UnhandledErrorHandler.HandleException(ex);
        throw;
      }
    }

    /// <summary>
    /// Depth-first, preorder search of this item's subtree, including hidden and collapsed items.
    /// Both id and uniqueId are compared case-insensitively, and the first match wins.
    /// </summary>
    public StructureItem GetItem(string id)
    {
      try
      {
        StructureItem item = this;
        if(item.id.Equals(id, StringComparison.OrdinalIgnoreCase) || item.uniqueId.Equals(id, StringComparison.OrdinalIgnoreCase))
          return item;
        item = item.i_child;
        while(item != null)
        {
          StructureItem found = item.GetItem(id);
          if(found != null)
            return found;
          item = item.i_next;
        }
        return null;
      }
      catch(Exception ex)
      {
        Aras.Diagnostics.UnhandledErrorHandler.HandleException(ex);
        throw;
      }
    }

    IStructureItemComIncoming IStructureItemComIncoming.GetItem(string id)
    {
      try
      {
        return GetItem(id);
      }
      catch(Exception ex)
      {
        Aras.Diagnostics.UnhandledErrorHandler.HandleException(ex);
        throw;
      }
    }

    /// <summary>
    /// Inserts a sibling right after this item and repaints.
    /// </summary>
    public StructureItem AddNextItem(string label)
    {
      try
      {
        StructureItem item = AddNextItemWithoutRefresh(label);
        structure.Refresh();

        return item;
      }
      catch(Exception ex)
      {
        Aras.Diagnostics.UnhandledErrorHandler.HandleException(ex);
        throw;
      }
    }

    /// <summary>
    /// Splices the new item between this item and its next sibling. When this item was last, the
    /// parent's last-child link moves to the new item. A sibling of a parentless item also has no
    /// parent.
    /// </summary>
    private StructureItem AddNextItemWithoutRefresh(string label)
    {
      StructureItem new_item = new StructureItem(structure, label);

      new_item.i_parent = this.i_parent;
      new_item.i_prev = this;
      new_item.i_next = this.i_next;
      if (i_next != null)
        i_next.i_prev = new_item;
      else if (i_parent != null)
        i_parent.i_last_child = new_item;
      i_next = new_item;

      return new_item;
    }

    IStructureItemComIncoming IStructureItemComIncoming.AddNextItem(string label)
    {
      try
      {
        return AddNextItem(label);
      }
      catch(Exception ex)
      {
        Aras.Diagnostics.UnhandledErrorHandler.HandleException(ex);
        throw;
      }
    }

    /// <summary>
    /// Appends the new item as the last child and starts a full layout pass.
    /// </summary>
    public StructureItem AddChildItem(string label)
    {
      try
      {
        StructureItem item = AddChildItemWithoutRefresh(label);

        structure.recalculateSize = true;
        structure.Refresh();
        return item; 
      }
      catch(Exception ex)
      {
        Aras.Diagnostics.UnhandledErrorHandler.HandleException(ex);
        throw;
      }
    }

    private StructureItem AddChildItemWithoutRefresh(string label)
    {
      // With existing children, the new item goes after the last child, which also moves
      // i_last_child.
      StructureItem item = i_last_child;
      if (item != null)
      {
        return item.AddNextItemWithoutRefresh(label);
      }
      else
      {
        item = new StructureItem(structure, label);
        item.i_parent = this;
        i_child = item;
        i_last_child = item;
        return item;
      }
    }

    /// <summary>
    /// Appends one child for each relatedItems/Item element, in document order, and fills it from
    /// its element. Children are built depth first. An item not marked loaded="1" gets a
    /// placeholder child so that it shows an expander.
    /// </summary>
    internal void AddChildItemsRecursive(XmlNode parentNode)
    {
      XmlNodeList subItems = parentNode.SelectNodes("relatedItems/Item");
      for (int i = 0; i < subItems.Count; i++)
      {
        XmlElement subItem = (XmlElement)subItems[i];
        StructureItem newItem = this.AddChildItemWithoutRefresh(string.Empty);
        newItem.InitItem(subItem);
        newItem.AddChildItemsRecursive(subItem);

        if (subItem.GetAttribute("loaded") != "1")
        {
          AddStub(newItem);
        }
      }
    }

    private void AddStub(StructureItem item)
    {
      if (item == null) return;
      // The stub is appended after any children already built from the XML.
      var stubItem = item.AddChildItemWithoutRefresh("Loading ...");

      // Example: item id "A" with counter 0 gives "stub_A_0". The item records the id under
      // "stubID" so the placeholder can be found later with GetItem.
      var stubID = "stub_" + item.GetId() + "_" + counter;
      counter++;
      item.SetUserdata("stubID", stubID);

      stubItem.SetId(stubID);
      stubItem.SetImageSRC("../images/Item-large/method.gif");
    }

    public void AddChildItemsFromXML(string childItemsXml)
    {
      try
      {
        XmlDocument child_items_xml = Aras.Net.WindowsAuthenticationHelper.CreateXmlDocument();
        // Malformed XML throws here, before any child is added.
        child_items_xml.LoadXml(childItemsXml);

        AddChildItemsRecursive(child_items_xml.DocumentElement);
        // Opens only this item; it does not open the new children.
        Expand(false);
      }
      catch(Exception ex)
      {
        Aras.Diagnostics.UnhandledErrorHandler.HandleException(ex);
        throw;
      }
    }

    IStructureItemComIncoming IStructureItemComIncoming.AddChildItem(string label)
    {
      try
      {
        return AddChildItem(label);
      }
      catch(Exception ex)
      {
        Aras.Diagnostics.UnhandledErrorHandler.HandleException(ex);
        throw;
      }
    }

    public void UpdateProperties(string bgColor, string selBgColor, string textColor, string selTextColor, string font)
    {
      try
      {
        // Repaints only when Update reports a change.
        if (properties.Update(bgColor, selBgColor, textColor, selTextColor, font))
        {
          this.structure.recalculateSize = true;
          this.structure.Refresh();
        }
      }
      catch(Exception ex)
      {
        Aras.Diagnostics.UnhandledErrorHandler.HandleException(ex);
        throw;
      }
    }

    public void Remove()
    {
      try
      {
        // Removing the root clears the whole control.
        if (this == structure.root)
        {
          structure.Clear();
          return;
        }
        // Drops references held by the control before the item is unlinked.
        if (structure.selected_item == this)
          structure.selected_item = null;
        if (structure.edited_item == this)
          this.structure.TurnEditOff();
        structure.prunes.Remove(this);
        // Unlinking moves the parent's first-child and last-child links and joins the neighbours
        // to each other. The removed item keeps its own links, and its subtree leaves with it.
        if (i_parent != null)
        {
          if (i_parent.i_child == this)
            i_parent.i_child = i_next;
          if (i_parent.i_last_child == this)
            i_parent.i_last_child = i_prev;
        }
        if (i_prev != null)
          i_prev.i_next = i_next;
        if (i_next != null)
          i_next.i_prev = i_prev;

        this.structure.recalculateSize = true;
        structure.Refresh();
      }
      catch(Exception ex)
      {
        Aras.Diagnostics.UnhandledErrorHandler.HandleException(ex);
        throw;
      }
    }

    /// <summary>
    /// Sets the flag on this item, and on all its descendants when withChildren is true.
    /// </summary>
    private void open_internal(bool val, bool withChildren)
    {
      opened = val;
      if(withChildren)
      {
        for(StructureItem child = i_child; child != null; child = child.i_next)
          child.open_internal(val, withChildren);
      }
    }

    public void Expand(bool withChildren)
    {
      try
      {
        open_internal(true, withChildren);

        // The control is notified after the flag changes.
        structure.OnOpenItem(this);

        this.structure.recalculateSize = true;
        structure.Invalidate();
      }
      catch(Exception ex)
      {
        Aras.Diagnostics.UnhandledErrorHandler.HandleException(ex);
        throw;
      }
    }

    public void Collapse(bool withChildren)
    {
      try
      {
        bool success = true;
        // The search starts at the edited item's parent, so only an edit inside this item's
        // subtree blocks the collapse. If submitting that edit does not end it, nothing is
        // collapsed.
        if (structure.edited_item != null) // If there is im editing item
        {
          // Go over its parents and if any of them is this - submit edit.
          for (StructureItem itm = structure.edited_item.i_parent; itm != null; itm = itm.i_parent)
          {
            if (itm == this)
            {
              structure.SubmitEdit();
              success = structure.edited_item == null;
              break;
            }
          }
        }
        
        if (success)
        {
          open_internal(false, withChildren);

          structure.OnOpenItem(this);

          this.structure.recalculateSize = true;
          structure.Invalidate();
        }
      }
      catch(Exception ex)
      {
        Aras.Diagnostics.UnhandledErrorHandler.HandleException(ex);
        throw;
      }
    }

    /// <summary>
    /// Returns the expander's top-left as "x,y" in client coordinates. The call also refreshes the
    /// hit box.
    /// </summary>
    public string GetOpenPointCoords()
    {
      try
      {
        Point p = GetChildPlusPoint();
        return string.Format("{0},{1}", p.X + StructureAutoScrollX, p.Y + StructureAutoScrollY);
      }
      catch(Exception ex)
      {
        Aras.Diagnostics.UnhandledErrorHandler.HandleException(ex);
        throw;
      }
    }

    /// <summary>
    /// Returns the prune box's top-left as "x,y" in client coordinates.
    /// </summary>
    public string GetPrunePointCoords()
    {
      try
      {
        Point p = GetParentPlusPoint();
        return string.Format("{0},{1}", p.X + StructureAutoScrollX, p.Y + StructureAutoScrollY);
      }
      catch(Exception ex)
      {
        Aras.Diagnostics.UnhandledErrorHandler.HandleException(ex);
        throw;
      }
    }

    public bool IsOpened()
    {
      try
      {
        return opened;
      }
      catch(Exception ex)
      {
        Aras.Diagnostics.UnhandledErrorHandler.HandleException(ex);
        throw;
      }
    }

    /// <summary>
    /// Returns "x,y,width,height": the item's client-coordinate position with the extent of its
    /// whole subtree. GetSize recomputes the extent on every call.
    /// </summary>
    public string GetBounds()
    {
      try
      {
        Size s = GetSize();
        return string.Format("{0},{1},{2},{3}", this.location.X + StructureAutoScrollX, this.location.Y + StructureAutoScrollY,
          s.Width, s.Height);
      }
      catch(Exception ex)
      {
        Aras.Diagnostics.UnhandledErrorHandler.HandleException(ex);
        throw;
      }
    }

    /// <summary>
    /// Orders items by label using string.CompareTo, which compares by the current culture.
    /// </summary>
    private class StructureItemComparer : IComparer<StructureItem>
    {
      public int Compare(StructureItem x, StructureItem y)
      {
        if (x == null) throw new ArgumentNullException("x");
        if (y == null) throw new ArgumentNullException("x");

        return x.GetLabel().CompareTo(y.GetLabel());
      }
    }
  }
}
