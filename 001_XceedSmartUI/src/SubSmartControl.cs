namespace Xceed.SmartUI
{
  /// <summary>
  /// The control inside a drop-down form: it shows the owner item's Items.
  /// </summary>
  internal class SubSmartControl : SmartControl
  {
    #region Constructors

    public SubSmartControl( SmartItem owner )
      : base( owner.Items )
    {
      m_owner = owner;

      if( owner.Items.Layout == null )
      {
        m_layoutGiven = true;
        owner.Items.Layout = new SmartLayout();
      }
    }

    #endregion Constructors

    #region Internal Properties

    internal SmartItem Owner
    {
      get
      {
        return m_owner;
      }
    }

    internal override SmartControl RootSmartControl
    {
      get
      {
        if( m_owner.RootSmartControl != null )
          return m_owner.RootSmartControl;

        return this;
      }
    }

    #endregion Internal Properties

    #region Internal Methods

    internal override void PaintItemsBackground( SmartPaintEventArgs e )
    {
      m_owner.InvokePaintItemsBackground( e );
    }

    /// <summary>
    /// Gives the owner's Items back to the owner's control, without the layout this control gave them.
    /// </summary>
    internal void ReleaseItems()
    {
      m_owner.Items.SmartControl = null;

      if( m_layoutGiven )
        m_owner.Items.Layout = null;
    }

    #endregion Internal Methods

    #region Private Fields

    private SmartItem m_owner;
    private bool m_layoutGiven; // = false

    #endregion Private Fields
  }
}
