/*
 * Works out and exposes the licence status of one server for WPF binding. Setting Server, changing
 * the server's path, a matching sign-in event or the recheck command all start CheckLicenceAsync.
 * That method cancels any earlier check, optionally waits to debounce, and validates the URL. For
 * Lite servers it first asks for tenant status and evaluation days; otherwise it fetches the
 * licence through the local service. The resulting Status is then chosen from the licence
 * products, the evaluation days and the root site's HTTP status. Every property setter raises
 * PropertyChanged so bound views refresh.
 */
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.ServiceTypes.ServiceContracts;
using RallaVik.DMF.Utilities.DMFExtensions;
using RallaVik.DMF.WPFExtensions.Commands;
using static RallaVik.DMF.WPFExtensions.Events.AggregatedEvents;
using RallaVik.DMF.WPFExtensions.Controls;
using RallaVik.DMF.WPFExtensions.Utilities;
using RallaVik.DMF.WPFExtensions.Windows.Dialogs.ViewModel;
using RallaVik.SharePoint.WebServices.DMF;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Diagnostics.CodeAnalysis;
using System.Linq;
using System.Net;
using System.Runtime.CompilerServices;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Input;

namespace RallaVik.DMF.WPFExtensions
{

    public class LicenceStatusViewModel : INotifyPropertyChanged
    {
        private LicenceStatus _status = LicenceStatus.InvalidPath;
        /// <summary>
        /// A value of -1 means no evaluation; IsEvaluationLicenseActive tests for more than -1, so
        /// 0 remaining days still counts as active.
        /// </summary>
        private int _remainingEvaluationDaysCounter = -1;

        private Server _server;
        private RallaVikLicence _licence;
        /// <summary>
        /// Each new check cancels the previous source, which stops that check's pending delay or
        /// licence fetch.
        /// </summary>
        private CancellationTokenSource _tokenSource;
        /// <summary>
        /// Stays false until the first check gets past its delay step, so the very first check
        /// never waits.
        /// </summary>
        private bool _isInit;
        private Guid _tenantId;
        private RelayCommand _activateCommand;
        private RelayCommand _recheckCommand;
        private RelayCommand _moreNoAccessInfoCommand;
        private bool _isLoading;

        public event PropertyChangedEventHandler PropertyChanged;

        [SuppressMessage("ReSharper", "UnusedMember.Global")]
        [SuppressMessage("ReSharper", "UnusedAutoPropertyAccessor.Global")]
        public DependencyObject Owner { get; set; }
        enum RootSitePermissionStatus
        {
            Ok,
            Unknown,
            NotFound,
            Unauthorized
        }

        public LicenceStatusViewModel()
        {
            Status = LicenceStatus.Unknown;
            // On sign-in to the server whose path equals this Server's path, the handler re-checks
            // with no delay and blocks until that check ends.
            DMFApplication.SubscribeToEvent<UserSignInEventArgs>(e => { Task.Run(() => CheckLicenceAsync(0)).Wait(); }, matchPredicate: e => e.Server.Path == Server.path);

        }

        public ICommand ActivateCommand =>
            _activateCommand ?? (_activateCommand = new RelayCommand(x => Activate()));

        public ICommand RecheckCommand =>
            _recheckCommand ?? (_recheckCommand = new RelayCommand(async x =>
            {
                // A delay of 0 makes a manual recheck skip the debounce.
                await CheckLicenceAsync(0).ConfigureAwait(false);
            }));

        public ICommand NoAccessInfoCommand =>
            _moreNoAccessInfoCommand ?? (_moreNoAccessInfoCommand = new RelayCommand(x =>
            {
                Process.Start("https://support.example/link/support/permissions/");
            }));

        void Activate()
        {
            // TenantId is only filled by the Lite-server branch of a check and is reset to Empty
            // at each check's start, so activation needs a finished Lite resolution.
            if (!IsLiteServer || TenantId == Guid.Empty) return;
            var path = Server.path.GetComponents(UriComponents.SchemeAndServer, UriFormat.SafeUnescaped);
            Process.Start($"https://licensing.example/account/login/?loginaction=activatetenant&tenantid={TenantId}&tenanturl={path}");
        }

        public Server Server
        {
            get => _server;
            set
            {
                // The handler is moved from the old server to the new one, so changes on a
                // replaced server no longer reach this view model.
                if (_server != null)
                {
                    _server.PropertyChanged -= OnServerPropertyChanged;
                }

                _server = value;

                if (_server != null)
                {
                    _server.PropertyChanged += OnServerPropertyChanged;
                }

                OnPropertyChanged("Server");

                // The check is started without awaiting it; after the first check it uses the
                // default 1500 ms debounce.
                if (Server != null && !Server.isNew)
                {
                    CheckLicenceAsync().ConfigureAwait(false);
                }
            }
        }

        public string LicenceStatusCommandTextActivate => Convert.ToString(Application.Current.Resources["_DMF_LicenceStatusCommandActivate"]);
        public string LicenceStatusCommandTextRecheck => Convert.ToString(Application.Current.Resources["_DMF_LicenceStatusCommandRecheck"]);
        public string LicenceStatusCommandTextNoAccess => Convert.ToString(Application.Current.Resources["_DMF_LicenceStatusCommandNoAccess"]);
        /// <summary>
        /// A null IsLite counts as not Lite.
        /// </summary>
        bool IsLiteServer => Server?.IsLite != null && Server.IsLite.Value;

        public RallaVikLicence Licence
        {
            get => _licence;
            set
            {
                _licence = value;
                OnPropertyChanged("Licence");
            }
        }

        public Guid TenantId
        {
            get => _tenantId;
            set
            {
                _tenantId = value;
                OnPropertyChanged("TenantId");
            }
        }

        public bool IsLoading
        {
            get => _isLoading;
            set
            {
                _isLoading = value;
                OnPropertyChanged("IsLoading");
            }
        }

        public LicenceStatus Status
        {
            get => _status;
            set
            {
                _status = value;
                OnPropertyChanged("Status");
            }
        }

        public int RemainingEvaluationDaysCounter
        {
            get => _remainingEvaluationDaysCounter;
            set
            {
                _remainingEvaluationDaysCounter = value;
                // The notification names RemainingEvaluationDaysText, the bound text built from
                // this counter.
                OnPropertyChanged("RemainingEvaluationDaysText");
            }
        }

        /// <summary>
        /// A counter of 5 gives "5 " followed by the localized suffix; -1 is shown as "-1 …".
        /// </summary>
        public string RemainingEvaluationDaysText => $"{_remainingEvaluationDaysCounter} {Convert.ToString(Application.Current.Resources["_DMF_DaysRemaining"])}";

        void OnPropertyChanged(string propertyName)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }

        private async void OnServerPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            switch (e.PropertyName)
            {
                // An IsLite change only resets the display to loading and starts no check;
                // IsLoading stays true until a later check finishes.
                case nameof(Server.IsLite):
                    IsLoading = true;
                    Status = LicenceStatus.Unknown;
                    TenantId = Guid.Empty;
                    break;
                case nameof(Server.path):
                    await CheckLicenceAsync().ConfigureAwait(false);
                    break;
            }
        }

        /// <summary>
        /// Debounces rapid triggers: for example, three path edits 500 ms apart each cancel the
        /// previous 1500 ms wait, so only the last edit goes on to query the licence.
        /// </summary>
        internal async Task CheckLicenceAsync(int delay = 1500)
        {
            _tokenSource?.TryCancel();
            _tokenSource = new CancellationTokenSource();

            var token = _tokenSource.Token;
            // Validity is read before the delay, so it reflects the path at call time.
            var isServerPathValid = IsServerPathValid();
            try
            {
                if (_isInit && delay > 0)
                    await Task.Delay(delay, token).ConfigureAwait(false);

                token.ThrowIfCancellationRequested();

                _isInit = true;

                // An invalid URL sets InvalidPath without loading, and nothing from the service is
                // queried.
                if (!isServerPathValid)
                {
                    Status = LicenceStatus.InvalidPath;
                    return;
                }
                string serverUrl = Server.path.GetComponents(UriComponents.SchemeAndServer, UriFormat.SafeUnescaped);

                IsLoading = true;
                Status = LicenceStatus.Unknown;
                TenantId = Guid.Empty;

                // Read once, so the Lite branch and GetLicenceAsync see the same value even if
                // IsLite changes mid-check.
                var isLiteServer = IsLiteServer;

                if (isLiteServer)
                {
                    // True means the Lite branch has settled Status; false falls through to the
                    // normal licence lookup.
                    if (await TryResolvingLicenseStatusForLiteServerAsync(Server)) return;
                }

                var licenceCodes = await Task.Run(DMFApplication.GetValidLicenceCodes, token).ConfigureAwait(false);

                var licence = await GetLicenceAsync(serverUrl, licenceCodes, token, isLiteServer).ConfigureAwait(false);
                Licence = licence;
                await SetLicenseStatusAsync(licenceCodes, serverUrl);
            }
            catch (OperationCanceledException)
            {
            }
            
            catch (Exception)
            {
                // Any failure other than cancellation shows Unknown; a cancelled check leaves
                // Status as it was.
                Status = LicenceStatus.Unknown;
            }
            finally
            {
                // Runs on success, early return, cancellation and failure alike.
                IsLoading = false;
            }
        }

        /// <summary>
        /// Without licensed products, an active evaluation wins. Otherwise the root-site check can
        /// only yield PathNotFound, NoAccess or Unknown, never Licensed.
        /// </summary>
        private async Task SetLicenseStatusForNoProductsAsync(string serverUrl)
        {
            if (IsEvaluationLicenseActive())
            {
                Status = LicenceStatus.Evaluation;
                return;
            }
            var permissionsCheck = await CheckRootSitePermission(serverUrl);
            SetStatusWhenUnlicensed(permissionsCheck);

        }

        /// <summary>
        /// TenantId and the evaluation days are stored whatever the tenant status. A found tenant
        /// returns false to continue the lookup. A missing tenant returns true with Evaluation when
        /// the days are above -1 (e.g. 3), else with Unlicensed.
        /// </summary>
        private async Task<bool> TryResolvingLicenseStatusForLiteServerAsync(IServer server)
        {
            var tenantId = await SPOUtility.GetTenantIdAsync(server.Path.ToString());
            var tenantStatus = await LicenseUtility.CheckTenantAsync(tenantId, Convert.ToDouble(server.Timeout));
            TenantId = tenantId;
            // This is the only place that updates the counter, so checks of non-Lite servers reuse
            // the last Lite value or the initial -1.
            RemainingEvaluationDaysCounter = await GetRemainingEvaluationDaysAsync(Server, TenantId);
            if (tenantStatus != TenantStatus.NotFound)
            {
                return false;
            }

            if (IsEvaluationLicenseActive())
            {
                Status = LicenceStatus.Evaluation;
                return true;
            }


            Status = LicenceStatus.Unlicensed;
            return true;
        }

        private bool IsEvaluationLicenseActive()
        {
            return _remainingEvaluationDaysCounter > -1;
        }

        private bool IsServerPathValid()
        {
            return Server.path.IsAbsoluteUri && (Server.path.Scheme == Uri.UriSchemeHttp || Server.path.Scheme == Uri.UriSchemeHttps);
        }

        private void SetStatusWhenUnlicensed(RootSitePermissionStatus permissionsCheck)
        {

            switch (permissionsCheck)
            {
                case RootSitePermissionStatus.NotFound:
                    Status = LicenceStatus.PathNotFound;
                    break;
                case RootSitePermissionStatus.Unauthorized:
                    Status = LicenceStatus.NoAccess;
                    break;
                // Ok also lands here, because the site being reachable does not make an unlicensed
                // server licensed.
                default:
                    Status = LicenceStatus.Unknown;
                    break;
            }
        }

        /// <summary>
        /// Precedence runs as follows: no products goes to the no-products rules; any valid code
        /// with an unexpired product goes to the permission check; a valid code that is only
        /// expired gives Expired; then comes evaluation, then Unlicensed. A licence holding one
        /// expired and one unexpired matching product is therefore treated as licensed.
        /// </summary>
        private async Task SetLicenseStatusAsync(ICollection<string> licenseCodes, string serverUrl)
        {
            if (Licence?.Products == null || !Licence.Products.Any())
            {
                await SetLicenseStatusForNoProductsAsync(serverUrl);
                return;
            }
            // The server handler reacts only to IsLite and path, so this assignment starts no new
            // check.
            Server.FarmId = Licence.FarmId;
            if (Licence.Products.Any(l => licenseCodes.Contains(l.Code) && !l.IsExpired))
            {
                var permissionsCheck = await CheckRootSitePermission(serverUrl);
                SetStatusWhenLicensed(permissionsCheck);
            }
            else if (Licence.Products.Any(l => licenseCodes.Contains(l.Code) && l.IsExpired))
            {
                Status = LicenceStatus.Expired;
            }
            else if (IsEvaluationLicenseActive())
            {
                Status = LicenceStatus.Evaluation;
            }
            else
            {
                Status = LicenceStatus.Unlicensed;
            }
        }

        private void SetStatusWhenLicensed(RootSitePermissionStatus permissionsCheck)
        {
            switch (permissionsCheck)
            {
                case RootSitePermissionStatus.NotFound:
                    Status = LicenceStatus.PathNotFound;
                    break;
                case RootSitePermissionStatus.Unauthorized:
                    Status = LicenceStatus.NoAccess;
                    break;
                case RootSitePermissionStatus.Ok:
                    Status = LicenceStatus.Licensed;
                    break;
                default:
                    Status = LicenceStatus.Unknown;
                    break;

            }
        }

        /// <summary>
        /// The service call runs on the thread pool. If cancellation was requested meanwhile, the
        /// result is dropped by throwing OperationCanceledException. The result is null if the
        /// callback never runs.
        /// </summary>
        private async Task<RallaVikLicence> GetLicenceAsync(string serverUrl, List<string> licenceCodes, CancellationToken token, bool isLiteServer)
        {
            return await Task.Run(() =>
            {
                RallaVikLicence licence = null;

                LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy =>
                {
                    var result = proxy.GetRallaVikLicence(licenceCodes, serverUrl, true, isLiteServer);

                    if (token.IsCancellationRequested) token.ThrowIfCancellationRequested();

                    licence = result;
                });

                return licence;
            }, token).ConfigureAwait(false);
        }

        /// <summary>
        /// Returns -1 for servers not marked Is365, when no user is signed in, or on any exception.
        /// </summary>
        static async Task<int> GetRemainingEvaluationDaysAsync(IServer server, Guid tenantId)
        {
            if (!server.Is365.GetValueOrDefault())
                return -1;

            try
            {
                var userId = AuthenticatedUserViewModel.GetSignedInUserId(server);

                if (userId == Guid.Empty)
                    return -1;

                var evaluationLicence = await LicenseUtility.GetEvaluationLicenseAsync(tenantId, userId);

                return LicenseUtility.GetEvaluationLicenseDaysRemaining(evaluationLicence);
            }
            catch
            {
                // Ignore 
                return -1;
            }
        }

        private async Task<HttpStatusCode> GetRootSiteAccessResponseCode(string serverUrl)
        {
            return await Task.Run(() =>
            {
                // If the callback never assigns, BadRequest is returned, which
                // CheckRootSitePermission maps to Unknown.
                var code = HttpStatusCode.BadRequest;

                LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy =>
                {
                    code = proxy.GetRootSiteHttpStatusCode(serverUrl);
                });

                return code;
            }).ConfigureAwait(false);
        }

        /// <summary>
        /// 404 and 502 map to NotFound, 401 and 403 to Unauthorized, and 200 to Ok. Every other
        /// code, and any exception, gives Unknown.
        /// </summary>
        private async Task<RootSitePermissionStatus> CheckRootSitePermission(string serverUrl)
        {
            try
            {
                var permissionsResult = await GetRootSiteAccessResponseCode(serverUrl);

                switch (permissionsResult)
                {
                    case HttpStatusCode.NotFound:
                    case HttpStatusCode.BadGateway:
                        return RootSitePermissionStatus.NotFound;
                    case HttpStatusCode.Unauthorized:
                    case HttpStatusCode.Forbidden:
                        return RootSitePermissionStatus.Unauthorized;

                    case HttpStatusCode.OK:
                        return RootSitePermissionStatus.Ok;

                    default:
                        return RootSitePermissionStatus.Unknown;

                }
            }
            catch
            {
                return RootSitePermissionStatus.Unknown;
            }
        }
    }
}
