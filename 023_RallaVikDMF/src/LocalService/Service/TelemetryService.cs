/*
 * Collects usage telemetry for the local service and sends it to Application Insights through one
 * WCF service instance. The static constructor creates that instance as Current. Its constructor
 * builds the client, honours the SendTelemetry setting, stamps session, user, device and build
 * data onto the client context, then records a start event. Callers log events, traces and
 * serialized exceptions through the service contract, can switch sending on or off at runtime, and
 * flush pending items when the session ends. Exceptions arrive as bytes and are deserialized
 * through a binder that admits only the named exception type.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Formatters.Binary;
using System.ServiceModel;
using System.Threading;
using System.Threading.Tasks;
using RallaVik.DMF.LocalService.Utilities;
using RallaVik.DMF.ServiceTypes.ServiceContracts;
using Microsoft.ApplicationInsights;
using Microsoft.ApplicationInsights.Extensibility;
using DMFUtilities;
using Ctx = Microsoft.ApplicationInsights.DataContracts;
using Microsoft.VisualBasic.Devices;
using System.Security.Principal;
using System.Security.Cryptography;
using Microsoft.Win32;
using System.Reflection;

namespace RallaVik.DMF.LocalService.Service
{
    /// <summary>
    /// Single instance mode shares one object, and so one TelemetryClient and session id, across
    /// all calls. With the synchronization context off, calls are not marshalled to a captured
    /// context, and faults include exception details.
    /// </summary>
    [ServiceBehavior(
        InstanceContextMode = InstanceContextMode.Single,
        IncludeExceptionDetailInFaults = true,
        UseSynchronizationContext = false)
    ]
    internal class TelemetryService : ITelemetryService
    {
        /// <summary>
        /// Assigned once in InitializeTelemetryClient. Every tracking method dereferences it
        /// without a check.
        /// </summary>
        private TelemetryClient _telemetryClient;
        
        public static TelemetryService Current { get; }

        /// <summary>
        /// Values and keys for the global properties added in SetSessionData.
        /// </summary>
        private const string Bit64Value = "64 bit";
        private const string Bit32Value = "32 bit";
        private const string OperatingSystemBuildNumber = "Windows build number";
        private const string OperatingSystemBitness = "Windows bitness";
        private const string ApplicationBitness = "Application bitness";
        private const string MachineName = "Machine name";

        /// <summary>
        /// The first use of the type creates the instance, which starts the session and sends
        /// LocalServiceStart.
        /// </summary>
        static TelemetryService()
        {
            Current = new TelemetryService();
        }

        #region Local service version (this service code)

        /// <summary>
        /// Returns the version of this (proxy service code).
        /// </summary>
        private static string LocalServiceVersion => Assembly.GetExecutingAssembly().GetName().Version.ToString();

        #endregion

        #region Constructor

        /// <summary>
        /// The order matters. The client must exist before session data is set on its context, and
        /// the start event is tracked after that so it carries the session data.
        /// </summary>
        private TelemetryService()
        {
            InitializeTelemetryClient();
            SetSessionData();
            TrackEvent("LocalServiceStart");
        }

        #endregion

        #region Implement ITelemetryService

        /// <summary>
        /// Ending a session only flushes buffered items. The client stays usable afterwards.
        /// </summary>
        public Task EndSessionAsync()
        {
            return FlushAsync();
        }

        /// <summary>
        /// Has an empty body, so a call that returns without a fault is its only effect.
        /// </summary>
        public void CheckReady()
        {
            // do nothing
        }

        public void TrackEvent(string eventName)
        {
            _telemetryClient.TrackEvent(eventName, null, null);
        }

        public void TrackEventWithProperties(string eventName, IDictionary<string, string> properties)
        {
            _telemetryClient.TrackEvent(eventName, properties);
        }

        public void TrackTraceWithProperties(string message, IDictionary<string, string> properties)
        {
            _telemetryClient.TrackTrace(message, properties);
        }

        public void DisableTelemetry(bool disableTelemetry)
        {
            // The flag lives on the client's configuration, so a change applies to all later
            // tracking through this client.
            if (_telemetryClient.TelemetryConfiguration.DisableTelemetry != disableTelemetry)
            {
                _telemetryClient.TelemetryConfiguration.DisableTelemetry = disableTelemetry;
            }
        }

        /// <summary>
        /// Rebuilds an exception from bytes serialized by the caller and reports it. Input that
        /// fails to deserialize, or that is not an Exception, is dropped without any report.
        /// </summary>
        public void TrackException(byte[] exceptionData, string exceptionTypeFullName, IDictionary<string, string> properties)
        {
            try
            {
                // The binder limits deserialization to the single type the caller names, and only
                // when that type is an Exception type already loaded.
                BinaryFormatter bf = new BinaryFormatter()
                {
                    Binder = new ExceptionBinder(exceptionTypeFullName)
                };

                using (MemoryStream ms = new MemoryStream(exceptionData))
                {
                    var e = bf.Deserialize(ms) as Exception;
                    if (e != null)
                    {
                        _telemetryClient.TrackException(e, properties);
                    }
                }
            }
            catch
            {
                //do nothing
            }
        }

        private sealed class ExceptionBinder : SerializationBinder
        {
            private readonly string _typeFullName;

            public ExceptionBinder(string typeFullName)
            {
                _typeFullName = typeFullName;
            }

            public override Type BindToType(string assemblyName, string typeName)
            {
                // Called for every type in the serialized graph, so a graph that contains any
                // other type, such as an inner exception of a different class, is rejected as a
                // whole.
                if (typeName != _typeFullName)
                {
                    throw new SerializationException("Only Type " + _typeFullName + " is allowed!");
                }
                // Searches only the assemblies already loaded in this AppDomain and matches the
                // full assembly name ordinally. No assembly is loaded here.
                var type = AppDomain.CurrentDomain.GetAssemblies()
                    .FirstOrDefault(a => string.Equals(a.FullName, assemblyName, StringComparison.Ordinal))
                    ?.GetType(typeName);
                if (type == null || !typeof(Exception).IsAssignableFrom(type))
                {
                    throw new SerializationException("Only exception types are allowed!");
                }
                return type;
            }
        }

        #endregion

        #region Initialize TelemetryClient

        private const string ConfigurationConnectionString = "InstrumentationKey=<instrumentation-key>;IngestionEndpoint=https://westus-0.in.applicationinsights.azure.com/;LiveEndpoint=https://westus.livediagnostics.monitor.azure.com/";

        private void InitializeTelemetryClient()
        {
            var configuration = TelemetryConfiguration.CreateDefault();
            configuration.ConnectionString = ConfigurationConnectionString;
            var sendTelemetry = DMFSettings.Current.SendTelemetry.Value;
            // Telemetry starts disabled when SendTelemetry is false. DisableTelemetry can change
            // this later.
            configuration.DisableTelemetry = !sendTelemetry;
            var serverTelemetryChannel = new Microsoft.ApplicationInsights.WindowsServer.TelemetryChannel.ServerTelemetryChannel();
            serverTelemetryChannel.Initialize(configuration);
            _telemetryClient = new TelemetryClient(configuration);
        }

        private void SetSessionData()
        {
            // A new session id is made per process, because the single instance is created only
            // once.
            _telemetryClient.Context.Session.Id = Guid.NewGuid().ToString();

            _telemetryClient.Context.User.Id = GetUniqueUserId();
            _telemetryClient.Context.User.AuthenticatedUserId = GetCurrentWindowsUser();

            _telemetryClient.Context.Device.OperatingSystem = GetOperatingSystemName();

            _telemetryClient.Context.Component.Version = LocalServiceVersion;

            // GlobalProperties are attached to every item this client sends. Add throws on a
            // duplicate key, so this must run only once per client.
            _telemetryClient.Context.GlobalProperties.Add(MachineName, GetMachineName());
            _telemetryClient.Context.GlobalProperties.Add(OperatingSystemBuildNumber, GetWindowsBuildNumber());
            _telemetryClient.Context.GlobalProperties.Add(OperatingSystemBitness, Environment.Is64BitOperatingSystem ? Bit64Value : Bit32Value);
            _telemetryClient.Context.GlobalProperties.Add(ApplicationBitness, Environment.Is64BitProcess ? Bit64Value : Bit32Value);
        }

        /// <summary>
        /// Returns an empty string on any failure and logs the exception as information.
        /// </summary>
        private static string GetOperatingSystemName()
        {
            const string OS_NAME_MSG = "Exception occurred while trying to get operating system name: {0}";
            try
            {
                var computerInfo = new ComputerInfo();   
                var operatingSystemName = computerInfo.OSFullName;   
                return operatingSystemName;    
            }
            catch (Exception e)
            {
                Trace.WriteInformation(string.Format(OS_NAME_MSG, e));
                return string.Empty;
            }
        }

        /// <summary>
        /// Get the current Windows user in the form domain\username.
        /// </summary>
        private static string GetCurrentWindowsUser()
        {
            var domain = GetUserDomainName();
            if (string.IsNullOrEmpty(domain))
            {
                return Environment.UserName;
            }
            else
            {
                return domain + "\\" + Environment.UserName;
            }
        }

        /// <summary>
        /// Get the current Windows user's domain.
        /// </summary>
        /// <returns>Domain or an empty string</returns>
        private static string GetUserDomainName()
        {
            const string USER_DOMAIN_MSG = "Exception occurred while trying to get user domain name: {0}";
            try
            {
                return Environment.UserDomainName;
            }
            catch (Exception e)
            {
                Trace.WriteInformation(string.Format(USER_DOMAIN_MSG, e));
                return string.Empty;
            }
        }

        /// <summary>
        /// SHA256 hash of domain\username or user SID.
        /// </summary>
        /// <returns>SHA256 hash</returns>
        private static string GetUniqueUserId()
        {
            // The SID is used when it is available, giving a hash of sid_domain_username.
            // Otherwise, or when reading the identity throws, the hash is of domain_username.
            const string UNIQUE_USER_ID_MSG = "Exception occurred while trying to get unique user id: {0}";
            string username = Environment.UserName;
            string domain = GetUserDomainName();

            try
            {
                var sid = WindowsIdentity.GetCurrent().User?.ToString();
                return !string.IsNullOrEmpty(sid) ? CreateHash(sid + "_" + domain + "_" + username) : CreateHash(domain + "_" + username);
            }
            catch (Exception e)
            {
                Trace.WriteInformation(string.Format(UNIQUE_USER_ID_MSG, e));
                return CreateHash(domain + "_" + username);
            }
        }

        /// <summary>
        /// SHA256 hash of a string.
        /// </summary>
        /// <param name="value">String to hash</param>
        /// <returns>SHA256 hash</returns>
        private static string CreateHash(string value)
        {
            using (var sha256 = SHA256.Create())
            {
                // Each byte becomes two lowercase hex digits, so the 32-byte digest yields a
                // 64-character string.
                return string.Concat(sha256.ComputeHash(System.Text.Encoding.UTF8.GetBytes(value)).Select(item => item.ToString("x2")));
            }
        }

        /// <summary>
        /// Hierarchy of value to retreive Windows build number.
        /// </summary>
        private static string GetWindowsBuildNumber()
        {
            const string WINDOWS_BUILD_MSG = "Exception occurred while trying to get Windows build number: {0}";
            try
            {
                // Returns CurrentBuild.UBR, such as 19045.3693. A missing key, or a missing value
                // whose ToString then throws, falls back to the Environment version.
                RegistryKey key = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Microsoft\Windows NT\CurrentVersion");
                if (key == null)
                {
                    return GetOperatingSystemVersionNumber();
                }

                string releaseId = key.GetValue("UBR").ToString();

                return key.GetValue("CurrentBuild").ToString() + "." + releaseId;
            }
            catch (Exception e)
            {
                Trace.WriteInformation(string.Format(WINDOWS_BUILD_MSG, e));
                return GetOperatingSystemVersionNumber();
            }
        }

        /// <summary>
        /// Get operating system version number (e.g. "10.0.19045.0").
        /// </summary>
        /// <returns>Operating system version number (e.g. "10.0.19045.0")</returns>
        private static string GetOperatingSystemVersionNumber()
        {
            const string WINDOWS_OPERATING_SYSTEM_MSG = "Exception occurred while trying to get operating system version number: {0}";
            try
            {
                return Environment.OSVersion.Version.ToString();
            }
            catch (Exception e)
            {
                Trace.WriteInformation(string.Format(WINDOWS_OPERATING_SYSTEM_MSG, e));
                return string.Empty;
            }
        }

        private static string GetMachineName()
        {
            const string MACHINE_NAME_MSG = "Exception occurred while trying to get machine name: {0}";
            try
            {
                return Environment.MachineName;
            }
            catch (Exception e)
            {
                Trace.WriteInformation(string.Format(MACHINE_NAME_MSG, e));
                return string.Empty;
            }
        }
        #endregion

        #region Helper methods

        /// <summary>
        /// Reads the field into a local before the null check. Does nothing when no client exists.
        /// </summary>
        private async Task FlushAsync()
        {
            var trackEvent = _telemetryClient;
            if (trackEvent == null)
                return;

            await trackEvent.FlushAsync(CancellationToken.None);
        }

        #endregion
    }
}
