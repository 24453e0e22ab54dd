namespace Xceed.SmartUI
{
  /// <summary>
  /// Implemented by items whose children show only while they are expanded.
  /// </summary>
  public interface IExpandable
  {
    bool Expanded
    {
      get;
    }
  }
}
