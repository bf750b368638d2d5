/*
 * Calls the Microsoft Graph v1.0 REST API through one injected HttpClient to create Microsoft 365
 * groups, teams and channels and to read a team's site URL, channel list and channel folder URL.
 * All public methods are synchronous. The create methods run private async methods through
 * AsyncHelper.RunSync, and those methods post JSON via SendGraphAsync. The lookups build their own
 * GET request, send it with RunSync and read the body themselves. Errors surface as
 * ProvisioningException, and each lookup wraps any error in one that names the method and its
 * arguments.
 */
using RallaVik.DMF.PnpCore.Domain.Catalogue;
using RallaVik.DMF.PnpCore.Domain.Rest;
using RallaVik.Solutions.Provisioning.Shared.Domain.TM;
using RallaVik.Solutions.Provisioning.Shared.Helpers;
using Microsoft.Graph;
using Newtonsoft.Json;
using System;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Reflection;
using System.Threading;
using System.Threading.Tasks;

namespace RallaVik.DMF.PnpCore.Helpers
{
    /// <summary>
    /// Keeps no state except the HttpClient, so every request depends on how the caller configured
    /// that client.
    /// </summary>
    public class GraphHelper
    {
        /// <summary>
        /// Base for the relative paths passed to SendGraphAsync; the lookups write the same prefix
        /// into their full URLs.
        /// </summary>
        private const string _graphV1Endpoint = "https://graph.microsoft.com/v1.0";
        /// <summary>
        /// Shared by every call, so default headers added here stay on the client for later
        /// requests.
        /// </summary>
        private readonly HttpClient _httpClient;

        public GraphHelper(HttpClient httpClient)
        {
            _httpClient = httpClient;
        }

        /// <summary>
        /// Sends one Graph request on the shared HttpClient (and its Authorization header) and reads
        /// the answer as T; a status other than success throws.
        /// </summary>
        private async Task<T> SendGraphAsync<T>(HttpMethod method, string relativeUrl, object body)
        {
            // relativeUrl must begin with a slash: "/groups" is appended directly after the
            // version segment.
            var request = new HttpRequestMessage(method, _graphV1Endpoint + relativeUrl);
            // A null body, as in the user lookups, sends a request with no content.
            if (body != null)
                request.Content = new StringContent(JsonConvert.SerializeObject(body), System.Text.Encoding.UTF8, "application/json");
            using (var response = await _httpClient.SendAsync(request))
            {
                // The body is read before the status check so that Graph's error text ends up in
                // the exception message.
                string json = await response.Content.ReadAsStringAsync();
                if (!response.IsSuccessStatusCode)
                    throw new ProvisioningException($"HTTP status code of '{response.StatusCode}' encountered. {json}");
                // Newtonsoft maps the JSON onto the Graph SDK model type, and properties the type
                // lacks are dropped.
                return JsonConvert.DeserializeObject<T>(json);
            }
        }

        public string CreateTeam(TmTeam team, PackageContext context)
        {
            // Blocks the calling thread until the group and team exist, including every wait and
            // retry, then returns the team id.
            return AsyncHelper.RunSync(() => CreateTeamAsync(team, context));
        }

        public string GetTeamSiteCollectionUrl(string teamId, PackageContext packageContext)
        {
            try
            {
                // Records the call in the package diagnostics before the request is sent.
                packageContext.DiagnosticsAppendLineIndented($"{MethodBase.GetCurrentMethod().Name}(teamId='{teamId}')");
                // Graph answers with the root site of the group's SharePoint site collection, and
                // its webUrl is returned.
                string requestUrl = $"https://graph.microsoft.com/v1.0/groups/{teamId}/sites/root";
                _httpClient.DefaultRequestHeaders.Add("Accept", "application/json");
                _httpClient.DefaultRequestHeaders.Add("ContentType", "application/json");
                var request = new HttpRequestMessage(HttpMethod.Get, requestUrl);
                using (var response = AsyncHelper.RunSync(() => _httpClient.SendAsync(request)))
                {
                    // Only 200 counts as success; any other status throws here, and the catch
                    // below wraps that exception again, so its text is nested.
                    if (response.StatusCode == HttpStatusCode.OK)
                        using (var reader = new System.IO.StreamReader(AsyncHelper.RunSync(() => response.Content.ReadAsStreamAsync())))
                        {
                            var site = JsonConvert.DeserializeObject<Site>(reader.ReadToEnd());
                            return site.WebUrl;
                        }
                    throw new ProvisioningException($"HTTP status code of '{response.StatusCode}' encountered.");
                }
            }
            catch (Exception ex)
            {
                throw new ProvisioningException($"{MethodBase.GetCurrentMethod().Name}(teamId:'{teamId}') method error: {ex.Message}", ex);
            }
        }
        public bool DoesTeamExist(string groupId)
        {
            try
            {
                string requestUrl = $"https://graph.microsoft.com/v1.0/groups/{groupId}/Team";
                _httpClient.DefaultRequestHeaders.Add("Accept", "application/json");
                _httpClient.DefaultRequestHeaders.Add("ContentType", "application/json");
                var request = new HttpRequestMessage(HttpMethod.Get, requestUrl);

                using (var response = AsyncHelper.RunSync(() => _httpClient.SendAsync(request)))
                {
                    // A 200 means the group has a team and a 404 means it has none; any other
                    // status throws.
                    if (response.StatusCode == HttpStatusCode.OK)
                        using (var reader = new System.IO.StreamReader(AsyncHelper.RunSync(() => response.Content.ReadAsStreamAsync())))
                        {
                            var team = JsonConvert.DeserializeObject<Team>(reader.ReadToEnd());
                            return true;
                        }
                    else if (response.StatusCode == HttpStatusCode.NotFound)
                        return false;
                    else
                        throw new ProvisioningException($"HTTP status code of '{response.StatusCode}' encountered.");
                }
            }
            catch (Exception ex)
            {
                throw new ProvisioningException($"{MethodBase.GetCurrentMethod().Name}(groupId:'{groupId}') failed. {ex.Message}", ex);
            }
        }
        public RestChannels GetChannels(string teamId)
        {
            try
            {
                string requestUrl = $"https://graph.microsoft.com/v1.0/teams/{teamId}/channels";
                _httpClient.DefaultRequestHeaders.Add("Accept", "application/json");
                _httpClient.DefaultRequestHeaders.Add("ContentType", "application/json");
                var request = new HttpRequestMessage(HttpMethod.Get, requestUrl);

                using (var response = AsyncHelper.RunSync(() => _httpClient.SendAsync(request)))
                {
                    // The deserialized channel collection is returned as is, without paging or
                    // filtering.
                    if (response.StatusCode == HttpStatusCode.OK)
                        using (var reader = new System.IO.StreamReader(AsyncHelper.RunSync(() => response.Content.ReadAsStreamAsync())))
                        {
                            var results = JsonConvert.DeserializeObject<RestChannels>(reader.ReadToEnd());
                            return results;
                        }
                    throw new ProvisioningException($"HTTP status code of '{response.StatusCode}' encountered.");
                }
            }
            catch (Exception ex)
            {
                throw new ProvisioningException($"{MethodBase.GetCurrentMethod().Name}(teamId:'{teamId}') failed. {ex.Message}", ex);
            }
        }
        public string CreateChannel(string groupId, TmChannel channel)
        {
            // Blocks until the channel is created and returns the id Graph assigned to it.
            return AsyncHelper.RunSync(() => CreateChannelAsync(groupId, channel));
        }
        public string GetChannelLibraryFolderUrl(string teamId, string channelId)
        {
            try
            {
                // Graph returns the channel's files folder, and only its webUrl is read, through
                // the Channel model.
                string requestUrl = $"https://graph.microsoft.com/v1.0/teams/{teamId}/channels/{channelId}/filesFolder";
                _httpClient.DefaultRequestHeaders.Add("Accept", "application/json");
                _httpClient.DefaultRequestHeaders.Add("ContentType", "application/json");
                var request = new HttpRequestMessage(HttpMethod.Get, requestUrl);

                using (var response = AsyncHelper.RunSync(() => _httpClient.SendAsync(request)))
                {
                    if (response.StatusCode == HttpStatusCode.OK)
                        using (var reader = new System.IO.StreamReader(AsyncHelper.RunSync(() => response.Content.ReadAsStreamAsync())))
                        {
                            var channelDetailsWithFout = JsonConvert.DeserializeObject<Channel>(reader.ReadToEnd());
                            return channelDetailsWithFout.WebUrl;
                        }
                    else if (response.StatusCode == HttpStatusCode.NotFound)
                        return null;
                    else
                        throw new ProvisioningException($"HTTP status code of '{response.StatusCode}' encountered.");
                }
            }
            catch (Exception ex)
            {
                throw new ProvisioningException($"{MethodBase.GetCurrentMethod().Name}(teamId:'{teamId}', channelId:{channelId}) failed. {ex.Message}", ex);
            }
        }
        private async Task<string> CreateTeamAsync(TmTeam team, PackageContext context)
        {
            // Each UPN is looked up before the group exists, so an unknown user throws before
            // anything is created.
            User[] owners = await GetUserIds(team.Owners);
            User[] members = await GetUserIds(team.Members);

            // The Unified group type makes this a Microsoft 365 group, which is the kind of group
            // a team can be attached to.
            var newGroup = new Group
            {
                DisplayName = team.DisplayName,
                MailNickname = team.MailNickname,
                Description = team.Description,
                Visibility = team.Visibility,
                GroupTypes = new System.Collections.Generic.List<string>
                {
                    "Unified",
                },
                MailEnabled = team.MailEnabled,
                SecurityEnabled = team.SecurityEnabled,
            };
            if (team.Members.Any())
                newGroup.AdditionalData = new System.Collections.Generic.Dictionary<string, Object>()
                {
                    { "owners@odata.bind", owners.Select(o => $"https://graph.microsoft.com/v1.0/users/{o.Id}").ToArray() },
                    { "members@odata.bind", members.Select(m => $"https://graph.microsoft.com/v1.0/users/{m.Id}").ToArray() }
                };
            else
                newGroup.AdditionalData = new System.Collections.Generic.Dictionary<string, Object>()
                {
                    { "owners@odata.bind", owners.Select(o => $"https://graph.microsoft.com/v1.0/users/{o.Id}").ToArray() },
                };
            // One POST creates the group together with its owner and member links, and the
            // returned group Id is used in the team request below.
            Group graphGroup = await SendGraphAsync<Group>(HttpMethod.Post, "/groups", newGroup);

            // Thread.Sleep to resolve problem of Group was created but Team add failed because Group was not completed provisioned.
            Thread.Sleep(5000);

            // Guests may not create, update or delete channels in the new team.
            var newTeam = new Team
            {
                GuestSettings = new TeamGuestSettings
                {
                    AllowCreateUpdateChannels = false,
                    AllowDeleteChannels = false,
                    ODataType = null
                },
            };
            // ODataType is cleared on the team and its guest settings so no type annotation is
            // serialized into the PUT body.
            newTeam.ODataType = null;
            int maxRetries = 11;
            int retries = 0;
            // Up to 11 attempts; after failures 0 to 4 wait 10 s, 5 and 6 wait 20 s, 7 to 9 wait
            // 30 s, and failure 10 throws, so about 4.3 minutes of waiting at most.
            while (retries < maxRetries)
            {
                try
                {
                    context.DiagnosticsAppendLineIndented($"{MethodBase.GetCurrentMethod().Name};AddTeamToGroup;Retries={retries}");
                    // A PUT on the group's team path turns the existing group into a team; the
                    // first success ends the loop with the team's id.
                    Team graphTeam = await SendGraphAsync<Team>(HttpMethod.Put, $"/groups/{graphGroup.Id}/team", newTeam);
                    return graphTeam.Id;
                }
                catch (Exception ex)
                {
                    // With maxRetries 11, a failure at retries 10 throws, failures at 8 and 9 wait
                    // 30 s, at 6 and 7 wait 20 s, and at 0 to 5 wait 10 s, which totals at most
                    // 160 s of waiting.
                    if (retries > maxRetries-2)
                        throw new ProvisioningException($"{MethodBase.GetCurrentMethod().Name} failed to create the team and add it to the group.", ex);
                    else if (retries > maxRetries-4)
                        Thread.Sleep(30000);
                    else if (retries > maxRetries-6)
                        Thread.Sleep(20000);
                    else
                        Thread.Sleep(10000);
                }
                retries++;
            }
            return null;
        }
        private async Task<User> GetUserId(string userUpn)
        {
            // Looks up the single UPN and returns its one user.
            return (await GetUserIds(new string[] { userUpn })).First();
        }
        private async Task<User[]> GetUserIds(string[] userUpns)
        {
            var users = new System.Collections.Generic.List<User>();
            foreach (string userUpn in userUpns)
            {
                // One GET per UPN, run sequentially, so the array keeps the input order; an empty
                // input makes no requests and returns an empty array.
                var user = await SendGraphAsync<User>(HttpMethod.Get, $"/users/{userUpn}", null);
                users.Add(user);
            }
            return users.ToArray();
        }
        private async Task<string> CreateChannelAsync(string groupId, TmChannel channel)
        {
            Channel newChannel = new Channel
            {
                DisplayName = channel.DisplayName,
                Description = channel.Description,
            };
            // The group id serves as the team id in the path, because a team shares its group's
            // id; Graph returns the new channel, whose Id is passed back.
            Channel graphChannel = await SendGraphAsync<Channel>(HttpMethod.Post, $"/teams/{groupId}/channels", newChannel);
            return graphChannel.Id;
        }
    }
}
