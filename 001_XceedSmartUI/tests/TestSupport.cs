/*
 * Supplies the helpers for the SmartUI facts: TestItem, a concrete item, and Host, which shows a
 * form holding one SmartControl. A fact can draw the Host's control to a bitmap or invoke its
 * protected event handlers by reflection. Facts create a Host in a using block, so the form and
 * its control are disposed at the end.
 */
namespace Xceed.SmartUI.Tests
{
  using System;
  using System.Drawing;
  using System.Reflection;
  using System.Windows.Forms;

  using Xceed.SmartUI;

  /// <summary>
  /// The small concrete item a caller writes: it fills its bounds with Fill and has a fixed size.
  /// </summary>
  public class TestItem : SmartItem
  {
    /// <summary>
    /// CalculateSize returns this value unchanged, so layout uses exactly this size whatever the
    /// font or text.
    /// </summary>
    public Size Size = new Size( 50, 20 );
    public Color Fill = Color.Empty;

    public TestItem( string text )
      : base( text )
    {
    }

    protected override void PaintForeground( SmartItemPaintEventArgs e )
    {
      if( !this.Fill.IsEmpty )
        e.SmartPaint.FillRectangle( this.Fill, e.Bounds );
    }

    protected override Size CalculateSize( Graphics graphics, Font font, StringFormat format )
    {
      return this.Size;
    }
  }

  /// <summary>
  /// A shown form holding one SmartControl at 0,0, and the control's own protected handlers.
  /// </summary>
  public sealed class Host : IDisposable
  {
    public readonly Form Form = new Form();
    public readonly SmartControl Control = new SmartControl();

    public Host( params SmartItem[] items )
    {
      this.Form.ClientSize = new Size( 200, 150 );
      this.Control.Bounds = new Rectangle( 0, 0, 200, 150 );
      this.Form.Controls.Add( this.Control );
      // The form is shown before any item is added, so the items join a control that is already on
      // screen.
      this.Form.Show();

      foreach( SmartItem item in items )
        this.Control.Items.Add( item );
    }

    public Bitmap Draw()
    {
      Bitmap bitmap = new Bitmap( this.Control.Width, this.Control.Height );
      this.Control.DrawToBitmap( bitmap, new Rectangle( Point.Empty, bitmap.Size ) );
      return bitmap;
    }

    public static object Call( Control control, string handler, params object[] args )
    {
      Type type = control.GetType();
      MethodInfo method = null;

      // Walks from the runtime type up through its base types. DeclaredOnly limits each step to
      // one class, so the first match is the most derived declaration of that handler.
      while( method == null )
      {
        method = type.GetMethod( handler, BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.DeclaredOnly );
        type = type.BaseType;
      }

      return method.Invoke( control, args );
    }

    public void Mouse( string handler, int x, int y )
    {
      Call( this.Control, handler, new MouseEventArgs( MouseButtons.Left, 1, x, y, 0 ) );
    }

    /// <summary>
    /// Replays a click as a move to the point, followed by a down and an up there.
    /// </summary>
    public void Press( int x, int y )
    {
      this.Mouse( "OnMouseMove", x, y );
      this.Mouse( "OnMouseDown", x, y );
      this.Mouse( "OnMouseUp", x, y );
    }

    public void Dispose()
    {
      this.Form.Dispose();
    }
  }
}
