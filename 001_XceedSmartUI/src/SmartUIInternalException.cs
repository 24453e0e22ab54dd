/*
 * An Exception subclass that is built from a message alone.
 */
namespace Xceed.SmartUI
{
  using System;

  public class SmartUIInternalException : Exception
  {
    #region Constructors

    public SmartUIInternalException( string message )
      : base( message )
    {
    }

    #endregion Constructors
  }
}
