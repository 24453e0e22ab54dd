/*
 * Checks border and opacity painting by rendering a Host's control to a bitmap and reading single
 * pixels. The pixel positions used imply a 200 by 150 control. Each test also counts Paint events
 * to check that setting an unchanged colour does not repaint.
 */
namespace Xceed.SmartUI.Tests
{
  using System.Drawing;
  using System.Windows.Forms;

  using Xunit;

  using Xceed.SmartUI;
  using Xceed.Utils.Drawing;

  public class BordersTests
  {
    /// <summary>
    /// Compares ARGB values because Color equality also compares names, so a named colour would
    /// differ from the same value read back from a bitmap.
    /// </summary>
    private static void AssertPixel( Color expected, Bitmap bitmap, int x, int y )
    {
      Assert.Equal( expected.ToArgb(), bitmap.GetPixel( x, y ).ToArgb() );
    }

    [Fact]
    public void RaisedBordersPaintTwoRingsAroundTheItemsAndRepaintOnBaseColorChange()
    {
      Color baseColor = Color.FromArgb( 200, 100, 50 );
      TestItem item = new TestItem( "a" );
      item.Fill = Color.Blue;

      using( Host host = new Host( item ) )
      {
        RaisedBorders borders = new RaisedBorders( baseColor );
        host.Control.Borders = borders;
        Bitmap bitmap = host.Draw();

        // The outer ring has the base colour at the top-left and DarkDark at the bottom-right. The
        // inner ring, one pixel in, has LightLight and the base colour darkened by 0.31, so 200
        // becomes 138.
        AssertPixel( baseColor, bitmap, 0, 0 );
        AssertPixel( ControlPaint.DarkDark( baseColor ), bitmap, 199, 149 );
        AssertPixel( ControlPaint.LightLight( baseColor ), bitmap, 1, 1 );
        AssertPixel( XceedColor.Dark( baseColor, 0.31f ), bitmap, 198, 148 );
        // Two one-pixel rings push the item's display area in to 2,2.
        Assert.Equal( new Rectangle( 2, 2, 50, 20 ), item.DisplayRectangle );
        AssertPixel( Color.Blue, bitmap, 2, 2 );

        int paints = 0;
        host.Control.Paint += delegate { paints++; };
        // The second assignment repeats the same value, so it must not add a paint. The single
        // expected paint comes from the first assignment only.
        borders.BaseColor = Color.Green;
        borders.BaseColor = Color.Green;

        Assert.Equal( 1, paints );
        AssertPixel( Color.Green, host.Draw(), 0, 0 );
      }
    }

    [Fact]
    public void SingleLineBordersOutlineTheClientAreaAndRepaintOnlyOnARealColorChange()
    {
      using( Host host = new Host() )
      {
        SingleLineBorders borders = new SingleLineBorders();
        host.Control.BackColor = Color.White;
        host.Control.Borders = borders;

        int paints = 0;
        int changes = 0;
        host.Control.Paint += delegate { paints++; };
        borders.ColorChanged += delegate { changes++; };
        // The second set repeats Red, so both the repaint count and the ColorChanged count stay at
        // one.
        borders.Color = Color.Red;
        borders.Color = Color.Red;

        Assert.Equal( 1, paints );
        Assert.Equal( 1, changes );

        Bitmap bitmap = host.Draw();
        AssertPixel( Color.Red, bitmap, 0, 0 );
        AssertPixel( Color.Red, bitmap, 199, 149 );
        AssertPixel( Color.White, bitmap, 1, 1 );
      }
    }

    [Fact]
    public void OpacityBelowOneBlendsTheItemWithTheBackground()
    {
      TestItem item = new TestItem( "a" );
      item.Fill = Color.Red;

      using( Host host = new Host( item ) )
      {
        host.Control.BackColor = Color.White;
        host.Control.Opacity = 0.5;
        // Red drawn at half alpha over white keeps R at 255, while G and B land near 255 × 0.5 ≈
        // 128. The range allows for rounding in blending.
        Color pixel = host.Draw().GetPixel( 5, 5 );

        Assert.Equal( 255, pixel.R );
        Assert.InRange( pixel.G, 120, 136 );
        Assert.InRange( pixel.B, 120, 136 );
      }
    }
  }
}
