/*
 * Checks that an item's VirtualControl puts a real TextBox over the item while the pointer hovers
 * over it or the item is selected. The box stays aligned as rows move or the view scrolls. When no
 * longer needed, it is hidden and returns to the virtual state, in which the control's drawing
 * still shows the box's colour at the item's place.
 */
namespace Xceed.SmartUI.Tests
{
  using System.Drawing;
  using System.Windows.Forms;

  using Xceed.SmartUI;
  using Xceed.SmartUI.VirtualControls;
  using Xunit;

  public class VirtualControlTests
  {
    private class BoxItem : TestItem
    {
      public BoxItem()
        : base( "box" )
      {
      }

      public VirtualControl Box
      {
        get
        {
          return this.VirtualControl;
        }
      }

      protected override VirtualControl CreateVirtualControl()
      {
        return new VirtualControl( new TextBox() );
      }
    }

    [Fact]
    public void RealControlShowsOverTheItemWhileNeeded()
    {
      BoxItem item = new BoxItem();
      Control box = item.Box.Control;
      box.BackColor = Color.Red;

      using( Host host = new Host( item ) )
      {
        host.Mouse( "OnMouseMove", 10, 10 );
        Assert.False( item.Box.IsVirtual );
        Assert.True( box.Visible );
        Assert.Same( host.Control, box.Parent );
        Assert.Equal( item.DisplayRectangle, box.Bounds );
        host.Mouse( "OnMouseMove", 100, 100 );
        Assert.False( box.Visible );

        host.Control.SelectedItem = item;
        Assert.True( box.Visible );
        TestItem above = new TestItem( "above" );
        host.Control.Items.Add( above );
        above.Index = 0;
        // Inserting an item in front pushes the box down one row, to y 20; a scroll of 5 then
        // lifts it to 15.
        Assert.Equal( new Rectangle( 0, 20, 50, 20 ), box.Bounds );
        host.Control.Items.OffsetScrollBars = new Point( 0, 5 );
        Assert.Equal( new Rectangle( 0, 15, 50, 20 ), box.Bounds );

        host.Control.SelectedItem = null;
        Assert.False( box.Visible );
        Assert.True( item.Box.IsVirtual );
        // Pixel 10,25 lies inside the item's rows 15 to 35, so the red shows the item still drawn
        // with the box's colour while the TextBox is hidden.
        Assert.Equal( Color.Red.ToArgb(), host.Draw().GetPixel( 10, 25 ).ToArgb() );
      }
    }
  }
}
