/*
 * Paint data for one item; the base constructor moves the Graphics origin to the area's top-left
 * corner.
 */
namespace Xceed.SmartUI
{
  using System.Drawing;

  public class SmartItemPaintEventArgs : SmartPaintEventArgs
  {
    #region Constructors

    public SmartItemPaintEventArgs( Graphics graphics, Rectangle area )
      : base( graphics, area )
    {
    }

    #endregion Constructors
  }
}
