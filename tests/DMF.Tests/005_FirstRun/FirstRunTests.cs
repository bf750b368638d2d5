using System;
using System.Collections.Generic;
using System.ComponentModel.Composition;
using RallaVik.DMF.Extensibility.FirstRun;
using RallaVik.DMF.WPFExtensions.Utilities;
using Xunit;

namespace DMF.Tests.FirstRun
{
    /// <summary>
    /// The first-run wizard plug-in as the host finds it. The wizard itself is WPF (its Experience needs a WPF dispatcher as
    /// soon as it is created), so it is not created here; it is followed through the code.
    /// </summary>
    public class FirstRunTests
    {
        [ImportMany]
        public IEnumerable<Lazy<IFirstRunExperience, IDictionary<string, object>>> Experiences { get; set; }

        [Fact]
        public void TheHostCatalog_FindsTheFirstRunExperience_ForThisVersionOfTheHost_WithoutALicence()
        {
            ExtensibilityUtility.SatisfyImportsOnce(this);

            var experience = Assert.Single(Experiences, i => (string)i.Metadata["Name"] == "DMF First Run Experience").Metadata;
            Assert.Equal("RallaVik", experience["Author"]);
            Assert.Equal("10.4.0.0", experience["MinSupportedVersion"]);
            Assert.True(new Version((string)experience["MinSupportedVersion"]) <= typeof(ExtensibilityUtility).Assembly.GetName().Version);
            Assert.Equal(false, experience["RequiresLicence"]);
            Assert.Equal(false, experience["ExcludesEvaluationLicence"]);
        }
    }
}
