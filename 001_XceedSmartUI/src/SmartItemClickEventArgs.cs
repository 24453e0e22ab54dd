/*
 * Click event data: the clicked item, passed to the base, plus a ClickSource telling whether code,
 * a mnemonic or the mouse raised the click.
 */
namespace Xceed.SmartUI
{
  public class SmartItemClickEventArgs : SmartItemEventArgs
  {
    #region Private Fields

    private ClickSource m_clickSource;
    #endregion Private Fields

    #region Constructors

    public SmartItemClickEventArgs( SmartItem item, ClickSource clickSource )
      : base( item )
    {
      m_clickSource = clickSource;
    }

    #endregion Constructors

    #region Public Properties

    public ClickSource ClickSource
    {
      get
      {
        return m_clickSource;
      }
    }

    #endregion Public Properties
  }
}
