/*
 * Ordered list of SmartItems with an optional key lookup, a layout, and the geometry its items are
 * placed in. Add, RemoveAt, Sort and ChangeItemIndex keep each item's Index equal to its list
 * position, then lay out again when a layout is set. The showing control is either set directly or
 * taken from the parent item; Margins, available size and AbsoluteOffset derive from that control,
 * its borders, the parent's rectangles and the scroll offset. Refresh measures the items again,
 * then lays them out or repaints.
 */
namespace Xceed.SmartUI
{
  using System;
  using System.Collections;
  using System.Drawing;
  using System.Globalization;

  using Xceed.SmartUI.UIStyle;

  /// <summary>
  /// The children of a SmartItem, or the first-level items of a SmartControl when there is no owner item.
  /// </summary>
  public class SmartItemCollection : IEnumerable
  {
    #region Constructors

    internal SmartItemCollection( SmartItem parentItem )
    {
      m_parentItem = parentItem;
    }

    #endregion Constructors

    #region Public Events

    public event EventHandler ScrollChange;

    #endregion Public Events

    #region Public Properties

    public int Count
    {
      get
      {
        return m_items.Count;
      }
    }

    public SmartItem this[ int index ]
    {
      get
      {
        return ( SmartItem )m_items[ index ];
      }
    }

    public SmartItem this[ string key ]
    {
      get
      {
        // A Hashtable returns null for a missing key, so an unknown key yields null rather than an
        // exception.
        return ( SmartItem )m_keys[ key ];
      }
    }

    public SmartItem ParentItem
    {
      get
      {
        return m_parentItem;
      }
    }

    /// <summary>
    /// Set by a drop-down's sub control while it shows these items; otherwise the owner item's control.
    /// </summary>
    public SmartControl SmartControl
    {
      get
      {
        // A directly set control wins over the parent item's control.
        if( m_smartControl != null )
          return m_smartControl;

        if( m_parentItem != null )
          return m_parentItem.ParentSmartControl;

        return null;
      }
      internal set
      {
        m_smartControl = value;
      }
    }

    public bool IsRootCollection
    {
      get
      {
        // Root depends only on having no parent item; first-level depends on being the Items of
        // the control that shows the collection.
        return ( m_parentItem == null );
      }
    }

    public bool IsFirstLevelCollection
    {
      get
      {
        return ( this.SmartControl != null && this.SmartControl.Items == this );
      }
    }

    public SmartLayout Layout
    {
      get
      {
        return m_layout;
      }
      set
      {
        m_layout = value;

        // Only a non-null layout is bound to this collection and run at once.
        if( m_layout != null )
        {
          m_layout.SetSmartItemCollection( this );
          m_layout.InvokeLayout();
        }
      }
    }

    public bool Sorted
    {
      get
      {
        return m_sorted;
      }
      set
      {
        m_sorted = value;

        // Setting true sorts at once; setting false keeps the current order.
        if( m_sorted )
          this.Sort();
      }
    }

    public Margins Margins
    {
      get
      {
        // Only a first-level collection takes its control's border margins; nested collections get
        // a new all-zero Margins on each call.
        if( this.IsFirstLevelCollection && this.SmartControl.Borders != null )
          return this.SmartControl.Borders.Margins;

        return new Margins( 0, 0, 0, 0 );
      }
    }

    public Size SizeAvailableForDrawingItems
    {
      get
      {
        Size size = Size.Empty;

        if( this.IsFirstLevelCollection )
          size = this.SmartControl.ClientSize;
        else if( m_parentItem != null )
          size = m_parentItem.Bounds.Size;

        Margins margins = this.Margins;

        // A client size of 200x100 with margins of 2 on each side leaves 196x96; sizes smaller
        // than the margins clamp to 0.
        return new Size( Math.Max( 0, size.Width - margins.Left - margins.Right ),
          Math.Max( 0, size.Height - margins.Top - margins.Bottom ) );
      }
    }

    public Point OffsetScrollBars
    {
      get
      {
        return m_offsetScrollBars;
      }
      set
      {
        // ScrollChange and the repaint happen only when the offset really changes, with
        // ScrollChange first.
        if( m_offsetScrollBars != value )
        {
          m_offsetScrollBars = value;

          if( this.ScrollChange != null )
            this.ScrollChange( this, EventArgs.Empty );

          this.Repaint();
        }
      }
    }

    /// <summary>
    /// Where the collection's origin lies in the client area of its control.
    /// </summary>
    public Point AbsoluteOffset
    {
      get
      {
        Margins margins = this.Margins;
        // Margins of 2 and 2 with a scroll offset of (0, 10) give (2, -8); a nested collection is
        // then shifted by its parent's display rectangle, at (10, 30) giving (12, 22).
        Point offset = new Point( margins.Left - m_offsetScrollBars.X, margins.Top - m_offsetScrollBars.Y );

        if( !this.IsFirstLevelCollection && m_parentItem != null )
        {
          Rectangle ownerRectangle = m_parentItem.DisplayRectangle;
          offset.Offset( ownerRectangle.X, ownerRectangle.Y );
        }

        return offset;
      }
    }

    /// <summary>
    /// The one open drop-down of the control that shows these items.
    /// </summary>
    public SmartItem DroppedDownItem
    {
      get
      {
        if( this.SmartControl == null )
          return null;

        return this.SmartControl.DroppedDownItemInternal;
      }
      set
      {
        SmartControl control = this.SmartControl;

        // Without a control, reading returns null and setting does nothing.
        if( control == null )
          return;

        if( value == null )
        {
          control.CloseDropDown();
        }
        else
        {
          Rectangle itemRectangle = value.DisplayRectangle;
          // An item is opened by passing the control and the item's bottom-left corner, in control
          // coordinates, to its OpenDropDown.
          value.OpenDropDown( control, new Point( itemRectangle.Left, itemRectangle.Bottom ) );
        }
      }
    }

    #endregion Public Properties

    #region Internal Properties

    internal ArrayList InternalSmartItems
    {
      get
      {
        return m_items;
      }
    }

    internal bool SmartDesignMode
    {
      get
      {
        return m_smartDesignMode;
      }
      set
      {
        m_smartDesignMode = value;
      }
    }

    #endregion Internal Properties

    #region Public Methods

    public int Add( SmartItem item )
    {
      // The key is registered before the list changes, so a duplicate key throws and leaves the
      // collection unchanged.
      if( item.Key != string.Empty )
        this.AddKey( item.Key, item );

      m_items.Add( item );
      item.SetItemsCollection( this );
      // The item first gets the last position; a sort renumbers it, and the returned Index is read
      // after the sort.
      item.SetIndex( m_items.Count - 1 );

      if( m_sorted )
        this.Sort();

      // Each new item is measured before the layout places it.
      item.CalculateIdealSize();

      if( m_layout != null )
        m_layout.InvokeLayout();

      // AddedToCollection is raised last, once the item is placed and laid out.
      item.InvokeAddedToCollection();

      return item.Index;
    }

    public void Remove( SmartItem item )
    {
      // An item not in the collection is ignored.
      int index = m_items.IndexOf( item );

      if( index >= 0 )
        this.RemoveAt( index );
    }

    public void RemoveAt( int index )
    {
      SmartItem item = ( SmartItem )m_items[ index ];

      // The drop-down is closed and the selection cleared while the item is still linked to its
      // collection and control.
      if( item.IsDropDownOpen )
        item.CloseDropDown();

      if( item.IsSelected )
        item.RootSmartControl.SelectedItem = null;

      if( item.Key != string.Empty )
        this.RemoveKey( item.Key );

      m_items.RemoveAt( index );
      item.SetItemsCollection( null );
      // A removed item is left with index 0 and an empty rectangle.
      item.SetIndex( 0 );
      item.InternalRectangleForStorage = Rectangle.Empty;
      // Only the items after the removed one shift: removing index 1 of 4 renumbers 1 to 2.
      this.RenumberItems( index, m_items.Count - 1 );

      if( m_layout != null )
        m_layout.InvokeLayout();

      item.InvokeRemovedFromCollection();
    }

    public bool Contains( string key )
    {
      // A null key returns false instead of throwing.
      return ( key != null && m_keys.ContainsKey( key ) );
    }

    public void Sort()
    {
      // Comparison is case-sensitive and uses the current culture; ArrayList.Sort is unstable, so
      // items with equal text may swap places.
      m_items.Sort( new TextComparer() );
      this.RenumberItems( 0, m_items.Count - 1 );

      if( m_layout != null )
        m_layout.InvokeLayout();
    }

    public void PaintItemsBackground( SmartPaintEventArgs e )
    {
      // Fills the bounds with the control's BackColor; without a control nothing is painted.
      if( this.SmartControl != null )
        e.SmartPaint.FillRectangle( this.SmartControl.BackColor, e.Bounds );
    }

    public void Refresh()
    {
      this.Refresh( false );
    }

    /// <summary>
    /// Measures the items again, lays them out and repaints; recursive does the same for each child's Items.
    /// </summary>
    public void Refresh( bool recursive )
    {
      foreach( SmartItem item in m_items )
      {
        item.CalculateIdealSize();

        // With recursive set, each item's children are refreshed right after the item is measured,
        // depth first.
        if( recursive )
          item.Items.Refresh( true );
      }

      // A layout run stands in for the repaint; without a layout the control is only repainted.
      if( m_layout != null )
        m_layout.InvokeLayout();
      else
        this.Repaint();
    }

    public IEnumerator GetEnumerator()
    {
      // Enumerates the underlying list, so adding or removing items during a foreach makes the
      // enumerator throw.
      return m_items.GetEnumerator();
    }

    #endregion Public Methods

    #region Internal Methods

    internal void AddKey( string key, SmartItem item )
    {
      // Duplicate keys throw; the collection is left unchanged.
      if( m_keys.ContainsKey( key ) )
        throw new ArgumentException( "A SmartItem with Key '" + key + "' already exists in the collection.", "key" );

      m_keys.Add( key, item );
    }

    internal void RemoveKey( string key )
    {
      // Removing a key that is not present does nothing.
      m_keys.Remove( key );
    }

    internal void ChangeItemIndex( int oldIndex, int newIndex )
    {
      object item = m_items[ oldIndex ];

      m_items.RemoveAt( oldIndex );
      m_items.Insert( newIndex, item );
      // Only the span between the two positions changes: moving index 4 to 1 renumbers 1 to 4.
      this.RenumberItems( Math.Min( oldIndex, newIndex ), Math.Max( oldIndex, newIndex ) );

      if( m_layout != null )
        m_layout.InvokeLayout();
    }

    internal void Repaint()
    {
      SmartControl control = this.SmartControl;

      if( control != null )
      {
        // The invalidation is followed by UpdateInvalidatedRegion, so the repaint happens at once
        // unless updates are locked or a paint is running.
        control.Invalidate();
        control.UpdateInvalidatedRegion();
      }
    }

    #endregion Internal Methods

    #region Private Methods

    private void RenumberItems( int first, int last )
    {
      // Both ends are inclusive, and first greater than last renumbers nothing: removing the last
      // of 3 items asks for 2 to 1.
      for( int i = first; i <= last; i++ )
      {
        ( ( SmartItem )m_items[ i ] ).SetIndex( i );
      }
    }

    #endregion Private Methods

    #region TextComparer Nested Type

    private class TextComparer : IComparer
    {
      public int Compare( object x, object y )
      {
        return string.Compare( ( ( SmartItem )x ).Text, ( ( SmartItem )y ).Text, false, CultureInfo.CurrentCulture );
      }
    }

    #endregion TextComparer Nested Type

    #region Private Fields

    private SmartItem m_parentItem; // = null
    private SmartControl m_smartControl; // = null
    private SmartLayout m_layout; // = null
    private ArrayList m_items = new ArrayList();
    /// <summary>
    /// Holds only items that have a Key; m_items holds every item in display order.
    /// </summary>
    private Hashtable m_keys = new Hashtable();
    private bool m_sorted; // = false
    private bool m_smartDesignMode; // = false
    /// <summary>
    /// The scroll position, subtracted from the margins in AbsoluteOffset.
    /// </summary>
    private Point m_offsetScrollBars = Point.Empty;

    #endregion Private Fields
  }
}
