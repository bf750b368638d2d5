/*
 * Finds the install folder by reading a Location value from the local-machine registry, and when
 * that is blank, by scanning installed Windows Installer products for one whose package
 * UpgradeCode equals a fixed GUID. Registry errors are swallowed for each view, as are errors
 * while reading a package's properties. A registry miss gives an empty string, and so does finding
 * no matching product.
 */
using System;
using System.Linq;
using Microsoft.Deployment.WindowsInstaller;
using Microsoft.Deployment.WindowsInstaller.Package;
using Microsoft.Win32;

namespace RallaVik.DMF.PnpCore.Helpers
{
    public static class InstallLocationHelper
    {
        #region Const

        private const string _locationKeyName = "Location";
        private const string _softwareRoot = @"Software\RallaVik\DMF";
        private const string _upgradeCodeString = "ACEC75EB-81A8-4D1E-9141-79ED8865D44B";
        private const string _upgradePropertyName = "UpgradeCode";

        #endregion Const

        #region Public methods

        /// <summary>
        /// A registry value wins whenever it is not blank; otherwise the package scan's result is
        /// returned as it is.
        /// </summary>
        public static string GetDMFInstallLocation()
        {
            // First try the registry.
            var installLocation = GetInstallLocationFromRegistry();

            if (string.IsNullOrWhiteSpace(installLocation))
            {
                // Also try the installed packages.
                installLocation = GetInstallLocationFromInstalledPackages();
            }

            return installLocation;
        }

        #endregion Public methods

        #region Private methods

        private static string GetInstallLocationFromRegistry()
        {
            // Test the 32-bit view first, then the 64-bit view.
            foreach (var registryView in new[] { RegistryView.Registry32, RegistryView.Registry64 })
            {
                try
                {
                    // Opening the base key with an explicit view bypasses registry redirection, so
                    // both the 32-bit and the 64-bit copies of _softwareRoot can be read whatever
                    // the process bitness; the subkey is opened read-only.
                    using (var key = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, registryView))
                    {
                        using (var subkey = key.OpenSubKey(_softwareRoot, false))
                        {
                            // The empty-string default of GetValue keeps ToString from running on
                            // null when Location is missing, and a blank value moves the loop on
                            // to the next view.
                            if (subkey != null && !String.IsNullOrWhiteSpace(subkey.GetValue(_locationKeyName, string.Empty).ToString()))
                            {
                                return subkey.GetValue(_locationKeyName, string.Empty).ToString();   // The InstallLocation property of the installed package.
                            }
                        }
                    }
                }
                catch (Exception)
                {
                    // Just catch silently.
                }
            }

            return string.Empty;
        }

        private static string GetInstallLocationFromInstalledPackages()
        {
            var upgradeCode = Guid.Parse(_upgradeCodeString);
            // Products are checked in enumeration order until the first match; a product whose
            // code cannot be read compares as Guid.Empty.
            var pi = ProductInstallation.AllProducts.FirstOrDefault(p => GetPackageUpgradeCode(p) == upgradeCode);
            if (pi == null) return string.Empty;
            return pi.InstallLocation;
        }

        /// <summary>
        /// Reads the UpgradeCode property from the product's cached local installer package, which
        /// is opened read-only and disposed right after the read.
        /// </summary>
        private static Guid GetPackageUpgradeCode(ProductInstallation pi)
        {
            var upgradeCode = string.Empty;

            try
            {
                if (!string.IsNullOrWhiteSpace(pi.LocalPackage))
                {
                    using (var installPackage = new InstallPackage(pi.LocalPackage, DatabaseOpenMode.ReadOnly))
                    {
                        upgradeCode = installPackage.Property[_upgradePropertyName];
                    }
                }
            }
            catch(Exception)
            {
                // Just catch silently.
            }

            // Guid.Parse sits outside the try, so an UpgradeCode that is not a GUID throws
            // FormatException up to GetDMFInstallLocation; a blank or unreadable one gives
            // Guid.Empty.
            if (!string.IsNullOrWhiteSpace(upgradeCode))
            {
                return Guid.Parse(upgradeCode);
            }

            return Guid.Empty;
        }

        #endregion Private methods
    }
}
