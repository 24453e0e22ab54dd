namespace Xceed.Utils.Drawing
{
  using System.Drawing;

  public sealed class XceedColor
  {
    #region Constructors

    private XceedColor()
    {
    }

    #endregion Constructors

    #region Public Methods

    /// <summary>
    /// Each of R, G and B times ( 1 - amount ), truncated; alpha is kept. Example: amount 0.31
    /// turns 200 into 138.
    /// </summary>
    public static Color Dark( Color color, float amount )
    {
      float factor = 1 - amount;

      return Color.FromArgb(
        color.A,
        ( int )( color.R * factor ),
        ( int )( color.G * factor ),
        ( int )( color.B * factor ) );
    }

    #endregion Public Methods
  }
}
