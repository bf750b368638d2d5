using System;
using System.Diagnostics;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using DMFUtilities;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.WPFExtensions.Commands;
using RallaVik.DMF.WPFExtensions.Controls;
using RallaVik.DMF.WPFExtensions.Events;

namespace RallaVik.DMF.WPFExtensions.Utilities
{
    /// <summary>
    /// Licence checks of a location (through the local service's server licence) and of a 365 tenant.
    /// A location without a valid DMF product licence shows the licence information bar on the control.
    /// This build has no licensing web service: tenants are never found there.
    /// </summary>
    public static class LicenseUtility
    {
        public static async Task<bool> IsLicenseForLocationAsync(FrameworkElement control, string url)
        {
            var licence = await GetLicenceAsync(url, false);
            bool licensed = licence?.GetValidProducts(DMFApplication.GetValidLicenceCodes()).Any() == true;
            if (!licensed)
            {
                await ShowUnlicensedAsync(control);
            }

            return licensed;
        }

        /// <summary>
        /// True when the location has no valid licence (information bar shown) or its licence is
        /// expiring (the local service shows its balloon).
        /// </summary>
        public static async Task<bool> IsExpiringOrUnLicensedAsync(FrameworkElement control, string url)
        {
            var codes = DMFApplication.GetValidLicenceCodes();
            var licence = await GetLicenceAsync(url, false);
            if (licence?.GetValidProducts(codes, false).Any() == true)
            {
                return false;
            }

            if (licence?.GetValidProducts(codes).Any() == true)
            {
                LocalServiceClient.LocalServiceNoCallback.RunOnChannel(service => service.ShowLicenseExpiringOrExpiredBalloon(codes, licence));
            }
            else
            {
                await ShowUnlicensedAsync(control);
            }

            return true;
        }

        public static async Task RefreshLicensesAsync(FileList fileList)
        {
            string url = fileList.GetUrlForLicenseCheck();
            await GetLicenceAsync(url, true);
            if (await IsLicenseForLocationAsync(fileList, url))
            {
                await DMFApplication.JoinableTaskFactory.SwitchToMainThreadAsync();
                fileList.RaiseEvent(new RoutedEventArgs(InformationPanelEvents.HideEvent, fileList));
            }
        }

        public static void ContactUs()
        {
            Process.Start(DMFSettings.Current.ContactUsPath.Value);
        }

        public static Task<TenantStatus> CheckTenantAsync(Guid tenantId, double timeout)
        {
            return Task.FromResult(TenantStatus.NotFound);
        }

        public static async Task<EvaluationLicense> GetEvaluationLicenseAsync(Guid tenantId, Guid userId)
        {
            EvaluationLicense licence = null;
            await ServiceClient.LocalServiceAsync.RunOnChannelAsync(async service =>
                licence = await service.GetExistingEvaluationLicenseAsync(tenantId, userId, DMFApplication.GetValidLicenceCodes().First()));
            return licence;
        }

        /// <summary>
        /// -1 without an evaluation licence or once it has expired.
        /// </summary>
        public static int GetEvaluationLicenseDaysRemaining(EvaluationLicense licence)
        {
            if (licence == null || licence.ExpiryDate < DateTimeOffset.Now)
            {
                return -1;
            }

            return (int)(licence.ExpiryDate - DateTimeOffset.Now).TotalDays;
        }

        private static async Task<RallaVikLicence> GetLicenceAsync(string url, bool refresh)
        {
            if (string.IsNullOrWhiteSpace(url))
            {
                return null;
            }

            return await Task.Run(() =>
            {
                RallaVikLicence licence = null;
                try
                {
                    string farmUrl = ServerCollection.Current[DMFStringProcessing.GetPathAuthority(url)]?.path?.ToString() ?? url;
                    LocalServiceClient.LocalServiceNoCallback.RunOnChannel(service =>
                        licence = service.GetRallaVikLicence(DMFApplication.GetValidLicenceCodes(), farmUrl, refresh, null));
                }
                catch (Exception ex)
                {
                    DMFUtilities.Trace.WriteWarning($"No licence for {url}: {ex.Message}");
                }

                return licence;
            });
        }

        private static async Task ShowUnlicensedAsync(FrameworkElement control)
        {
            if (control == null)
            {
                return;
            }

            await DMFApplication.JoinableTaskFactory.SwitchToMainThreadAsync();
            var codes = string.Join(", ", DMFApplication.GetValidLicenceCodes());
            control.RaiseEvent(new InformationPanelRoutedEventArgs(InformationPanelEvents.ShowEvent, control,
                new InformationPanelModel(DMFLanguageCentre._Licensing(), DMFLanguageCentre._NoProductLicenseForCodes(codes),
                    DMFLanguageCentre._RefreshLicencesButtonText(), InfoBarCommands.RefreshLicenses, control)));
        }
    }
}
