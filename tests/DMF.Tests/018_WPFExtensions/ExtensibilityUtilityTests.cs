using System;
using System.Collections.Generic;
using System.ComponentModel.Composition;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.ServiceModel;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.WPFExtensions.Utilities;
using Xunit;

namespace DMF.Tests.WPFExtensions
{
    public interface ITestPlugIn
    {
    }

    [DMFExtension(typeof(ITestPlugIn), Name = "Licensed", RequiresLicence = true, MinSupportedVersion = "0.0.0.0")]
    public class LicensedPlugIn : ITestPlugIn
    {
    }

    [DMFExtension(typeof(ITestPlugIn), Name = "Refused", RequiresLicence = true)]
    public class RefusedPlugIn : ITestPlugIn
    {
    }

    [DMFExtension(typeof(ITestPlugIn), Name = "TooNew", MinSupportedVersion = "65000.0.0.0")]
    public class TooNewPlugIn : ITestPlugIn
    {
    }

    /// <summary>ILocalDMFServiceNoCallBack as far as the ready check and the extension licence go (same name and namespace on the wire).</summary>
    [ServiceContract(Name = "ILocalDMFServiceNoCallBack", Namespace = "http://vendor.example/localservices")]
    public interface IExtensionLicenceService
    {
        [OperationContract]
        bool CheckReady();

        [OperationContract]
        bool IsExtensionLicensed(string assemblyQualifiedExtensionTypeName);
    }

    /// <summary>
    /// The local service's PipeDMFCache endpoint on LocalServiceChannel's address, licensing only LicensedPlugIn. The client
    /// starts the launcher unless a process of the service's name runs, so one (a copy of sh) runs while the fixture lives.
    /// </summary>
    [ServiceBehavior(InstanceContextMode = InstanceContextMode.Single, ConcurrencyMode = ConcurrencyMode.Multiple)]
    public sealed class ExtensionLicenceServiceStandIn : IExtensionLicenceService, IDisposable
    {
        public readonly List<string> Asked = new List<string>();
        private readonly ServiceHost _host;
        private readonly Process _process;

        public ExtensionLicenceServiceStandIn()
        {
            _process = ProgramRunner.StartLocalServiceNamesake();

            _host = new ServiceHost(this);
            _host.AddServiceEndpoint(typeof(IExtensionLicenceService), LocalServiceChannel.CreateBinding("http://rallavik.com.au/localservices"),
                LocalServiceChannel.GetAddress("PipeDMFCache"));
            _host.Open();
        }

        public bool CheckReady() => true;

        public bool IsExtensionLicensed(string assemblyQualifiedExtensionTypeName)
        {
            lock (Asked) Asked.Add(assemblyQualifiedExtensionTypeName);
            return assemblyQualifiedExtensionTypeName == typeof(LicensedPlugIn).AssemblyQualifiedName;
        }

        public void Dispose()
        {
            _host.Abort();
            _process.Kill();
            _process.WaitForExit();
        }
    }

    public class ExtensibilityUtilityTests : IClassFixture<ExtensionLicenceServiceStandIn>
    {
        private readonly ExtensionLicenceServiceStandIn _service;

        public ExtensibilityUtilityTests(ExtensionLicenceServiceStandIn service) => _service = service;

        [ImportMany]
        public IEnumerable<Lazy<ITestPlugIn, IDictionary<string, object>>> PlugIns { get; set; }

        [Fact]
        public void GetSupportedImports_KeepsTheLicensedPlugIn_DropsTheRefusedAndTheTooNewOne()
        {
            ExtensibilityUtility.SatisfyImportsOnce(this);
            Assert.Equal(new[] { "Licensed", "Refused", "TooNew" }, PlugIns.Select(p => (string)p.Metadata["Name"]).OrderBy(n => n));

            var supported = PlugIns.GetSupportedImports().ToList();

            Assert.IsType<LicensedPlugIn>(Assert.Single(supported));
            Assert.Contains(typeof(RefusedPlugIn).AssemblyQualifiedName, _service.Asked);
            Assert.DoesNotContain(typeof(TooNewPlugIn).AssemblyQualifiedName, _service.Asked);
        }
    }
}
