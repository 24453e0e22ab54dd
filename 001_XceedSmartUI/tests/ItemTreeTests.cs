/*
 * Exercises the item tree of a SmartControl through xunit facts. Each fact builds items, places
 * them in a Host and asserts order, indexes, keys, visibility, layout rectangles or scrolling.
 * Every Host control is 200 by 150, so the expected rectangles follow from that size and from
 * items 50 wide and 20 high, unless Item sets another height.
 */
namespace Xceed.SmartUI.Tests
{
  using System;
  using System.Collections;
  using System.Drawing;

  using Xunit;

  using Xceed.SmartUI;

  public class ItemTreeTests
  {
    /// <summary>
    /// An expandable item whose Expanded state is the public Open field, so a fact can open or
    /// close it directly.
    /// </summary>
    private class Folder : TestItem, IExpandable
    {
      public bool Open;

      public Folder( string text )
        : base( text )
      {
      }

      public bool Expanded
      {
        get
        {
          return this.Open;
        }
      }
    }

    /// <summary>
    /// Builds a 50 wide item of the given height, so layout facts get uneven rows.
    /// </summary>
    private static TestItem Item( string text, int height )
    {
      TestItem item = new TestItem( text );
      item.Size = new Size( 50, height );
      return item;
    }

    /// <summary>
    /// Copies any enumeration into an array, since Assert.Equal on arrays compares element by
    /// element.
    /// </summary>
    private static object[] Order( IEnumerable items )
    {
      ArrayList list = new ArrayList();

      foreach( object item in items )
        list.Add( item );

      return list.ToArray();
    }

    [Fact]
    public void AddingAndRemovingItemsBuildsTheTreeAndRenumbers()
    {
      TestItem a = new TestItem( "a" );
      TestItem b = new TestItem( "b" );
      TestItem c = new TestItem( "c" );
      TestItem child = new TestItem( "child" );
      int added = 0;
      int indexChanges = 0;
      // The handlers are attached before the Host adds the items, so the counts cover adding as
      // well as later moves.
      child.AddedToCollection += delegate { added++; };
      c.IndexChanged += delegate { indexChanges++; };

      using( Host host = new Host( a, b, c ) )
      {
        a.Items.Add( child );

        Assert.Equal( 1, added );
        Assert.Same( a, child.ParentItem );
        Assert.Same( host.Control, child.ParentSmartControl );
        Assert.Equal( 2, c.Index );

        // a is selected first so the fact can show that removing the selected item clears the
        // selection.
        host.Control.SelectedItem = a;
        host.Control.Items.Remove( a );

        Assert.Equal( new object[] { b, c }, Order( host.Control.Items ) );
        Assert.Equal( 0, b.Index );
        Assert.Equal( 1, c.Index );
        Assert.Equal( 2, indexChanges );
        Assert.Null( a.ContainingCollection );
        Assert.Null( host.Control.SelectedItem );
        // b is now first, so its bounds start at 0,0 with the default 50 by 20 size.
        Assert.Equal( new Rectangle( 0, 0, 50, 20 ), b.Bounds );
      }
    }

    [Fact]
    public void KeysAreLookedUpAndADuplicateThrows()
    {
      TestItem a = new TestItem( "a" );
      TestItem b = new TestItem( "b" );
      TestItem c = new TestItem( "c" );
      a.Key = "k";
      c.Key = "k";

      using( Host host = new Host( a, b ) )
      {
        SmartItemCollection items = host.Control.Items;

        Assert.Same( a, items[ "k" ] );
        // A key already used in the collection is refused both when it is set on a member and when
        // a keyed item is added.
        Assert.Throws<ArgumentException>( delegate { b.Key = "k"; } );
        Assert.Throws<ArgumentException>( delegate { items.Add( c ); } );

        a.Key = "x";
        b.Key = "k";

        Assert.Same( a, items[ "x" ] );
        Assert.Same( b, items[ "k" ] );

        items.Remove( b );
        a.Key = "k";

        Assert.Same( a, items[ "k" ] );
      }
    }

    [Fact]
    public void IndexMovesAnItemAndPastTheEndGoesLast()
    {
      TestItem a = new TestItem( "a" );
      TestItem b = new TestItem( "b" );
      TestItem c = new TestItem( "c" );

      using( Host host = new Host( a, b, c ) )
      {
        // With three items, index 3 is already past the last slot, so a goes to the end; index 9
        // does the same for b.
        a.Index = 3;
        Assert.Equal( new object[] { b, c, a }, Order( host.Control.Items ) );

        b.Index = 9;
        Assert.Equal( new object[] { c, a, b }, Order( host.Control.Items ) );
        Assert.Equal( 1, a.Index );
        Assert.Equal( new Rectangle( 0, 20, 50, 20 ), a.Bounds );

        host.Control.Items.Sorted = true;
        // Once the collection is sorted, text decides the order and setting Index throws.
        Assert.Throws<InvalidOperationException>( delegate { c.Index = 0; } );
      }
    }

    [Fact]
    public void SortedItemsKeepTextOrderAfterATextChange()
    {
      TestItem a = new TestItem( "a" );
      TestItem b = new TestItem( "b" );
      TestItem c = new TestItem( "c" );

      using( Host host = new Host( c, a ) )
      {
        host.Control.Items.Sorted = true;
        host.Control.Items.Add( b );
        Assert.Equal( new object[] { a, b, c }, Order( host.Control.Items ) );

        a.Text = "d";
        // Renaming a to d moves it behind c, to index 2, two rows down at y 40.
        Assert.Equal( new object[] { b, c, a }, Order( host.Control.Items ) );
        Assert.Equal( 2, a.Index );
        Assert.Equal( new Rectangle( 0, 40, 50, 20 ), a.Bounds );
      }
    }

    [Fact]
    public void ItemsStackInsideTheBorderAndHiddenOnesCloseTheirGap()
    {
      TestItem a = Item( "a", 20 );
      TestItem b = Item( "b", 30 );
      TestItem c = Item( "c", 10 );

      using( Host host = new Host( a, b, c ) )
      {
        // RaisedBorders insets the content by 2 pixels, so a spans y 2 to 22, b spans 22 to 52 and
        // c starts at 52; FitWidthToLayout stretches c to 200 minus 2 on each side, which is 196.
        c.FitWidthToLayout = true;
        host.Control.Borders = new RaisedBorders();

        Assert.Equal( new Rectangle( 2, 22, 50, 30 ), b.DisplayRectangle );
        Assert.Equal( new Rectangle( 2, 52, 196, 10 ), c.DisplayRectangle );

        b.Visible = false;

        // A hidden item gets empty bounds, and c moves up into b's place at y 22.
        Assert.Equal( Rectangle.Empty, b.Bounds );
        Assert.Equal( new Rectangle( 2, 22, 196, 10 ), c.DisplayRectangle );
      }
    }

    [Fact]
    public void ChildrenShowOnlyUnderAVisibleExpandedParent()
    {
      Folder folder = new Folder( "folder" );
      TestItem a = new TestItem( "a" );
      TestItem b = new TestItem( "b" );
      folder.Items.Add( a );
      folder.Items.Add( b );

      using( Host host = new Host( folder ) )
      {
        Assert.False( a.IsVisible );
        Assert.Equal( 0, folder.VisibleItems.Count );

        folder.Open = true;
        b.Visible = false;

        // Opening the folder shows a, while b stays out because its own Visible is false.
        Assert.Equal( new object[] { a }, Order( folder.VisibleItems ) );

        folder.Visible = false;
        Assert.False( a.IsVisible );
      }
    }

    [Fact]
    public void EnsureVisibleScrollsAnItemIntoViewAndNeedsAParent()
    {
      TestItem first = Item( "first", 40 );
      TestItem last = Item( "last", 40 );

      using( Host host = new Host( first, Item( "b", 40 ), Item( "c", 40 ), last ) )
      {
        int scrolls = 0;
        host.Control.Items.ScrollChange += delegate { scrolls++; };
        // The four 40-pixel items stack to 160 pixels in a 150-pixel control. Showing the last one
        // needs a vertical scroll of 10, which brings its bottom to 150 and raises ScrollChange
        // once.
        last.EnsureVisible();

        Assert.Equal( new Point( 0, 10 ), host.Control.Items.OffsetScrollBars );
        Assert.Equal( 150, last.DisplayRectangle.Bottom );
        Assert.Equal( 1, scrolls );

        first.EnsureVisible();
        Assert.Equal( Point.Empty, host.Control.Items.OffsetScrollBars );
      }

      // An item that is in no collection throws from EnsureVisible.
      Assert.Throws<InvalidOperationException>( delegate { new TestItem( "x" ).EnsureVisible(); } );
    }
  }
}
