/*
 * Four side widths, fixed at construction and read-only afterwards. SmartItemCollection subtracts
 * Left+Right and Top+Bottom from the room available to items, and shifts the items' origin by Left
 * and Top.
 */
namespace Xceed.SmartUI.UIStyle
{
  public class Margins
  {
    #region Private Fields

    private int m_left;
    private int m_top;
    private int m_right;
    private int m_bottom;
    #endregion Private Fields

    #region Constructors

    /// <summary>
    /// The values are stored as given, without any range check.
    /// </summary>
    public Margins( int left, int top, int right, int bottom )
    {
      m_left = left;
      m_top = top;
      m_right = right;
      m_bottom = bottom;
    }

    #endregion Constructors

    #region Public Properties

    public int Left
    {
      get
      {
        return m_left;
      }
    }

    public int Top
    {
      get
      {
        return m_top;
      }
    }

    public int Right
    {
      get
      {
        return m_right;
      }
    }

    public int Bottom
    {
      get
      {
        return m_bottom;
      }
    }

    #endregion Public Properties
  }
}
