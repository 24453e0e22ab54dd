/*
 * Signature of item paint handlers, which receive paint data in local coordinates.
 */
namespace Xceed.SmartUI
{
  public delegate void SmartItemPaintEventHandler( object sender, SmartItemPaintEventArgs e );
}
