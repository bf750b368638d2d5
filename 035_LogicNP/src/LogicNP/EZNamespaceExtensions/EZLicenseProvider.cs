using System;
using System.ComponentModel;
using NativeInterop;

namespace LogicNP.EZNamespaceExtensions {
  /// <summary>
  /// License provider to satisfy namespace extension licensing
  /// </summary>
  public class EZLicenseProvider : LicenseProvider {

    /// <summary>
    /// Constructs a new EZLicenseProvider instance
    /// </summary>
    public EZLicenseProvider() {
    }

    /// <summary>
    /// Retrieves the license instance
    /// </summary>
    public override License GetLicense(LicenseContext context, Type type, object instance, bool allowExceptions) {
      // Design-time use stores the key from LicenseKeyStore against NSEFolder, so it is embedded
      // in the built application's license resources.
      if (context.UsageMode == LicenseUsageMode.Designtime) {
        // The argument 9175 is passed to LicenseKeyStore unchanged.
        string key = LicenseKeyStore.GetString(9175);
        context.SetSavedLicenseKey(typeof(NSEFolder), key);
      } else
        context.GetSavedLicenseKey(typeof(NSEFolder), null);

      // Every call returns a license, whatever the mode, so validation never throws here even when
      // allowExceptions is true.
      return new EZLicense();
    }
  }

  /// <summary>
  /// License instance to control the shell extension license on demand
  /// </summary>
  public class EZLicense : License {

    /// <summary>
    /// Constructs a new EZLicense instance
    /// </summary>
    public EZLicense() {
    }

    /// <summary>
    /// Obtains the license key
    /// </summary>
    public override string LicenseKey {
      // The key is always an empty string; the saved key is held by the license context, not by
      // this object.
      get { return ""; }
    }

    /// <summary>
    /// Disposes the license instance
    /// </summary>
    public override void Dispose() {
    }
  }
}
