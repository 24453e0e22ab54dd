/*
 * Draws a single outline in one color around the painted bounds, black by default. Setting Color
 * to a different value stores it, repaints through Refresh, then raises ColorChanged through
 * OnColorChanged. Assigning the value already held does neither.
 */
namespace Xceed.SmartUI
{
  using System;
  using System.ComponentModel;
  using System.Drawing;

  public class SingleLineBorders : SmartBorders
  {
    #region Private Fields

    private Color m_borderColor = Color.Black;
    #endregion Private Fields

    #region Constructors

    public SingleLineBorders()
      : base( 1, 1, 1, 1 )
    {
    }

    #endregion Constructors

    #region Public Events

    [Description( "Raised when the value of the Color property is changed." )]
    [Category( "Property Changed" )]
    public event EventHandler ColorChanged;

    #endregion Public Events

    #region Public Properties

    /// <summary>
    /// Matches the field's Black initializer, so the designer treats Black as unchanged and does
    /// not serialize it.
    /// </summary>
    [DefaultValue( typeof( Color ), "Black" )]
    public Color Color
    {
      get
      {
        return m_borderColor;
      }
      set
      {
        if( !m_borderColor.Equals( value ) )
        {
          m_borderColor = value;
          this.Refresh();

          // Raised after Refresh, so handlers already read the new color from the property.
          this.OnColorChanged( EventArgs.Empty );
        }
      }
    }

    #endregion Public Properties

    /// <summary>
    /// Derived classes can override this to react to the change. The null check skips raising the
    /// event when no handler is attached.
    /// </summary>
    protected virtual void OnColorChanged( EventArgs e )
    {
      if( this.ColorChanged != null )
      {
        this.ColorChanged( this, e );
      }
    }

    protected override void OnPaint( SmartPaintEventArgs e )
    {
      e.SmartPaint.DrawRectangle( m_borderColor, e.Bounds );
      base.OnPaint( e );
    }
  }
}
