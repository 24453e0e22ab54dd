namespace Xceed.SmartUI
{
  using System;
  using System.Collections;
  using System.Drawing;

  /// <summary>
  /// Stacks the items of its collection from top to bottom at their ideal sizes.
  /// </summary>
  public class SmartLayout
  {
    #region Constructors

    public SmartLayout()
    {
    }

    #endregion Constructors

    #region Internal Properties

    /// <summary>
    /// The size of what was laid out: the widest ideal width and the summed heights.
    /// </summary>
    internal Size LayoutSize
    {
      get
      {
        return m_layoutSize;
      }
    }

    #endregion Internal Properties

    #region Internal Methods

    internal void SetSmartItemCollection( SmartItemCollection collection )
    {
      m_collection = collection;
    }

    internal void InvokeLayout()
    {
      this.PerformLayout();

      if( m_collection != null )
        m_collection.Repaint();
    }

    internal void Refresh()
    {
      this.InvokeLayout();
    }

    internal void SmartItemResized( SmartItem item )
    {
      this.InvokeLayout();
    }

    internal void ShowSmartItem( SmartItem item )
    {
      this.InvokeLayout();
    }

    internal void HideSmartItem( SmartItem item )
    {
      this.InvokeLayout();
    }

    internal Rectangle GetBoundsForSmartItem( int index )
    {
      return ( ( SmartItem )m_collection.InternalSmartItems[ index ] ).InternalRectangleForStorage;
    }

    /// <summary>
    /// Hidden items get an empty rectangle; each item whose rectangle changed is told, after all are
    /// stored, and the children shown inside it are laid out again.
    /// </summary>
    internal void PerformLayout()
    {
      if( m_collection == null )
        return;

      Size available = m_collection.SizeAvailableForDrawingItems;
      ArrayList changedItems = new ArrayList();
      int top = 0;
      int width = 0;

      foreach( SmartItem item in m_collection )
      {
        Rectangle rectangle = Rectangle.Empty;

        if( item.IsVisible || m_collection.SmartDesignMode )
        {
          Size size = item.IdealSize;
          width = Math.Max( width, size.Width );

          if( item.FitWidthToLayout )
            size.Width = available.Width;

          if( item.FitHeightToLayout )
            size.Height = available.Height;

          rectangle = new Rectangle( 0, top, size.Width, size.Height );
          top += size.Height;
        }

        if( item.InternalRectangleForStorage != rectangle )
        {
          item.InternalRectangleForStorage = rectangle;
          changedItems.Add( item );
        }
      }

      m_layoutSize = new Size( width, top );

      foreach( SmartItem item in changedItems )
      {
        if( item.Items.Layout != null )
          item.Items.Layout.PerformLayout();

        item.InvokeBoundsChanged();
      }
    }

    #endregion Internal Methods

    #region Private Fields

    private SmartItemCollection m_collection; // = null
    private Size m_layoutSize = Size.Empty;

    #endregion Private Fields
  }
}
