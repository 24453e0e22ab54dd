/*
 * Builds a small window whose SmartControl shows two text items, a drop-down menu with two colour
 * items and an item carrying a TextBox, and writes each clicked item's text into the form's
 * caption. TextItem paints and measures an image followed by its text. MenuItem adds only a
 * DropDown attribute that names Form as its drop-down window. TextBoxItem keeps TextItem's
 * painting but supplies a TextBox through CreateVirtualControl and reports a fixed size. Main adds
 * all items and wires the Click handlers before it starts the message loop.
 */
namespace Xceed.SmartUI.Example
{
  using System;
  using System.Drawing;
  using System.Windows.Forms;

  using Xceed.SmartUI;
  using Xceed.SmartUI.Attributes;
  using Xceed.SmartUI.VirtualControls;

  /// <summary>
  /// An item as a caller writes it: its image, then its text.
  /// </summary>
  public class TextItem : SmartItem
  {
    public TextItem( string text, int imageIndex )
      : base( text, imageIndex )
    {
    }

    protected override void PaintForeground( SmartItemPaintEventArgs e )
    {
      // The hover font and colour replace the normal ones only while the mouse is over the item,
      // and OverForeColor is used only when it is not Color.Empty.
      Font font = this.HasMouseOver ? this.OverFont : this.Font;
      Color color = ( this.HasMouseOver && !this.OverForeColor.IsEmpty ) ? this.OverForeColor : this.ForeColor;

      if( this.Selected )
        e.SmartPaint.FillRectangle( SystemColors.Highlight, e.Bounds );

      // The image is drawn only with an image list and an index of 0 or more, so TextBoxItem,
      // which passes -1, draws no image.
      if( this.ImageList != null && this.ImageIndex >= 0 )
        e.Graphics.DrawImage( this.ImageList.Images[ this.ImageIndex ], 2, 2 );

      using( SolidBrush brush = new SolidBrush( color ) )
      using( StringFormat format = new StringFormat() )
      {
        // Show draws the character after '&' underlined and hides the '&', so "&Open" appears as
        // Open with the O underlined.
        format.HotkeyPrefix = System.Drawing.Text.HotkeyPrefix.Show;
        // Text starts 4 units right of the image width, whatever size the image actually has.
        e.Graphics.DrawString( this.Text, font, brush, this.ImageSize.Width + 4, 2, format );
      }
    }

    protected override Size CalculateSize( Graphics graphics, Font font, StringFormat format )
    {
      Size textSize = Size.Ceiling( graphics.MeasureString( this.Text, font, PointF.Empty, format ) );
      // With a 16x16 image and text measured as 40x15, the size is 16+40+8 = 64 wide and max(16,
      // 15)+4 = 20 high.
      return new Size( this.ImageSize.Width + textSize.Width + 8, Math.Max( this.ImageSize.Height, textSize.Height ) + 4 );
    }
  }

  /// <summary>
  /// Makes plain Form the type of the window opened as this item's drop-down.
  /// </summary>
  [DropDown( typeof( Form ) )]
  public class MenuItem : TextItem
  {
    public MenuItem( string text, int imageIndex )
      : base( text, imageIndex )
    {
    }
  }

  public class TextBoxItem : TextItem
  {
    public TextBoxItem( string text )
      : base( text, -1 )
    {
    }

    protected override VirtualControl CreateVirtualControl()
    {
      TextBox textBox = new TextBox();
      textBox.Text = "Type here";
      return new VirtualControl( textBox );
    }

    protected override Size CalculateSize( Graphics graphics, Font font, StringFormat format )
    {
      // Fixed size for the text box, whatever the text or font.
      return new Size( 160, 24 );
    }
  }

  public class Program
  {
    [STAThread]
    public static void Main()
    {
      Form form = new Form();
      form.Text = "SmartUI example";
      form.ClientSize = new Size( 240, 160 );

      ImageList images = new ImageList();
      // A single blank 16x16 bitmap, so index 0, used by every image item here, is valid.
      images.Images.Add( new Bitmap( 16, 16 ) );

      SmartControl control = new SmartControl();
      control.Dock = DockStyle.Fill;
      control.Borders = new RaisedBorders();
      control.ItemsImageList = images;

      // The '&' makes C this item's mnemonic, and the constructor's 0 is the image index.
      MenuItem menu = new MenuItem( "&Colours", 0 );
      menu.Items.Add( new TextItem( "Red", 0 ) );
      menu.Items.Add( new TextItem( "Green", 0 ) );

      control.Items.Add( new TextItem( "&Open", 0 ) );
      control.Items.Add( new TextItem( "&Save", 0 ) );
      control.Items.Add( menu );
      control.Items.Add( new TextBoxItem( "Name" ) );

      // ShowClicks subscribes only the items present when it runs, so it comes after all Add
      // calls.
      ShowClicks( form, control.Items );
      // The menu's children need their own call because ShowClicks does not walk into child
      // collections.
      ShowClicks( form, menu.Items );

      form.Controls.Add( control );
      Application.Run( form );
    }

    private static void ShowClicks( Form form, SmartItemCollection items )
    {
      foreach( SmartItem item in items )
      {
        item.Click += delegate( object sender, SmartItemClickEventArgs e )
        {
          // The anonymous handler captures the form, so each click, from any level, renames the
          // same window.
          form.Text = "Clicked: " + e.Item.Text;
        };
      }
    }
  }
}
