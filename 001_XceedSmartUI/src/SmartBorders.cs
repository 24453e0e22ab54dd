namespace Xceed.SmartUI
{
  using Xceed.SmartUI.UIStyle;

  public abstract class SmartBorders
  {
    #region Private Fields

    private Margins m_margins;
    private SmartControl m_smartControl = null;
    #endregion Private Fields

    #region Constructors

    /// <summary>
    /// The border's width on each side.
    /// </summary>
    protected SmartBorders( int left, int top, int right, int bottom )
    {
      m_margins = new Margins( left, top, right, bottom );
    }

    #endregion Constructors

    #region Internal Properties

    internal Margins Margins
    {
      get
      {
        return m_margins;
      }
    }

    #endregion Internal Properties

    #region Public Methods

    /// <summary>
    /// Repaints the control that shows these borders; nothing when none does.
    /// </summary>
    public void Refresh()
    {
      if( m_smartControl != null )
        m_smartControl.Refresh();
    }

    #endregion Public Methods

    #region Internal Methods

    /// <summary>
    /// Called by the control that shows these borders, with null when they are removed.
    /// </summary>
    internal void SetSmartControl( SmartControl control )
    {
      m_smartControl = control;
    }

    internal void InvokePaint( SmartPaintEventArgs e )
    {
      this.OnPaint( e );
    }

    #endregion Internal Methods

    protected virtual void OnPaint( SmartPaintEventArgs e )
    {
    }
  }
}
