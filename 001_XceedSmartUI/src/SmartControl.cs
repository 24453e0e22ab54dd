/*
 * Windows Forms control that paints a tree of SmartItems, hit-tests the mouse against them, routes
 * keys and focus to them, and opens an item's drop-down in a borderless form that holds a sub
 * control. The hovered, selected, pressed and dropped-down items live in fields; hover and the
 * selection used for keys and focus are read through RootSmartControl, so a drop-down's control
 * hands them to the outer control. Painting, hit testing, Tab order and mnemonics all walk the
 * same tree, descending into an item's children whenever ShowsItemsInside holds. Drop-downs nest,
 * and CloseDropDown closes the innermost one first.
 */
namespace Xceed.SmartUI
{
  using System;
  using System.Collections;
  using System.Drawing;
  using System.Drawing.Drawing2D;
  using System.Windows.Forms;

  /// <summary>
  /// The control that shows SmartItems and joins them to the user's mouse, keys and focus.
  /// </summary>
  public class SmartControl : Control
  {
    #region Constructors

    public SmartControl()
      : this( null )
    {
    }

    /// <summary>
    /// Without a collection the control makes its own root collection, laid out by a SmartLayout.
    /// </summary>
    internal SmartControl( SmartItemCollection items )
    {
      // Double-buffered user painting, redrawn on resize; Selectable lets the control take focus,
      // so key events and ProcessDialogKey reach it.
      this.SetStyle( ControlStyles.UserPaint | ControlStyles.AllPaintingInWmPaint | ControlStyles.OptimizedDoubleBuffer |
        ControlStyles.ResizeRedraw | ControlStyles.Selectable, true );

      // A collection that is passed in is used as it stands; only a new one is bound to this
      // control and given a SmartLayout.
      if( items == null )
      {
        items = new SmartItemCollection( null );
        // The control is bound before the layout, because the Layout setter lays out at once and
        // should already see this control.
        items.SmartControl = this;
        items.Layout = new SmartLayout();
      }

      m_items = items;
    }

    #endregion Constructors

    #region Public Properties

    public SmartItemCollection Items
    {
      get
      {
        return m_items;
      }
    }

    public SmartBorders Borders
    {
      get
      {
        return m_borders;
      }
      set
      {
        // Setting the same borders again does nothing; otherwise the old borders are detached
        // first, so their Refresh no longer repaints this control.
        if( m_borders != value )
        {
          if( m_borders != null )
            m_borders.SetSmartControl( null );

          m_borders = value;

          if( m_borders != null )
            m_borders.SetSmartControl( this );

          // Borders change the Margins reported by the first-level collection, so the items are
          // measured and laid out again.
          m_items.Refresh();
        }
      }
    }

    public ImageList ItemsImageList
    {
      get
      {
        return m_itemsImageList;
      }
      set
      {
        if( m_itemsImageList != value )
        {
          m_itemsImageList = value;
          // The refresh is recursive, so items at every level are measured and laid out again, not
          // only the first-level ones.
          m_items.Refresh( true );
        }
      }
    }

    /// <summary>
    /// From 0 (transparent) to 1 (opaque): the opacity that painting starts with.
    /// </summary>
    public double Opacity
    {
      get
      {
        return m_opacity;
      }
      set
      {
        if( m_opacity != value )
        {
          // No range check; the value is copied into each paint's SmartPaint in OnPaint and
          // PaintItems, so an Invalidate is enough.
          m_opacity = value;
          this.Invalidate();
        }
      }
    }

    public SmartItem SelectedItem
    {
      get
      {
        return m_selectedItem;
      }
      set
      {
        if( m_selectedItem != value )
        {
          // The field already holds the new item when the old item's hooks run, so a
          // SelectedChanged handler on either item reads the new selection; the old item is
          // handled first.
          SmartItem oldItem = m_selectedItem;
          m_selectedItem = value;

          if( oldItem != null )
          {
            oldItem.CheckVirtualControlNeed();
            oldItem.InvokeSelectedChanged();
            oldItem.Refresh();
          }

          if( m_selectedItem != null )
          {
            m_selectedItem.CheckVirtualControlNeed();
            m_selectedItem.InvokeSelectedChanged();
            m_selectedItem.Refresh();
          }
        }
      }
    }

    /// <summary>
    /// While true, UpdateInvalidatedRegion paints nothing; clearing it paints what is pending.
    /// </summary>
    public bool LockUpdate
    {
      get
      {
        return m_lockUpdate;
      }
      set
      {
        // Setting true paints nothing; setting false flushes what was invalidated meanwhile
        // through UpdateInvalidatedRegion.
        m_lockUpdate = value;

        if( !m_lockUpdate )
          this.UpdateInvalidatedRegion();
      }
    }

    public bool SmartDesignMode
    {
      get
      {
        return m_smartDesignMode;
      }
    }

    #endregion Public Properties

    #region Internal Properties

    internal SmartItem DownSmartItemInternal
    {
      get
      {
        return m_downItem;
      }
      set
      {
        m_downItem = value;
      }
    }

    internal bool DesignModeInternal
    {
      get
      {
        return this.DesignMode;
      }
    }

    internal bool WhileLeaving
    {
      get
      {
        return m_whileLeaving;
      }
    }

    /// <summary>
    /// A child control, such as a virtual control's, has the focus.
    /// </summary>
    internal bool SubControlHasFocus
    {
      get
      {
        // ContainsFocus holds for the control or any child, so excluding Focused leaves only a
        // child.
        return this.ContainsFocus && !this.Focused;
      }
    }

    internal SmartItem DroppedDownItemInternal
    {
      get
      {
        return m_droppedDownItem;
      }
    }

    /// <summary>
    /// The control that tracks the mouse and the selection for this one: itself, or the outer control of a
    /// drop-down.
    /// </summary>
    internal virtual SmartControl RootSmartControl
    {
      get
      {
        // The base control is its own root; an override can name another control.
        return this;
      }
    }

    #endregion Internal Properties

    #region Public Methods

    public SmartItem GetMouseOverSmartItem()
    {
      return m_mouseOverItem;
    }

    public void UpdateInvalidatedRegion()
    {
      // Update is skipped while OnPaint runs and while updates are locked, so invalidated areas
      // wait for the next paint.
      if( !m_lockUpdate && !m_painting )
        this.Update();
    }

    #endregion Public Methods

    #region Internal Methods

    internal void SetSmartDesignMode( bool value )
    {
      m_smartDesignMode = value;
      // Only the first-level collection gets the flag here; child collections are not touched.
      m_items.SmartDesignMode = value;
    }

    /// <summary>
    /// A click inside a drop-down closes every drop-down of the root, unless the drop-down's owner locks it.
    /// </summary>
    internal void InvokeItemClick( SmartItem item, ClickSource source )
    {
      // Click handlers run before any drop-down is closed.
      item.InvokeOnClick( new SmartItemClickEventArgs( item, source ) );

      SubSmartControl subControl = this as SubSmartControl;

      // Closing goes through the root, whose CloseDropDown closes the nested drop-downs first, so
      // the whole chain is closed.
      if( subControl != null && !subControl.Owner.LockDropDown )
        this.RootSmartControl.CloseDropDown();
    }

    /// <summary>
    /// Shows the item's drop-down form at the given screen point; an empty size fits the form to the items.
    /// </summary>
    internal void DoDropDown( SmartItem item, Rectangle screenBounds )
    {
      // A control keeps one drop-down, so any open one is closed first, even when it belongs to
      // the same item.
      this.CloseDropDown();

      // Without a form type nothing opens and OpeningDropDown is not raised.
      if( item.DropDownFormType == null )
        return;

      item.InvokeOpeningDropDown();

      // Activator needs a public parameterless constructor on the form type and throws otherwise.
      Form form = ( Form )Activator.CreateInstance( item.DropDownFormType );
      form.FormBorderStyle = FormBorderStyle.None;
      form.ShowInTaskbar = false;
      // Manual start position makes the form honour the Location set below.
      form.StartPosition = FormStartPosition.Manual;

      SmartControl subControl = item.CreateSubSmartControl();
      subControl.Dock = DockStyle.Fill;
      form.Controls.Add( subControl );

      Size size = screenBounds.Size;

      // An empty size fits the form to the items: a layout of 100x60 with margins of 2 on each
      // side gives a client size of 104x64.
      if( size.IsEmpty )
      {
        // The layout runs first, so LayoutSize reflects the sub control's items before it is read.
        subControl.Items.Layout.PerformLayout();
        UIStyle.Margins margins = subControl.Items.Margins;
        size = subControl.Items.Layout.LayoutSize;
        size = new Size( size.Width + margins.Left + margins.Right, size.Height + margins.Top + margins.Bottom );
      }

      form.ClientSize = size;
      form.Location = screenBounds.Location;

      // Both fields are set before Show, so the Closed handler and any CloseDropDown find the form
      // and item.
      m_dropDownForm = form;
      m_droppedDownItem = item;
      // A form closed from outside, for example by the user, also goes through the full
      // CloseDropDown cleanup.
      form.Closed += new EventHandler( this.DropDownForm_Closed );
      form.Show();
    }

    /// <summary>
    /// Closes this control's open drop-down, after the drop-down's own one.
    /// </summary>
    internal void CloseDropDown()
    {
      SmartItem item = m_droppedDownItem;

      // With nothing open this returns at once, so a repeated call does nothing.
      if( item == null )
        return;

      SubSmartControl subControl = ( SubSmartControl )item.SubSmartControl;

      // The sub control closes its own open drop-down first, so closing runs from the innermost
      // level outward.
      if( subControl != null )
        subControl.CloseDropDown();

      Form form = m_dropDownForm;
      // The fields are cleared before the form goes away, so a call that re-enters CloseDropDown
      // finds nothing to close.
      m_droppedDownItem = null;
      m_dropDownForm = null;

      SmartControl root = this.RootSmartControl;

      // When the hovered item belongs to the closing sub control, hover is cleared on the root, so
      // that item gets MouseLeave and its cursor and tooltip are reset.
      if( subControl != null && root.m_mouseOverItem != null && root.m_mouseOverItem.ParentSmartControl == subControl )
        root.SetMouseOverSmartItem( null, subControl );

      // A new delegate for the same target and method removes the earlier subscription, so
      // disposing the form does not route back here.
      form.Closed -= new EventHandler( this.DropDownForm_Closed );
      form.Dispose();

      item.ClearSubSmartControl();

      if( subControl != null )
        subControl.ReleaseItems();

      this.Invalidate();
      // DropDownClosed is raised last, after every field and the sub control have been cleared.
      item.InvokeDropDownClosed();
    }

    internal virtual void PaintItemsBackground( SmartPaintEventArgs e )
    {
      m_items.PaintItemsBackground( e );
    }

    #endregion Internal Methods

    #region Painting

    /// <summary>
    /// The background, the borders, then each shown item and the children shown inside it.
    /// </summary>
    protected override void OnPaint( PaintEventArgs e )
    {
      Graphics graphics = e.Graphics;
      // While the flag is set, UpdateInvalidatedRegion does nothing; the finally resets it even
      // when painting throws.
      m_painting = true;

      try
      {
        // The background and borders paint inside a saved state that is restored before the items,
        // so their clip or transform changes do not reach the items.
        GraphicsState state = graphics.Save();
        SmartPaintEventArgs paintArgs = new SmartPaintEventArgs( graphics, this.ClientRectangle );
        paintArgs.SmartPaint.Opacity = m_opacity;
        this.PaintItemsBackground( paintArgs );

        if( m_borders != null )
          m_borders.InvokePaint( paintArgs );

        graphics.Restore( state );

        this.PaintItems( graphics, m_items );
      }
      finally
      {
        m_painting = false;
      }

      base.OnPaint( e );
    }

    private void PaintItems( Graphics graphics, SmartItemCollection items )
    {
      foreach( SmartItem item in items )
      {
        // Every item is measured before its DisplayRectangle is read, on each paint.
        item.CalcNewSize( graphics );

        Rectangle displayRectangle = item.DisplayRectangle;

        // An item with zero or negative width or height is skipped, and with it its children,
        // since the recursion below is not reached.
        if( displayRectangle.Width <= 0 || displayRectangle.Height <= 0 )
          continue;

        GraphicsState state = graphics.Save();
        // Clipping to the item's rectangle keeps its painting inside it; the state is restored
        // before its children are painted.
        graphics.IntersectClip( displayRectangle );

        SmartItemPaintEventArgs paintArgs = new SmartItemPaintEventArgs( graphics, displayRectangle );
        paintArgs.SmartPaint.Opacity = m_opacity;
        item.DoPaint( paintArgs );
        // Adornments are drawn after the item, on top of it, inside the same clip.
        item.InvokeDrawAdornments( paintArgs );

        graphics.Restore( state );

        // Children are painted after their parent, and so over it, each with its own clip.
        if( this.ShowsItemsInside( item ) )
          this.PaintItems( graphics, item.Items );
      }
    }

    #endregion Painting

    #region Mouse

    protected override void OnMouseMove( MouseEventArgs e )
    {
      base.OnMouseMove( e );

      SmartItem item = this.GetSmartItemAt( m_items, e.Location );
      // Hover is kept on the root, so a single item is hovered across the control and its
      // drop-downs; over empty space the item is null and hover is cleared.
      this.RootSmartControl.SetMouseOverSmartItem( item, this );

      if( item != null )
        item.InvokeMouseMove( e );
    }

    protected override void OnMouseLeave( EventArgs e )
    {
      base.OnMouseLeave( e );

      SmartControl root = this.RootSmartControl;

      // Hover is cleared only when the hovered item belongs to this control and the mouse is not
      // over a child control, since moving onto a child control also raises MouseLeave on this
      // one.
      if( root.m_mouseOverItem != null && root.m_mouseOverItem.ParentSmartControl == this && this.GetChildAtPoint( this.PointToClient( Control.MousePosition ) ) == null )
        root.SetMouseOverSmartItem( null, this );
    }

    protected override void OnMouseHover( EventArgs e )
    {
      base.OnMouseHover( e );

      SmartItem item = this.RootSmartControl.m_mouseOverItem;

      // Only an item shown by this control gets the hover event.
      if( item != null && item.ParentSmartControl == this )
        item.InvokeMouseHover();
    }

    protected override void OnMouseDown( MouseEventArgs e )
    {
      base.OnMouseDown( e );

      SmartItem item = this.GetSmartItemAt( m_items, e.Location );

      // A press elsewhere closes this control's drop-down when the open item's
      // CloseDropDownOnMouseDown allows it; a press on the open item itself is left to OnMouseUp,
      // which toggles it.
      if( m_droppedDownItem != null && m_droppedDownItem != item && m_droppedDownItem.CloseDropDownOnMouseDown )
        this.CloseDropDown();

      if( item != null )
      {
        // The item is selected and recorded as pressed before its MouseDown handlers run, then
        // repainted.
        item.Select();
        m_downItem = item;
        item.InvokeOnMouseDown( e );
        item.Refresh();
      }
    }

    /// <summary>
    /// Released on the pressed item, its HitTest decides between its drop-down and a click.
    /// </summary>
    protected override void OnMouseUp( MouseEventArgs e )
    {
      base.OnMouseUp( e );

      SmartItem downItem = m_downItem;
      SmartItem item = this.GetSmartItemAt( m_items, e.Location );
      // The pressed item is read and cleared before any handler runs, so a nested mouse up finds
      // no pressed item.
      m_downItem = null;

      // The pressed item gets MouseUp even when the mouse is released elsewhere; the item under
      // the pointer gets it only when nothing was pressed.
      if( downItem != null )
      {
        downItem.InvokeOnMouseUp( e );
        downItem.Refresh();
      }
      else if( item != null )
      {
        item.InvokeOnMouseUp( e );
      }

      // A click needs press and release on the same item, which must be enabled or in design mode;
      // pressing Open and releasing on Save clicks nothing.
      if( downItem != null && downItem == item && ( item.IsEnabled || item.SmartDesignMode ) )
      {
        // Releasing on the item's drop-down section toggles the drop-down instead of clicking.
        if( item.HitTest( e.Location ) == SmartItemSection.DropDown )
        {
          if( item.IsDropDownOpen )
            item.CloseDropDown();
          else
            item.ShowItems();
        }
        else
        {
          this.InvokeItemClick( item, ClickSource.Mouse );
        }
      }
    }

    protected override void OnMouseDoubleClick( MouseEventArgs e )
    {
      base.OnMouseDoubleClick( e );

      SmartItem item = this.GetSmartItemAt( m_items, e.Location );

      if( item != null )
        item.InvokeOnDoubleClick();
    }

    /// <summary>
    /// Entering and leaving items repaint them, and show the entered item's cursor and tooltip on the control
    /// under the mouse.
    /// </summary>
    internal void SetMouseOverSmartItem( SmartItem item, SmartControl control )
    {
      // Reporting the same item again raises no events.
      if( m_mouseOverItem == item )
        return;

      SmartItem oldItem = m_mouseOverItem;
      m_mouseOverItem = item;

      if( oldItem != null )
      {
        // The old item leaves first, then the cursor and tooltip change on the control under the
        // mouse, then the new item enters.
        oldItem.InvokeMouseLeave();
        oldItem.Refresh();
      }

      control.ShowItemCursorAndToolTip( item );

      if( item != null )
      {
        item.InvokeMouseEnter();
        item.Refresh();
      }
    }

    private void ShowItemCursorAndToolTip( SmartItem item )
    {
      // The cursor saved for the previous item is restored first, so item cursors never stack.
      if( m_savedCursor != null )
      {
        this.Cursor = m_savedCursor;
        m_savedCursor = null;
      }

      string toolTipText = string.Empty;

      if( item != null )
      {
        Cursor cursor = item.Cursor;

        // The control's cursor is saved only when the item's cursor differs from it.
        if( cursor != null && cursor != this.Cursor )
        {
          m_savedCursor = this.Cursor;
          this.Cursor = cursor;
        }

        toolTipText = item.ToolTipText;
      }

      // The ToolTip is created only once some item has tooltip text; after that, items without
      // text set an empty tooltip, which clears the old one.
      if( m_toolTip == null && toolTipText.Length > 0 )
        m_toolTip = new ToolTip();

      if( m_toolTip != null )
        m_toolTip.SetToolTip( this, toolTipText );
    }

    /// <summary>
    /// The item under the point, children shown inside an item before the item itself.
    /// </summary>
    private SmartItem GetSmartItemAt( SmartItemCollection items, Point point )
    {
      // The first item, in collection order, whose rectangle contains the point wins; later items
      // that overlap it are not checked.
      foreach( SmartItem item in items )
      {
        if( item.DisplayRectangle.Contains( point ) )
        {
          if( this.ShowsItemsInside( item ) )
          {
            // A child under the point is preferred; a point inside the item but on no child
            // returns the item itself.
            SmartItem child = this.GetSmartItemAt( item.Items, point );

            if( child != null )
              return child;
          }

          return item;
        }
      }

      return null;
    }

    private bool ShowsItemsInside( SmartItem item )
    {
      // An item's children count as shown inside it only when they have a layout, are shown by
      // this control, and are not this control's own first-level collection.
      return ( item.Items.Layout != null && item.Items.SmartControl == this && item.Items != m_items );
    }

    #endregion Mouse

    #region Keys

    /// <summary>
    /// The selection is held by the root control, so a drop-down's control hands its keys to the root's selected item.
    /// </summary>
    protected override void OnKeyDown( KeyEventArgs e )
    {
      base.OnKeyDown( e );

      // Keys go to the root's selected item, whichever control in the chain has focus.
      SmartItem item = this.RootSmartControl.SelectedItem;

      if( item != null )
        item.InvokeKeyDown( e );
    }

    protected override void OnKeyPress( KeyPressEventArgs e )
    {
      base.OnKeyPress( e );

      SmartItem item = this.RootSmartControl.SelectedItem;

      if( item != null )
        item.InvokeKeyPress( e );
    }

    protected override void OnKeyUp( KeyEventArgs e )
    {
      base.OnKeyUp( e );

      SmartItem item = this.RootSmartControl.SelectedItem;

      if( item != null )
        item.InvokeKeyUp( e );
    }

    /// <summary>
    /// Tab and Shift+Tab select the next or previous item that allows a tab stop, else leave as usual.
    /// </summary>
    protected override bool ProcessDialogKey( Keys keyData )
    {
      // Masking Shift accepts only Tab and Shift+Tab; Ctrl+Tab and other keys go to the base.
      if( ( keyData & ~Keys.Shift ) == Keys.Tab )
      {
        bool forward = ( keyData & Keys.Shift ) == Keys.None;
        SmartItem selectedItem = this.RootSmartControl.SelectedItem;
        ArrayList items = new ArrayList();
        this.AddShownItems( items, m_items );

        // With no selection the index is -1, so a forward search starts at 0; a backward search
        // starts at Count, so with 5 items Shift+Tab tries index 4 first.
        int index = items.IndexOf( selectedItem );

        if( index < 0 && !forward )
          index = items.Count;

        // The search does not wrap; past either end it falls through to the base, which moves
        // focus out of the control.
        for( int i = index + ( forward ? 1 : -1 ); i >= 0 && i < items.Count; i += ( forward ? 1 : -1 ) )
        {
          SmartItem item = ( SmartItem )items[ i ];

          // Each candidate decides itself, given the current selection and the direction.
          if( item.AllowTabStopInternal( selectedItem, forward ) )
          {
            item.Select();
            return true;
          }
        }
      }

      return base.ProcessDialogKey( keyData );
    }

    protected override bool ProcessMnemonic( char charCode )
    {
      ArrayList items = new ArrayList();
      this.AddShownItems( items, m_items );

      // The first match in tree order wins; returning true keeps the base from handling the
      // mnemonic.
      foreach( SmartItem item in items )
      {
        if( item.IsEnabled && item.UseMnemonic && item.IsMnemonic( ( Keys )charCode ) )
        {
          item.InvokeMnemonic();
          return true;
        }
      }

      return base.ProcessMnemonic( charCode );
    }

    private void AddShownItems( ArrayList list, SmartItemCollection items )
    {
      // Each item is listed before its children, the same order that painting and hit testing use.
      foreach( SmartItem item in items )
      {
        list.Add( item );

        if( this.ShowsItemsInside( item ) )
          this.AddShownItems( list, item.Items );
      }
    }

    #endregion Keys

    #region Focus, Font and Size

    protected override void OnEnter( EventArgs e )
    {
      base.OnEnter( e );

      SmartItem item = this.RootSmartControl.SelectedItem;

      if( item != null )
        item.InvokeEnter();
    }

    protected override void OnLeave( EventArgs e )
    {
      // WhileLeaving is true through the base handling and the selected item's Leave, and is reset
      // even when one of them throws.
      m_whileLeaving = true;

      try
      {
        base.OnLeave( e );

        SmartItem item = this.RootSmartControl.SelectedItem;

        if( item != null )
          item.InvokeLeave();
      }
      finally
      {
        m_whileLeaving = false;
      }
    }

    protected override void OnFontChanged( EventArgs e )
    {
      base.OnFontChanged( e );

      // Only first-level items are told of the font change; the recursive refresh then measures
      // every level again.
      foreach( SmartItem item in m_items )
      {
        item.OnParentFontChanged();
      }

      m_items.Refresh( true );
    }

    protected override void OnSizeChanged( EventArgs e )
    {
      base.OnSizeChanged( e );

      // Only a collection with a layout is laid out again on resize.
      if( m_items.Layout != null )
        m_items.Layout.InvokeLayout();
    }

    private void DropDownForm_Closed( object sender, EventArgs e )
    {
      // A drop-down form closed from outside runs the same cleanup as one closed by code.
      this.CloseDropDown();
    }

    #endregion Focus, Font and Size

    #region Private Fields

    private SmartItemCollection m_items;
    private SmartBorders m_borders; // = null
    private ImageList m_itemsImageList; // = null
    private double m_opacity = 1.0;
    private SmartItem m_selectedItem; // = null
    private SmartItem m_mouseOverItem; // = null
    /// <summary>
    /// Set on mouse down and cleared on mouse up.
    /// </summary>
    private SmartItem m_downItem; // = null
    /// <summary>
    /// Set together with m_dropDownForm in DoDropDown and cleared together in CloseDropDown.
    /// </summary>
    private SmartItem m_droppedDownItem; // = null
    private Form m_dropDownForm; // = null
    private ToolTip m_toolTip; // = null
    /// <summary>
    /// The control's cursor from before an item's cursor replaced it; null when no item cursor is
    /// shown.
    /// </summary>
    private Cursor m_savedCursor; // = null
    private bool m_lockUpdate; // = false
    private bool m_painting; // = false
    private bool m_smartDesignMode; // = false
    private bool m_whileLeaving; // = false

    #endregion Private Fields
  }
}
