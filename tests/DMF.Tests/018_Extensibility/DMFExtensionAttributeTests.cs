using System.Collections.Generic;
using System.ComponentModel.Composition.Hosting;
using System.Linq;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.Extensibility.Jobs;
using Xunit;

namespace DMF.Tests.Extensibility
{
    public class DMFExtensionAttributeTests
    {
        [DMFExtension(typeof(IRecurringJob), typeof(TwoArgJob), Author = "A", Name = "Two", MinSupportedVersion = "8.6.127.0", RequiresLicence = true, ExcludesEvaluationLicence = true)]
        public class TwoArgJob : IRecurringJob
        {
            public string CronScheduleExpression => "* * * * *";
            public void Execute() { }
        }

        [DMFExtension(typeof(IRecurringJob), Name = "One", Version = "1.0.14.0", ConfigurationFiles = new[] { "Extensions\\x.config" })]
        public class OneArgJob : IRecurringJob
        {
            public string CronScheduleExpression => "0 * * * *";
            public void Execute() { }
        }

        [Fact]
        public void ExportsAreFoundUnderTheContractWithTheirMetadata()
        {
            using (var container = new CompositionContainer(new TypeCatalog(typeof(TwoArgJob), typeof(OneArgJob))))
            {
                var exports = container.GetExports<IRecurringJob, IDictionary<string, object>>().ToList();
                var two = exports.Single(e => (string)e.Metadata["Name"] == "Two");
                var one = exports.Single(e => (string)e.Metadata["Name"] == "One");

                Assert.IsType<TwoArgJob>(two.Value);
                Assert.Equal(typeof(TwoArgJob).Assembly.GetName().Version.ToString(), two.Metadata["Version"]);
                Assert.Equal("8.6.127.0", two.Metadata["MinSupportedVersion"]);
                Assert.True((bool)two.Metadata["RequiresLicence"]);
                Assert.True((bool)two.Metadata["ExcludesEvaluationLicence"]);

                Assert.IsType<OneArgJob>(one.Value);
                Assert.Equal("1.0.14.0", one.Metadata["Version"]);
                Assert.False((bool)one.Metadata["RequiresLicence"]);
                Assert.Equal(new[] { "Extensions\\x.config" }, (string[])one.Metadata["ConfigurationFiles"]);
            }
        }
    }
}
