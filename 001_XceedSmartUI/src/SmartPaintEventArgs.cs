namespace Xceed.SmartUI
{
  using System;
  using System.Drawing;

  using Xceed.Utils.Drawing;

  public class SmartPaintEventArgs : EventArgs
  {
    #region Private Fields

    private Graphics m_graphics;
    private SmartPaint m_smartPaint;
    private Rectangle m_bounds;
    #endregion Private Fields

    #region Constructors

    /// <summary>
    /// Moves the graphics' origin to the area's top-left, so all drawing uses local coordinates.
    /// The caller saves and restores the Graphics state around it.
    /// </summary>
    public SmartPaintEventArgs( Graphics graphics, Rectangle area )
    {
      graphics.TranslateTransform( area.X, area.Y );

      m_graphics = graphics;
      m_smartPaint = new SmartPaint( graphics );
      m_bounds = new Rectangle( Point.Empty, area.Size );
    }

    #endregion Constructors

    #region Public Properties

    public SmartPaint SmartPaint
    {
      get
      {
        return m_smartPaint;
      }
    }

    /// <summary>
    /// The painted area in local coordinates: at 0,0, with the area's size.
    /// </summary>
    public Rectangle Bounds
    {
      get
      {
        return m_bounds;
      }
    }

    public Graphics Graphics
    {
      get
      {
        return m_graphics;
      }
    }

    #endregion Public Properties
  }
}
