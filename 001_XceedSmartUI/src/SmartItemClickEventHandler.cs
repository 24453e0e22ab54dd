/*
 * Handler signature for events that carry a SmartItemClickEventArgs.
 */
namespace Xceed.SmartUI
{
  public delegate void SmartItemClickEventHandler( object sender, SmartItemClickEventArgs e );
}
