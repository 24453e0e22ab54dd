/*
 * Class-level attribute with one flag, fixed by the constructor and exposed read-only through
 * IsInternal; nothing in it acts on the flag.
 */
namespace Xceed.SmartUI.Attributes
{
  using System;

  [AttributeUsage( AttributeTargets.Class )]
  public sealed class InternalSmartItemAttribute : Attribute
  {
    #region Private Fields

    private bool m_isInternal;
    #endregion Private Fields

    #region Constructors

    public InternalSmartItemAttribute( bool isInternal )
    {
      m_isInternal = isInternal;
    }

    #endregion Constructors

    #region Public Properties

    public bool IsInternal
    {
      get
      {
        return m_isInternal;
      }
    }

    #endregion Public Properties
  }
}
