using RallaVik.SharePoint.WebServices.Core;
using Xunit;

namespace DMF.Tests.WebServicesCore
{
    public class UrlUtilityTests
    {
        [Theory]
        [InlineData("https://contoso.sharepoint.com/sites/a", true, AzureCloudInstance.Public)]
        [InlineData("https://contoso.sharepoint.cn", true, AzureCloudInstance.China)]
        [InlineData("https://contoso.sharepoint.de/", true, AzureCloudInstance.Germany)]
        [InlineData("https://contoso.sharepoint-mil.us", true, AzureCloudInstance.USGovernment)]
        [InlineData("http://portal.example/sites/sharepoint.com", false, AzureCloudInstance.None)]
        [InlineData("sites/a", false, AzureCloudInstance.None)]
        public void IsSharePointOnline_DetectsTheCloudFromTheHost(string path, bool expected, AzureCloudInstance cloud)
        {
            Assert.Equal(expected, UrlUtility.IsSharePointOnline(path, out AzureCloudInstance found));
            Assert.Equal(cloud, found);
        }

        [Theory]
        [InlineData("https://login.microsoftonline.com/common/oauth2/authorize", true)]
        [InlineData("https://login.chinacloudapi.cn/tenant/", true)]
        [InlineData("https://login.microsoftonline.us/tenant/", true)]
        [InlineData("http://login.microsoftonline.com/common/", false)]
        [InlineData("https://portal.example/_layouts/15/authenticate.aspx", false)]
        [InlineData(null, false)]
        public void IsAadLoginEndpoint_MatchesTheSignInHosts(string location, bool expected)
        {
            Assert.Equal(expected, UrlUtility.IsAadLoginEndpoint(location));
        }
    }
}
