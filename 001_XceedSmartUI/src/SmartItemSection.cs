/*
 * Names two item sections: the inside and the drop-down.
 */
namespace Xceed.SmartUI
{
  public enum SmartItemSection
  {
    Inside,
    DropDown
  }
}
