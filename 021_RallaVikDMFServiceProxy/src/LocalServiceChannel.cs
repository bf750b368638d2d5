using System;
using System.Diagnostics;
using System.ServiceModel;
using System.ServiceModel.Channels;

namespace RallaVik.DMF.ServiceProxy
{
    /// <summary>
    /// Binding and address of the local service's endpoints, shared by the service host and its clients.
    /// Windows: net.pipe://localhost/DMF{session}/{name}. Mono has no named-pipe transport, so there:
    /// net.tcp://127.0.0.1:{port}/DMF{session}/{name} without security, one port per name, as Mono's
    /// service hosts cannot share a port.
    /// </summary>
    public static class LocalServiceChannel
    {
        private static readonly int s_sessionId = Process.GetCurrentProcess().SessionId;

        public static bool UseTcp { get; } = Type.GetType("Mono.Runtime") != null;

        /// <summary>
        /// DMF_LOCALSERVICE_PORT when set (a launched service inherits it), else 47000; names take the
        /// 1000 ports from there.
        /// </summary>
        public static int TcpBasePort { get; } =
            int.TryParse(Environment.GetEnvironmentVariable("DMF_LOCALSERVICE_PORT"), out int port) ? port : 47000;

        public static string GetAddress(string name)
        {
            if (!UseTcp)
                return string.Format("net.pipe://localhost/DMF{0}/{1}", s_sessionId, name);

            int offset = 0;
            foreach (char c in name)
                offset = (offset * 31 + c) % 1000;

            return string.Format("net.tcp://127.0.0.1:{0}/DMF{1}/{2}", TcpBasePort + offset, s_sessionId, name);
        }

        /// <summary>
        /// Receive timeout and every size quota are raised to their maximum so large XML
        /// payloads and idle pooled channels are not cut off by binding limits. A host takes one binding
        /// per endpoint: Mono serves the endpoints that share a binding object on one port. Under Mono a client's
        /// aborted channel leaves its factory working (MonoChannelAbortBindingElement).
        /// </summary>
        public static Binding CreateBinding(string bindingNamespace)
        {
            if (UseTcp)
            {
                var tcp = new NetTcpBinding(SecurityMode.None) { Namespace = bindingNamespace, MaxReceivedMessageSize = int.MaxValue, ReceiveTimeout = TimeSpan.MaxValue };
                SetMaxQuotas(tcp.ReaderQuotas);
                var custom = new CustomBinding(tcp);
                custom.Elements.Insert(0, new MonoChannelAbortBindingElement());
                return custom;
            }

            // this Namespace MUST match the NetNamedPipeActivationListener namespace!!
            var pipe = new NetNamedPipeBinding { Namespace = bindingNamespace, MaxReceivedMessageSize = int.MaxValue, ReceiveTimeout = TimeSpan.MaxValue };
            SetMaxQuotas(pipe.ReaderQuotas);
            return pipe;
        }

        /// <summary>
        /// Under Mono, lets the endpoint's Task-returning operations work (see MonoTaskOperationBehavior);
        /// hosts call it on each endpoint they add, clients on their channel factory's endpoint.
        /// </summary>
        public static void SupportTaskOperations(System.ServiceModel.Description.ServiceEndpoint endpoint)
        {
            if (UseTcp)
                MonoTaskOperationBehavior.Apply(endpoint.Contract);
        }

        private static void SetMaxQuotas(System.Xml.XmlDictionaryReaderQuotas quotas)
        {
            quotas.MaxBytesPerRead = int.MaxValue;
            quotas.MaxArrayLength = int.MaxValue;
            quotas.MaxDepth = int.MaxValue;
            quotas.MaxNameTableCharCount = int.MaxValue;
            quotas.MaxStringContentLength = int.MaxValue;
        }
    }
}
