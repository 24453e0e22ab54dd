/*
 * Class-level attribute with a single flag, set once by the constructor and read back through
 * ActiveInDesigner; nothing in it acts on the flag itself.
 */
namespace Xceed.SmartUI.Attributes
{
  using System;

  [AttributeUsage( AttributeTargets.Class )]
  public sealed class ActiveInDesignerAttribute : Attribute
  {
    #region Private Fields

    private bool m_activeInDesigner;
    #endregion Private Fields

    #region Constructors

    public ActiveInDesignerAttribute( bool activeInDesigner )
    {
      m_activeInDesigner = activeInDesigner;
    }

    #endregion Constructors

    #region Public Properties

    public bool ActiveInDesigner
    {
      get
      {
        return m_activeInDesigner;
      }
    }

    #endregion Public Properties
  }
}
