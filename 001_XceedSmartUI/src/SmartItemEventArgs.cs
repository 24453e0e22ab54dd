/*
 * Event data naming the single SmartItem an event concerns; the item is set once at construction
 * and can only be read afterwards.
 */
namespace Xceed.SmartUI
{
  using System;

  public class SmartItemEventArgs : EventArgs
  {
    #region Private Fields

    private SmartItem m_item;
    #endregion Private Fields

    #region Constructors

    public SmartItemEventArgs( SmartItem item )
    {
      m_item = item;
    }

    #endregion Constructors

    #region Public Properties

    public SmartItem Item
    {
      get
      {
        return m_item;
      }
    }

    #endregion Public Properties
  }
}
