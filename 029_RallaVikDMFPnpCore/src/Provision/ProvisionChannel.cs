/*
 * Provisions a Teams channel for a package and records it as a result component. Execute acts only
 * when the package holds a channel component and calls CreateChannel, which runs three bounded
 * retry loops in order: resolve the team id from the site collection and confirm the team exists,
 * create the channel through Graph, then read the channel's library folder URL into the context.
 * Execute then reads that URL back from the context, so CreateChannel must finish first. Warning
 * exceptions reach the caller unchanged, and other failures inside the retry block surface as
 * ProvisioningException.
 */
using RallaVik.DMF.PnpCore.Domain.Catalogue;
using RallaVik.DMF.PnpCore.Domain.Progress;
using RallaVik.DMF.PnpCore.Helpers;
using RallaVik.Solutions.Provisioning.Interfaces;
using RallaVik.Solutions.Provisioning.Shared.Domain.Response;
using RallaVik.Solutions.Provisioning.Shared.Domain.TM;
using Microsoft.Graph;
using System;
using System.Collections.Generic;
using System.Threading;

namespace RallaVik.DMF.PnpCore.Provision
{
    /// <summary>
    /// For separation of logical provisioning.
    /// </summary>
    internal static class ProvisionChannel
    {
        /// <summary>
        /// 
        /// </summary>
        /// <param name="packageProcessor"></param>
        /// <param name="context"></param>
        /// <param name="resultComponents"></param>
        /// <exception cref="ProvisioningException"></exception>
        internal static void Execute(PackageProcessor packageProcessor, PackageContext context, List<ResultComponent> resultComponents)
        {
            // Packages without a channel component skip this step entirely, adding no result
            // component and no progress.
            if (!context.ContainsChannelsComponent())
            {
                return;
            }

            context.DiagnosticsAddMinorDivider();
            context.DiagnosticsAppendLine("Create Channel");
            packageProcessor.UpdateUIMessage("Creating Channel", ProgressType.UpdateMessage);
            string channelId;
            // Sets context.CreatedChannelUrl as a side effect, which the result component below
            // reads; the returned id becomes the component's NonGuidId.
            CreateChannel(packageProcessor, context, out channelId);
            resultComponents.Add(new ResultComponent()
            {
                ComponentAsString = nameof(ProvisionedComponentType.Channel),
                Url = context.CreatedChannelUrl,
                ComponentTypes = ProvisionedComponentType.Channel,
                ProvisionedComponents = new List<IProvisionedComponent>()
                    {
                        new ProvisionedComponent() { ComponentType = ProvisionedComponentType.Channel, Url = context.CreatedChannelUrl,
                            NonGuidId = channelId }
                    }
            });
            // Progress advances by the number of listed channel components, while only the single
            // channel returned by GetChannel is created.
            packageProcessor.IncrementUIProgress(context.ChannelsComponentList.Count, ProgressType.LogIncrement);

        }


        /// <summary>
        /// Create a Channel
        /// </summary>
        /// <param name="packageProcessor"></param>
        /// <param name="packgeContext"></param>
        /// <param name="channelId"></param>
        private static void CreateChannel(PackageProcessor packageProcessor, PackageContext packgeContext, out string channelId)
        {
            // Read outside the try, so a failure here escapes without the ProvisioningException
            // wrapping at the end of the method.
            TmChannel channel = packgeContext.GetChannel();

            try
            {

                GraphHelper graphHelper = null;
                string teamId = null;
                channelId = null;
                
                // Up to seven attempts. An ordinary failure on attempts 0–3 waits 3 s, attempt 4
                // waits 20 s, attempt 5 waits 30 s and attempt 6 rethrows, so the worst case
                // sleeps 12 + 20 + 30 = 62 s before giving up.
                for (int r = 0; r < 7; r++)
                {
                    try
                    {
                        // Each attempt builds a new Graph client from the factory instead of
                        // reusing the previous attempt's client.
                        graphHelper = new GraphHelper(packageProcessor.HttpClientFactory.CreateGraphClient(packgeContext.WebApplicationUrl));

                        packgeContext.DiagnosticsAppendLineIndented(string.Format("HttpClientHelper.GetGroupId(channel.Url='{0}'):Retries={1}", channel.Url, r));
                        teamId = packageProcessor.HttpClientHelper.GetGroupIdFromSiteCollectionPropertyBag(channel.Url);

                        if (string.IsNullOrWhiteSpace(teamId))
                        {
                            // A missing team id is thrown as a warning, so it is not retried and
                            // does not wait out the delays below.
                            throw new ResponseWarningException("Unable to create channel. As the team information is not stored in the site collection '" + channel.Url + "'.");
                        }

                        // Only do if the team has been confirmed above. We are trying to ascertain the difference between the two.
                        if(!graphHelper.DoesTeamExist(teamId))
                        {
                            throw new ResponseWarningException("Unable to create channel, as this is a standalone SharePoint Team Site without an associated Microsoft Team." );
                        }

                        break;
                    }
                    catch (ResponseWarningException)
                    {
                        // Warnings bypass the retry delays and the outer wrapping, reaching the
                        // caller as they are.
                        throw;
                    }
                    catch (Exception)
                    {
                        if (r > 5)
                        {
                            throw;
                        }

                        if (r > 4)
                        {
                            Thread.Sleep(30000);
                        }
                        else
                        {
                            if (r > 3)
                            {
                                Thread.Sleep(20000);
                            }
                            else
                            {
                                Thread.Sleep(3000);
                            }
                        }
                    }
                }


                // Up to eleven attempts: failures on attempts 0–3 wait 3 s, 4–5 wait 15 s, 6–9
                // wait 20 s, and attempt 10 rethrows, a worst case of 12 + 30 + 80 = 122 s of
                // sleep.
                for (int r = 0; r < 11; r++)
                {
                    try
                    {
                        graphHelper = new GraphHelper(packageProcessor.HttpClientFactory.CreateGraphClient(packgeContext.WebApplicationUrl));

                        packgeContext.DiagnosticsAppendLineIndented(string.Format("{0}(groupId='{1}';channel.DisplayName='{2}';channel.DerivedFolderUrl='{3}'):Retries={4}", nameof(CreateChannel), teamId, channel.DisplayName, channel.DerivedFolderUrl, r));
                        channelId = graphHelper.CreateChannel(teamId, channel);

                        if (string.IsNullOrWhiteSpace(channelId))
                        {
                            // Caught by the catch below like any other failure, so an empty id is
                            // retried instead of ending the loop at once.
                            throw new ProvisioningException("Channel created, yet the returned channel Id is null.");
                        }

                        break;
                    }
                    catch (Exception)
                    {
                        if (r > 9)
                        {
                            throw;
                        }

                        if (r > 5)
                        {
                            Thread.Sleep(20000);
                        }
                        else if (r > 3)
                        {
                            Thread.Sleep(15000);
                        }
                        else
                        {
                            Thread.Sleep(3000);
                        }

                    }
                }

                // Exceptions from this loop never leave it: a null URL retries immediately with no
                // delay, an exception waits 3, 5 or 10 s, and after seven attempts the method
                // returns normally without calling SetCreatedChannelUrl.
                for (int r = 0; r < 7; r++)
                {
                    try
                    {
                        graphHelper = new GraphHelper(packageProcessor.HttpClientFactory.CreateGraphClient(packgeContext.WebApplicationUrl));

                        packgeContext.DiagnosticsAppendLineIndented(string.Format("{0}(groupId='{1}';channelId='{2}'):Retries={3}", nameof(GraphHelper.GetChannelLibraryFolderUrl), teamId, channelId, r));
                        string channelFolderUrl = graphHelper.GetChannelLibraryFolderUrl(teamId, channelId);
                        if (channelFolderUrl == null) continue;
                        packgeContext.SetCreatedChannelUrl(channelFolderUrl);
                        break;
                    }
                    catch (Exception)
                    {
                        if (r > 4)
                        {
                            Thread.Sleep(10000);
                        }
                        else if (r > 2)
                        {
                            Thread.Sleep(5000);
                        }
                        else
                        {
                            Thread.Sleep(3000);
                        }
                    }
                }
            }
            catch (ResponseWarningException)
            {
                throw;
            }
            catch (Exception ex)
            {
                // Wraps every other failure, including the exceptions rethrown by the final
                // attempts above, and prefixes the inner message.
                throw new ProvisioningException("Provisioning halted. Failed to create the channel. " + ex.Message, ex);
            }
        }

    }
}
