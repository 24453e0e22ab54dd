namespace Xceed.SmartUI
{
  using System;
  using System.ComponentModel;

  internal static class Licenser
  {
    /// <summary>
    /// Hands the check to the framework's component licensing.
    /// </summary>
    internal static void CheckLicense( object instance, Type type )
    {
      LicenseManager.Validate( type, instance );
    }
  }
}
