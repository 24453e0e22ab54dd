/*
 * Where a click came from: code, a mnemonic key or the mouse; SmartControl passes Mouse from its
 * mouse-up handling.
 */
namespace Xceed.SmartUI
{
  public enum ClickSource
  {
    Code,
    Mnemonic,
    Mouse
  }
}
