/*
 * Static helpers that forward telemetry calls to the telemetry service proxy, each making one
 * proxy call inside RunOnChannel. TrackException sends the exception as a byte array produced by
 * BinaryFormatter, together with its full type name. TrackRightClickTreeViewCommand sends an
 * ordinary event that carries one fixed marker property.
 */
using System;
using System.IO;
using System.Runtime.Versioning;
using System.Runtime.Serialization.Formatters.Binary;
using System.Collections.Generic;
using RallaVik.DMF.ServiceTypes;

namespace RallaVik.DMF.ServiceProxy
{
     public static class TelemetryServiceClient
     {
        public static void TrackEvent(string eventName)
        {
           ServiceClient.TelemetryService.RunOnChannel(proxy => {
               proxy.TrackEvent(eventName);
           });
        }

        public static void TrackEventWithProperties(string eventName, IDictionary<string, string> properties)
        {
            ServiceClient.TelemetryService.RunOnChannel(proxy => {
               proxy.TrackEventWithProperties(eventName, properties);
            });
        }

        /// <summary>
        /// Maps to the proxy's TrackTraceWithProperties operation.
        /// </summary>
        public static void TrackTrace(string message, IDictionary<string, string> properties)
        {
            ServiceClient.TelemetryService.RunOnChannel(proxy => {
               proxy.TrackTraceWithProperties(message, properties);
            });
        }

        public static void DisableTelemetry(bool disableTelemetry)
        {
            ServiceClient.TelemetryService.RunOnChannel(proxy => {
               proxy.DisableTelemetry(disableTelemetry);
            });
        }

        public static void TrackException(Exception ex, IDictionary<string, string> properties)
        {
            // Serialization happens before any channel is used. An exception object that
            // BinaryFormatter cannot serialize throws here, and nothing is sent.
            var formatter = new BinaryFormatter();
            using (var stream = new MemoryStream())
            {
                formatter.Serialize(stream, ex);
                byte[] exceptionData = stream.ToArray();

                ServiceClient.TelemetryService.RunOnChannel(proxy => {
                    proxy.TrackException(exceptionData, ex.GetType().FullName, properties);
                });
            }
        }

        /// <summary>
        /// Sent as an event named after the command, with "TreeViewCommand" set to "True" so these
        /// events can be told apart from others.
        /// </summary>
        public static void TrackRightClickTreeViewCommand(string commandName)
        {
            ServiceClient.TelemetryService.RunOnChannel(proxy => {
                proxy.TrackEventWithProperties(commandName, new Dictionary<string, string>() {
                   { "TreeViewCommand", "True" } });
            });
        }
    }

}
