/*
 * Class-level attribute that names the form type for an item's drop-down and carries two flags
 * adjusting it. Only the type comes through the constructor; the flags are set as named arguments.
 */
namespace Xceed.SmartUI.Attributes
{
  using System;

  [AttributeUsage( AttributeTargets.Class )]
  public sealed class DropDownAttribute : Attribute
  {
    #region Private Fields

    private Type m_formType;
    /// <summary>
    /// Defaults to true unless the attribute sets it.
    /// </summary>
    private bool m_closeDropDownOnParentMouseDown = true;
    /// <summary>
    /// Defaults to false unless the attribute sets it.
    /// </summary>
    private bool m_lockDropDown = false;
    #endregion Private Fields

    #region Constructors

    /// <summary>
    /// formType is the Form shown as the item's drop-down.
    /// </summary>
    public DropDownAttribute( Type formType )
    {
      m_formType = formType;
    }

    #endregion Constructors

    #region Public Properties

    public Type Type
    {
      get
      {
        return m_formType;
      }
    }

    public bool CloseDropDownOnParentMouseDown
    {
      get
      {
        return m_closeDropDownOnParentMouseDown;
      }
      set
      {
        m_closeDropDownOnParentMouseDown = value;
      }
    }

    public bool LockDropDown
    {
      get
      {
        return m_lockDropDown;
      }
      set
      {
        m_lockDropDown = value;
      }
    }

    #endregion Public Properties
  }
}
