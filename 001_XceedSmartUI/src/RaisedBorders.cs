/*
 * Paints a raised frame as two nested one-pixel borders, all derived from one base color that
 * defaults to the system control color. OnPaint draws the outer border from the base color and its
 * darkest shade. It then draws a second border one pixel inside, from the lightest shade and a
 * darkened shade, before calling the base painter.
 */
namespace Xceed.SmartUI
{
  using System.Drawing;
  using System.Windows.Forms;

  using Xceed.Utils.Drawing;

  public class RaisedBorders : SmartBorders
  {
    #region Private Fields

    private Color m_baseColor = SystemColors.Control;
    #endregion Private Fields

    #region Constructors

    public RaisedBorders()
      : base( 2, 2, 2, 2 )
    {
    }

    /// <summary>
    /// Chains to the parameterless constructor, so the base receives the same four values before
    /// the custom color replaces the default.
    /// </summary>
    public RaisedBorders( Color baseColor )
      : this()
    {
      m_baseColor = baseColor;
    }

    #endregion Constructors

    #region Public Properties

    public Color BaseColor
    {
      get
      {
        return m_baseColor;
      }
      // Only a real change repaints, like SingleLineBorders.Color.
      set
      {
        if( !m_baseColor.Equals( value ) )
        {
          m_baseColor = value;
          this.Refresh();
        }
      }
    }

    #endregion Public Properties

    /// <summary>
    /// Both borders are rebuilt from m_baseColor on every paint, so a BaseColor change shows up on
    /// the Refresh that its setter triggers.
    /// </summary>
    protected override void OnPaint( SmartPaintEventArgs e )
    {
      e.SmartPaint.DrawBorder(
        m_baseColor,
        ControlPaint.DarkDark( m_baseColor ),
        e.Bounds );

      // One pixel in on every side: a 100x20 area at 0,0 gives 1,1,98,18.
      Rectangle innerRectangle = new Rectangle( e.Bounds.X + 1, e.Bounds.Y + 1, e.Bounds.Width - 2, e.Bounds.Height - 2 );

      e.SmartPaint.DrawBorder(
        ControlPaint.LightLight( m_baseColor ),
        XceedColor.Dark( m_baseColor, 0.31f ),
        innerRectangle );

      base.OnPaint( e );
    }
  }
}
