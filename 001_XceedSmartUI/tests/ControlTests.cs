/*
 * Exercises a SmartControl through a Host built around the given items: inherited font and colour,
 * mouse and key routing, selection, tab order, image lists, drop-down forms and the license check.
 * The private item subclasses each change or expose one hook so a test can observe a single
 * behaviour. Input is simulated by calling the control's protected handlers by name. Results are
 * mostly checked through a string log that records events in the order they fire. The license test
 * mutates a static provider cache that every item construction reads, which is why tests in this
 * assembly run one at a time.
 */
namespace Xceed.SmartUI.Tests
{
  using System;
  using System.Collections;
  using System.ComponentModel;
  using System.Drawing;
  using System.Reflection;
  using System.Windows.Forms;

  using Xceed.SmartUI;
  using Xceed.SmartUI.Attributes;
  using Xunit;

  public class ControlTests
  {
    #region Items

    /// <summary>
    /// Measured with the font it is handed, and open about its pressed state.
    /// </summary>
    private class FontItem : TestItem
    {
      public FontItem( string text )
        : base( text )
      {
      }

      public bool Down
      {
        get
        {
          return this.HasMouseDown;
        }
      }

      /// <summary>
      /// Width is 50 plus the image width and height is the font's height. With a 32-pixel image
      /// list the width becomes 82, which is checked in the image test.
      /// </summary>
      protected override Size CalculateSize( Graphics graphics, Font font, StringFormat format )
      {
        return new Size( 50 + this.ImageSize.Width, font.Height );
      }
    }

    /// <summary>
    /// Shows its children inside itself.
    /// </summary>
    private class PanelItem : TestItem
    {
      public PanelItem()
        : base( "panel" )
      {
      }

      /// <summary>
      /// Giving the panel a layout places its child at the panel's top-left, so a press at 10,10
      /// lands on the child rather than on the panel.
      /// </summary>
      protected override SmartLayout CreateDefaultLayout()
      {
        return new SmartLayout();
      }
    }

    private class TabItem : TestItem
    {
      public TabItem( string text )
        : base( text )
      {
      }

      /// <summary>
      /// Every TabItem accepts focus whatever the current selection or direction. A plain TestItem
      /// placed between two of them is skipped in the tab test.
      /// </summary>
      protected override bool AllowTabStop( SmartItem selectedSmartItem, bool forward )
      {
        return true;
      }
    }

    /// <summary>
    /// Pressing this item opens its children in a separate Form, whose control becomes the
    /// children's ParentSmartControl.
    /// </summary>
    [DropDown( typeof( Form ) )]
    private class MenuItem : TestItem
    {
      public MenuItem()
        : base( "menu" )
      {
      }
    }

    /// <summary>
    /// The test using this item shows that neither a press outside the item on the parent nor a
    /// press on a child inside the drop-down closes it.
    /// </summary>
    [DropDown( typeof( Form ), CloseDropDownOnParentMouseDown = false, LockDropDown = true )]
    private class StickyMenuItem : TestItem
    {
      public StickyMenuItem()
        : base( "sticky" )
      {
      }
    }

    /// <summary>
    /// Returning no license makes LicenseManager validation throw LicenseException for the type
    /// this provider is registered for.
    /// </summary>
    private class RefusingProvider : LicenseProvider
    {
      public override License GetLicense( LicenseContext context, Type type, object instance, bool allowExceptions )
      {
        return null;
      }
    }

    #endregion Items

    [Fact]
    public void ItemsPaintWithTheControlsFontUntilHoveredOrSet()
    {
      FontItem item = new FontItem( "a" );
      item.Fill = Color.Red;
      Rectangle painted = Rectangle.Empty;
      item.Paint += delegate( object sender, SmartItemPaintEventArgs e ) { painted = e.Bounds; };

      using( Host host = new Host( item ) )
      {
        host.Control.ForeColor = Color.Blue;
        host.Control.Font = new Font( FontFamily.GenericSansSerif, 20f );
        // Until set on the item itself, ForeColor and Font come from the control, and the item's
        // height follows the control's font height.
        Assert.Equal( Color.Blue, item.ForeColor );
        Assert.Equal( host.Control.Font.Height, item.Bounds.Height );
        Assert.Equal( Color.Red.ToArgb(), host.Draw().GetPixel( 10, 10 ).ToArgb() );
        // The item paints in local coordinates, so the bounds reported to its Paint handler start
        // at 0,0.
        Assert.Equal( new Rectangle( 0, 0, 50, host.Control.Font.Height ), painted );

        item.ForeColor = Color.Green;
        Font font = new Font( FontFamily.GenericSansSerif, 8f );
        item.Font = font;
        host.Control.ForeColor = Color.Yellow;
        host.Control.Font = new Font( FontFamily.GenericSansSerif, 30f );
        // Once the item has its own values, later changes on the control no longer reach it.
        Assert.Equal( Color.Green, item.ForeColor );
        Assert.Equal( font.Height, item.Bounds.Height );

        // Hovered, it is repainted and measured with its OverFont.
        item.OverFont = new Font( FontFamily.GenericSansSerif, 14f );
        // Moving over the item makes it hovered, so it is measured again with OverFont.
        host.Mouse( "OnMouseMove", 10, 10 );
        Assert.Equal( item.OverFont.Height, item.Bounds.Height );
      }
    }

    [Fact]
    public void MouseReachesTheItemUnderThePointer()
    {
      FontItem a = new FontItem( "a" );
      FontItem b = new FontItem( "b" );
      string log = "";
      a.Cursor = Cursors.Hand;
      a.MouseEnter += delegate { log += "enter "; };
      a.MouseMove += delegate { log += "move "; };
      a.MouseDown += delegate { log += "down "; };
      a.MouseUp += delegate { log += "up "; };
      a.MouseLeave += delegate { log += "leave "; };
      a.Click += delegate( object sender, SmartItemClickEventArgs e ) { log += e.ClickSource + " "; };
      a.MouseHover += delegate { log += "hover "; };
      a.DoubleClick += delegate { log += "double "; };
      b.Click += delegate { log += "b "; };

      using( Host host = new Host( a, b ) )
      {
        host.Mouse( "OnMouseMove", 10, 5 );
        Assert.True( a.HasMouseOver );
        Assert.Same( Cursors.Hand, host.Control.Cursor );
        host.Mouse( "OnMouseDown", 10, 5 );
        Assert.True( a.Down );
        host.Mouse( "OnMouseUp", 10, 5 );
        Assert.False( a.Down );
        Host.Call( host.Control, "OnMouseHover", EventArgs.Empty );
        host.Mouse( "OnMouseDoubleClick", 10, 5 );

        // Items stack from top to bottom, so five pixels below a's bottom falls inside b. Moving
        // there also logs "leave" for a.
        host.Mouse( "OnMouseMove", 10, a.Bounds.Bottom + 5 );
        Assert.True( b.HasMouseOver );
        Assert.Same( Cursors.Default, host.Control.Cursor );
        Host.Call( host.Control, "OnMouseLeave", EventArgs.Empty );
        Assert.False( b.HasMouseOver );

        // With b disabled, the press on it adds nothing to the log. DoClick on a is logged with
        // the Code click source, while the earlier real press was logged as Mouse.
        b.Enabled = false;
        host.Press( 10, a.Bounds.Bottom + 5 );
        a.DoClick();
        Assert.Equal( "enter move down up Mouse hover double leave Code ", log );
      }
    }

    [Fact]
    public void PressSelectsAndKeysAndMnemonicsReachTheItem()
    {
      PanelItem panel = new PanelItem();
      TestItem child = new TestItem( "child" );
      panel.Items.Add( child );
      TestItem fax = new TestItem( "&Fax" );
      fax.Enabled = false;
      TestItem file = new TestItem( "&File" );
      TestItem hidden = new TestItem( "hidden" );
      hidden.Visible = false;
      string log = "";
      child.SelectedChanged += delegate { log += "selected "; };
      child.KeyDown += delegate { log += "down "; };
      child.KeyPress += delegate { log += "press "; };
      child.KeyUp += delegate { log += "up "; };
      file.Click += delegate( object sender, SmartItemClickEventArgs e ) { log += e.ClickSource; };

      using( Host host = new Host( panel, fax, file, hidden ) )
      {
        // Pressing the child selects it, and its parent panel then reports IsSelected. Key events
        // then go to the selected child.
        host.Press( 10, 10 );
        Assert.True( child.Selected );
        Assert.True( panel.IsSelected );
        Host.Call( host.Control, "OnKeyDown", new KeyEventArgs( Keys.A ) );
        Host.Call( host.Control, "OnKeyPress", new KeyPressEventArgs( 'a' ) );
        Host.Call( host.Control, "OnKeyUp", new KeyEventArgs( Keys.A ) );

        // The disabled "&Fax" is passed over, and "&File" is selected and clicked with the
        // Mnemonic source. The child's losing its selection is the second "selected" in the log.
        Assert.True( ( bool )Host.Call( host.Control, "ProcessMnemonic", 'F' ) );
        Assert.True( file.Selected );
        // Selecting an invisible item leaves the current selection unchanged.
        hidden.Select();
        Assert.True( file.Selected );
        Assert.Equal( "selected down press up selected Mnemonic", log );
      }
    }

    [Fact]
    public void TabSelectsTheNextOrPreviousTabStop()
    {
      TabItem first = new TabItem( "first" );
      TabItem last = new TabItem( "last" );

      using( Host host = new Host( first, new TestItem( "plain" ), last ) )
      {
        first.Select();
        // Tab skips the plain item and goes to last. A second Tab at the end stays on last without
        // wrapping, and Shift+Tab goes back to first.
        Assert.True( ( bool )Host.Call( host.Control, "ProcessDialogKey", Keys.Tab ) );
        Assert.True( last.Selected );
        Host.Call( host.Control, "ProcessDialogKey", Keys.Tab );
        Assert.True( last.Selected );
        Host.Call( host.Control, "ProcessDialogKey", Keys.Shift | Keys.Tab );
        Assert.True( first.Selected );
      }
    }

    [Fact]
    public void ImagesComeFromTheControlOrTheParentItem()
    {
      ImageList controlImages = new ImageList();
      controlImages.ImageSize = new Size( 32, 32 );
      ImageList parentImages = new ImageList();
      FontItem item = new FontItem( "a" );
      TestItem parent = new TestItem( "parent" );
      FontItem child = new FontItem( "child" );
      parent.Items.Add( child );
      parent.ItemsImageList = parentImages;

      using( Host host = new Host( item, parent ) )
      {
        host.Control.ItemsImageList = controlImages;
        Assert.Same( controlImages, item.ImageList );
        // The control's 32-pixel image list widens the item to 50 + 32 = 82, while the child of
        // parent takes its images from parent's ItemsImageList.
        Assert.Equal( 82, item.Bounds.Width );
        Assert.Same( parentImages, child.ImageList );

        // Each of the four image index setters rejects -2.
        Assert.Throws<ArgumentOutOfRangeException>( delegate { item.ImageIndex = -2; } );
        Assert.Throws<ArgumentOutOfRangeException>( delegate { item.OverImageIndex = -2; } );
        Assert.Throws<ArgumentOutOfRangeException>( delegate { item.DownImageIndex = -2; } );
        Assert.Throws<ArgumentOutOfRangeException>( delegate { item.DisabledImageIndex = -2; } );
      }
    }

    [Fact]
    public void DropDownShowsTheChildrenUntilClosed()
    {
      MenuItem menu = new MenuItem();
      TestItem child = new TestItem( "child" );
      menu.Items.Add( child );
      string log = "";
      menu.OpeningDropDown += delegate { log += "open "; };
      menu.DropDownClosed += delegate { log += "closed "; };
      child.Click += delegate( object sender, SmartItemClickEventArgs e ) { log += e.ClickSource + " "; };

      using( Host host = new Host( menu ) )
      {
        // Pressing the menu opens its drop-down, and the child's ParentSmartControl becomes the
        // drop-down's own control.
        host.Press( 10, 10 );
        SmartControl dropDown = child.ParentSmartControl;
        Assert.NotSame( host.Control, dropDown );
        Assert.True( dropDown.FindForm().Visible );
        Assert.Same( menu, host.Control.Items.DroppedDownItem );

        // Input goes straight to the drop-down's control because it is a separate control from the
        // host's.
        Host.Call( dropDown, "OnMouseMove", new MouseEventArgs( MouseButtons.None, 0, 10, 10, 0 ) );
        Assert.True( child.HasMouseOver );
        // Clicking the child closes and disposes the drop-down, and the child's items go back to
        // the host's control without hover.
        Press( dropDown, 10, 10 );
        Assert.True( dropDown.IsDisposed );
        Assert.Same( host.Control, child.ParentSmartControl );
        Assert.False( child.HasMouseOver );

        // The drop-down closes in three ways: a press outside it, CloseDropDown, or a press on the
        // menu itself. OpenDropDown raises OpeningDropDown too, which gives the four "open"
        // entries.
        menu.OpenDropDown();
        host.Press( 100, 100 );
        Assert.Null( host.Control.Items.DroppedDownItem );
        menu.OpenDropDown();
        menu.CloseDropDown();
        Assert.Null( host.Control.Items.DroppedDownItem );
        menu.OpenDropDown();
        host.Press( 10, 10 );
        Assert.Null( host.Control.Items.DroppedDownItem );
        Assert.Equal( "open Mouse closed open closed open closed open closed ", log );
        // HitTest requires an item that is attached to a control.
        Assert.Throws<InvalidOperationException>( delegate { new TestItem( "detached" ).HitTest(); } );
      }
    }

    [Fact]
    public void DropDownKeepsItsKeysAttributesAndNestedDropDowns()
    {
      StickyMenuItem sticky = new StickyMenuItem();
      TestItem child = new TestItem( "child" );
      MenuItem nested = new MenuItem();
      nested.Items.Add( new TestItem( "grandchild" ) );
      sticky.Items.Add( child );
      sticky.Items.Add( nested );
      string log = "";
      nested.DropDownClosed += delegate { log += "nested "; };
      sticky.DropDownClosed += delegate { log += "sticky "; };
      child.KeyDown += delegate { log += "key "; };

      using( Host host = new Host( sticky ) )
      {
        sticky.OpenDropDown();
        // Because of the sticky attribute, a press outside and a press on the child both leave the
        // drop-down open.
        host.Press( 100, 100 );
        SmartControl dropDown = child.ParentSmartControl;
        Press( dropDown, 10, 5 );
        Assert.Same( sticky, host.Control.Items.DroppedDownItem );
        Host.Call( dropDown, "OnKeyDown", new KeyEventArgs( Keys.A ) );
        // y 25 falls within the second, nested item, so the press opens the nested drop-down
        // inside this one.
        Press( dropDown, 10, 25 );
        Assert.Same( nested, dropDown.Items.DroppedDownItem );
        // Closing the outer drop-down closes the nested one first, which gives "nested" before
        // "sticky".
        sticky.CloseDropDown();
        Assert.Equal( "key nested sticky ", log );
      }
    }

    /// <summary>
    /// Items are validated as SmartItem, which has no [LicenseProvider]: the test puts a refusing provider in the
    /// LicenseManager's provider cache for that type (s_providers in Mono, providers in .NET Framework).
    /// </summary>
    [Fact]
    public void EveryItemIsCheckedByTheLicenseManager()
    {
      // Constructing an item first ensures the LicenseManager's provider cache exists before it is
      // read.
      new TestItem( "licensed" );
      FieldInfo field = typeof( LicenseManager ).GetField( "s_providers", BindingFlags.Static | BindingFlags.NonPublic );

      if( field == null )
        field = typeof( LicenseManager ).GetField( "providers", BindingFlags.Static | BindingFlags.NonPublic );

      Hashtable providers = ( Hashtable )field.GetValue( null );
      providers[ typeof( SmartItem ) ] = new RefusingProvider();

      try
      {
        Assert.Throws<LicenseException>( delegate { new TestItem( "refused" ); } );
      }
      finally
      {
        // Removed in finally so that items built by later tests are not refused.
        providers.Remove( typeof( SmartItem ) );
      }
    }

    /// <summary>
    /// Moves before pressing so the item under the pointer is hovered when the down and up arrive,
    /// as in a real click.
    /// </summary>
    private static void Press( Control control, int x, int y )
    {
      MouseEventArgs args = new MouseEventArgs( MouseButtons.Left, 1, x, y, 0 );
      Host.Call( control, "OnMouseMove", args );
      Host.Call( control, "OnMouseDown", args );
      Host.Call( control, "OnMouseUp", args );
    }
  }
}
