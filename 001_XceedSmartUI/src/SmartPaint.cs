namespace Xceed.Utils.Drawing
{
  using System;
  using System.Drawing;
  using System.Drawing.Drawing2D;
  using System.Drawing.Imaging;

  /// <summary>
  /// Draws on a Graphics whose origin is the painted area's top-left. Outlines are drawn as
  /// one-pixel filled strips, so their pixels are exact whatever the pen placement rules.
  /// </summary>
  public class SmartPaint
  {
    #region Private Fields

    private Graphics m_graphics;
    private double m_opacity = 1.0;
    #endregion Private Fields

    #region Constructors

    internal SmartPaint( Graphics graphics )
    {
      m_graphics = graphics;
    }

    #endregion Constructors

    #region Public Properties

    /// <summary>
    /// 1.0 is opaque. Kept exactly as given, so multiplying then dividing gives the value back;
    /// it applies to everything drawn after it is set.
    /// </summary>
    public double Opacity
    {
      get
      {
        return m_opacity;
      }
      set
      {
        m_opacity = value;
      }
    }

    #endregion Public Properties

    #region Public Methods

    public void FillRectangle( Color color, Rectangle rectangle )
    {
      if( rectangle.Width <= 0 || rectangle.Height <= 0 )
        return;

      using( SolidBrush brush = new SolidBrush( this.ApplyOpacity( color ) ) )
      {
        m_graphics.FillRectangle( brush, rectangle );
      }
    }

    /// <summary>
    /// A one-pixel outline inside the rectangle: pixels x to x + Width - 1 and y to
    /// y + Height - 1. No pixel is drawn twice.
    /// </summary>
    public void DrawRectangle( Color color, Rectangle rectangle )
    {
      if( rectangle.Width <= 0 || rectangle.Height <= 0 )
        return;

      // Top row, then the bottom row when it is another row.
      this.FillRectangle( color, new Rectangle( rectangle.X, rectangle.Y, rectangle.Width, 1 ) );

      if( rectangle.Height > 1 )
        this.FillRectangle( color, new Rectangle( rectangle.X, rectangle.Bottom - 1, rectangle.Width, 1 ) );

      // Left column, then the right column when it is another column, between the two rows.
      this.FillRectangle( color, new Rectangle( rectangle.X, rectangle.Y + 1, 1, rectangle.Height - 2 ) );

      if( rectangle.Width > 1 )
        this.FillRectangle( color, new Rectangle( rectangle.Right - 1, rectangle.Y + 1, 1, rectangle.Height - 2 ) );
    }

    /// <summary>
    /// A one-pixel ring inside the rectangle: the top row and left column in topLeft, the bottom
    /// row and right column in bottomRight. The bottom row and right column run the full length,
    /// so the bottom-left and top-right corners take bottomRight. No pixel is drawn twice.
    /// </summary>
    public void DrawBorder( Color topLeft, Color bottomRight, Rectangle rectangle )
    {
      if( rectangle.Width <= 0 || rectangle.Height <= 0 )
        return;

      // Top row and left column, each left out when the other colour's side covers it.
      if( rectangle.Height > 1 )
        this.FillRectangle( topLeft, new Rectangle( rectangle.X, rectangle.Y, rectangle.Width - 1, 1 ) );

      if( rectangle.Width > 1 )
        this.FillRectangle( topLeft, new Rectangle( rectangle.X, rectangle.Y + 1, 1, rectangle.Height - 2 ) );

      // Bottom row over the full width, right column above it.
      this.FillRectangle( bottomRight, new Rectangle( rectangle.X, rectangle.Bottom - 1, rectangle.Width, 1 ) );
      this.FillRectangle( bottomRight, new Rectangle( rectangle.Right - 1, rectangle.Y, 1, rectangle.Height - 1 ) );
    }

    /// <summary>
    /// A 50% checkered fill: back and fore alternate pixel by pixel.
    /// </summary>
    public void FillShadeRectangle( Rectangle rectangle, Color back, Color fore )
    {
      if( rectangle.Width <= 0 || rectangle.Height <= 0 )
        return;

      using( HatchBrush brush = new HatchBrush( HatchStyle.Percent50, this.ApplyOpacity( fore ), this.ApplyOpacity( back ) ) )
      {
        m_graphics.FillRectangle( brush, rectangle );
      }
    }

    /// <summary>
    /// Draws the bitmap at its pixel size, whatever its resolution, with Opacity applied to its
    /// alpha.
    /// </summary>
    public void DrawBitmap( Bitmap bitmap, int x, int y )
    {
      if( bitmap.Width <= 0 || bitmap.Height <= 0 )
        return;

      ColorMatrix matrix = new ColorMatrix();
      matrix.Matrix33 = ( float )m_opacity;

      using( ImageAttributes attributes = new ImageAttributes() )
      {
        attributes.SetColorMatrix( matrix );

        m_graphics.DrawImage(
          bitmap,
          new Rectangle( x, y, bitmap.Width, bitmap.Height ),
          0, 0, bitmap.Width, bitmap.Height,
          GraphicsUnit.Pixel,
          attributes );
      }
    }

    #endregion Public Methods

    #region Private Methods

    /// <summary>
    /// The colour with its alpha times Opacity, clamped to 0..255.
    /// </summary>
    private Color ApplyOpacity( Color color )
    {
      int alpha = ( int )( color.A * m_opacity );

      if( alpha < 0 )
        alpha = 0;
      else if( alpha > 255 )
        alpha = 255;

      return Color.FromArgb( alpha, color );
    }

    #endregion Private Methods
  }
}
