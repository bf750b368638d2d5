/*
 * Finds where executables live and gets the local service running. The assembly folder is tried
 * first. Next comes the registry under HKLM, in the 32-bit view and then the 64-bit view, and last
 * the installed Windows Installer products matched by upgrade code. StartProcess launches a named
 * executable from those locations. The EnsureLocalServiceReady overloads call the service's
 * CheckReady in a loop until it succeeds or the token cancels, and report the outcome as true or
 * false.
 */
using System;
using System.Linq;
using System.IO;
using System.Reflection;
using Microsoft.Win32;
using Microsoft.Deployment.WindowsInstaller;
using Microsoft.Deployment.WindowsInstaller.Package;
using Package = Microsoft.Deployment.WindowsInstaller.Package;
using System.Threading.Tasks;
using System.Threading;

namespace RallaVik.DMF.ServiceProxy.Utilities
{
    public static class ServiceUtility
    {
        /// <summary>
        /// Subkey read under HKEY_LOCAL_MACHINE in GetInstallLocationFromRegistry.
        /// </summary>
        private const string InstallRootKey = @"Software\RallaVik\DMF";

        public static TimeSpan DefaultLocalServiceReadyTimeout { get; } = TimeSpan.FromMinutes(2);

        public static string GetAssemblyPath()
        {
            if (File.Exists(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "RallaVik.DMF.dll")))
            {
                return AppDomain.CurrentDomain.BaseDirectory;
            }

            // Falls back to this assembly's own folder when the app base folder does not contain
            // RallaVik.DMF.dll.
            return Assembly.GetExecutingAssembly().Location.Substring(0, Assembly.GetExecutingAssembly().Location.LastIndexOf(Path.DirectorySeparatorChar));
        }

        /// <summary>
        /// The 64-bit view is tried only when the 32-bit attempt throws. A missing key or a blank
        /// Location in the 32-bit view returns an empty string without checking the 64-bit view.
        /// </summary>
        public static string GetInstallLocationFromRegistry()
        {
            try
            {
                RegistryKey key = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry32).OpenSubKey(InstallRootKey);
                if (key != null)
                {
                    // GetValue is given "" as its default, so a missing Location value becomes an
                    // empty string instead of null.
                    if (!string.IsNullOrWhiteSpace(key.GetValue("Location", "").ToString()))
                    {
                        return key.GetValue("Location", "").ToString();
                    }

                    return string.Empty;
                }

                return string.Empty;
            }
            catch
            {
                try
                {
                    RegistryKey key = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry64).OpenSubKey(InstallRootKey);
                    if (key != null)
                    {
                        if (!string.IsNullOrWhiteSpace(key.GetValue("Location", "").ToString()))
                        {
                            return key.GetValue("Location", "").ToString();
                        }

                        return string.Empty;
                    }

                    return string.Empty;
                }
                catch
                {
                    return string.Empty;
                }
            }
        }

        public static string GetDMFInstallLocation()
        {
            var location = GetInstallLocationFromRegistry();
            // Used only when the registry gives no location; each installed product's package is
            // opened until one has a matching UpgradeCode.
            if (string.IsNullOrWhiteSpace(location))
            {
                Guid upgradeCode = Guid.Parse(@"ACEC75EB-81A8-4D1E-9141-79ED8865D44B");
                var dmfInstall = ProductInstallation.AllProducts.FirstOrDefault(p => GetPackageUpgradeCode(p) == upgradeCode);

                // Empty when no installed product matches or the matching product reports no
                // location.
                return dmfInstall?.InstallLocation ?? string.Empty;
            }

            return location;
        }

        /// <summary>
        /// Reads UpgradeCode from the product's cached local package, opened read-only. A missing
        /// package or any read error gives Guid.Empty. Parsing is outside the try block, so only
        /// read errors are absorbed.
        /// </summary>
        private static Guid GetPackageUpgradeCode(ProductInstallation pi)
        {
            string result = string.Empty;

            try
            {
                if (pi.LocalPackage != null)
                {
                    using (InstallPackage installPackage = new InstallPackage(pi.LocalPackage, DatabaseOpenMode.ReadOnly))
                    {
                        result = installPackage.Property["UpgradeCode"];
                    }
                }
            }
            catch { }

            if (string.IsNullOrEmpty(result))
                return Guid.Empty;

            return Guid.Parse(result);
        }

        /// <summary>
        /// Prefers the copy next to the assembly path. When the install location is empty,
        /// Path.Combine returns just the executable name.
        /// </summary>
        public static void StartProcess(string dmfExeName)
        {
            if (File.Exists(Path.Combine(GetAssemblyPath(), dmfExeName)))
            {
                System.Diagnostics.Process.Start(Path.Combine(GetAssemblyPath(), dmfExeName));
            }
            else
            {
                System.Diagnostics.Process.Start(Path.Combine(GetDMFInstallLocation(), dmfExeName));

            }
        }


        /// <summary>
        /// Start the local service (if not already running). Try and ping the service within the timeout.
        /// </summary>
        /// <param name="timeout">The maxium amount of time to wait for teh local service to become ready</param>
        /// <returns>True is service if online, otherwise, false.</returns>
        public async static Task<bool> EnsureLocalServiceReadyAsync(TimeSpan timeout)
        {
            // The token source cancels after the timeout; any exception, cancellation included,
            // turns into a false result.
            using (var cancellation = new CancellationTokenSource(timeout))
            {
                try
                {
                    await EnsureLocalServiceReadyAsync(cancellation.Token);
                    return true;
                }
                catch
                {
                    // no-op
                }
            }

            return false;
        }

        /// <summary>
        /// Start the local service (if not already running). Try and ping the service within the timeout.
        /// </summary>
        /// <param name="timeout">The maxium amount of time to wait for teh local service to become ready</param>
        /// <returns>True is service if online, otherwise, false.</returns>
        public static bool EnsureLocalServiceReady(TimeSpan timeout)
        {
            using (var cancellation = new CancellationTokenSource(timeout))
            {
                try
                {
                    // Wait with the token throws once the timeout passes, even while the inner
                    // task is still blocked in a service call.
                    EnsureLocalServiceReadyAsync(cancellation.Token).Wait(cancellation.Token);
                    return true;
                }
                catch
                {
                    // no-op
                }
            }

            return false;
        }

        /// <summary>
        /// Retries at once with no delay between attempts. Cancellation is checked at the start of
        /// each pass, so a RunOnChannel call already in progress is not interrupted. Passing the
        /// token to Task.Run keeps the loop from starting if it is already cancelled.
        /// </summary>
        public async static Task EnsureLocalServiceReadyAsync(CancellationToken cancellationToken)
        {
            // perform IsReady action against localservice
            await Task.Run(() =>
            {
                while (true)
                {
                    cancellationToken.ThrowIfCancellationRequested();
                    try
                    {
                        ServiceClient.LocalServiceAsync.RunOnChannel(proxy =>
                        {
                            proxy.CheckReady();
                        });

                        // The first CheckReady that returns without throwing ends the loop.
                        break;
                    }
                    catch { }
                }
            }, cancellationToken);
        }
     }
}
