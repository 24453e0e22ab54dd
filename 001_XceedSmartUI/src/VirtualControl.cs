namespace Xceed.SmartUI.VirtualControls
{
  using System.Drawing;
  using System.Windows.Forms;

  /// <summary>
  /// A real control hosted by a SmartItem: shown on the item's control only while it is needed, and drawn as a
  /// picture by the item otherwise.
  /// </summary>
  public class VirtualControl
  {
    #region Constructors

    public VirtualControl( Control control )
    {
      m_control = control;
      m_control.Visible = false;
    }

    #endregion Constructors

    #region Public Properties

    public Control Control
    {
      get
      {
        return m_control;
      }
    }

    /// <summary>
    /// True while the real control is hidden and the item draws its picture.
    /// </summary>
    public bool IsVirtual
    {
      get
      {
        return m_isVirtual;
      }
    }

    #endregion Public Properties

    #region Internal Methods

    internal void SetSmartItem( SmartItem item )
    {
      m_smartItem = item;
    }

    /// <summary>
    /// The control's place inside the item; empty means the whole item.
    /// </summary>
    internal void SetBounds( Rectangle bounds )
    {
      m_bounds = bounds;
      this.UpdateControlLocation();
    }

    /// <summary>
    /// The real control is shown while the item is attached, visible, enabled and under the mouse or selected.
    /// </summary>
    internal void CheckControlNeed()
    {
      SmartControl parent = m_smartItem.ParentSmartControl;
      bool needed = ( parent != null && m_smartItem.IsVisible && m_smartItem.IsEnabled &&
        ( m_smartItem.HasMouseOver || m_smartItem.Selected ) );

      if( needed )
      {
        if( m_control.Parent != parent )
          parent.Controls.Add( m_control );

        this.UpdateControlLocation();
        m_control.Visible = true;
      }
      else
      {
        m_control.Visible = false;

        if( parent == null && m_control.Parent != null )
          m_control.Parent.Controls.Remove( m_control );
      }

      if( m_isVirtual == needed )
      {
        m_isVirtual = !needed;
        m_smartItem.Refresh();
      }
    }

    internal void UpdateControlLocation()
    {
      if( m_smartItem == null )
        return;

      Rectangle displayRectangle = m_smartItem.DisplayRectangle;

      if( m_bounds.IsEmpty )
        m_control.Bounds = displayRectangle;
      else
        m_control.Bounds = new Rectangle( displayRectangle.X + m_bounds.X, displayRectangle.Y + m_bounds.Y, m_bounds.Width, m_bounds.Height );
    }

    internal void OnSmartItemBoundsChanged( SmartItemEventArgs e )
    {
      this.UpdateControlLocation();
    }

    /// <summary>
    /// Draws the control's picture where the control would stand.
    /// </summary>
    internal void InvokeDrawVirtualControl( SmartItemPaintEventArgs e )
    {
      Rectangle area = ( m_bounds.IsEmpty ) ? e.Bounds : m_bounds;

      if( area.Width <= 0 || area.Height <= 0 )
        return;

      m_control.Size = area.Size;

      using( Bitmap bitmap = new Bitmap( area.Width, area.Height ) )
      {
        m_control.DrawToBitmap( bitmap, new Rectangle( Point.Empty, area.Size ) );
        e.SmartPaint.DrawBitmap( bitmap, area.X, area.Y );
      }
    }

    #endregion Internal Methods

    #region Private Fields

    private Control m_control;
    private SmartItem m_smartItem; // = null
    private Rectangle m_bounds = Rectangle.Empty;
    private bool m_isVirtual = true;

    #endregion Private Fields
  }
}
