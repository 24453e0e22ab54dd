namespace Xceed.SmartUI
{
  using System.Collections;

  /// <summary>
  /// A read-only list of the items of a collection, built when it is made.
  /// </summary>
  public class SmartItemList : IEnumerable
  {
    #region EnumeratorType Nested Type

    public enum EnumeratorType
    {
      VisibleSmartItems
    }

    #endregion EnumeratorType Nested Type

    #region Constructors

    public SmartItemList()
    {
    }

    /// <summary>
    /// VisibleSmartItems keeps the items whose IsVisible is true.
    /// </summary>
    public SmartItemList( SmartItemCollection collection, EnumeratorType type )
    {
      foreach( SmartItem item in collection )
      {
        if( item.IsVisible )
          m_items.Add( item );
      }
    }

    #endregion Constructors

    #region Public Properties

    public int Count
    {
      get
      {
        return m_items.Count;
      }
    }

    public SmartItem this[ int index ]
    {
      get
      {
        return ( SmartItem )m_items[ index ];
      }
    }

    #endregion Public Properties

    public IEnumerator GetEnumerator()
    {
      return m_items.GetEnumerator();
    }

    #region Private Fields

    private ArrayList m_items = new ArrayList();

    #endregion Private Fields
  }
}
