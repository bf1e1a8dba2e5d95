/*
 * Wraps a WCF client channel to the scheduler service, whose net.tcp address is read from the
 * local machine registry. The constructor builds the binding, factory and proxy only when an
 * address is set. Callers read Proxy inside a delegate passed to SendCommand. SendCommand rebuilds
 * a faulted or closed channel, runs the delegate, then closes both the channel and the factory. A
 * Faulted handler aborts the channel and builds a new one, and proxyCreated records whether the
 * last build worked.
 */
using Pegasus.Scheduler;
using System;
using System.Threading;
using System.ServiceModel;
using System.ServiceModel.Channels;

namespace Pegasus.Scheduler
{
    internal class Connection
    {
        ChannelFactory<ISchedulerMessage> tcpFactory;

        ISchedulerMessage tcpProxy;
        public ISchedulerMessage Proxy
        {
            get { return tcpProxy; }
        }

        bool proxyCreated = false;

        public Connection()
        {
            if (GetEndpoint() != string.Empty)
                MakeProxy();
        }

        void MakeProxy()
        {
            NetTcpBinding tcpBinding = new NetTcpBinding();
            // Raises every size quota to int.MaxValue so that large scheduler messages are not
            // rejected by the binding's default limits.
            tcpBinding.MaxReceivedMessageSize = int.MaxValue;
            tcpBinding.MaxBufferPoolSize = int.MaxValue;
            tcpBinding.MaxBufferSize = int.MaxValue;
            tcpBinding.ReaderQuotas.MaxArrayLength = int.MaxValue;
            tcpBinding.ReaderQuotas.MaxStringContentLength = int.MaxValue;
            tcpBinding.Security.Mode = SecurityMode.None;
            tcpBinding.Security.Transport.ClientCredentialType = TcpClientCredentialType.None;

            EndpointAddress endpoint = new EndpointAddress(new Uri(GetEndpoint()), new SpnEndpointIdentity(string.Empty), new AddressHeader[0]);

            tcpFactory = new ChannelFactory<ISchedulerMessage>(tcpBinding, endpoint);

            MakeActualProxy();
        }

        void ProxyFaulted(object sender, EventArgs e)
        {
            (tcpProxy as ICommunicationObject).Abort();

            MakeActualProxy();
        }

        void Close()
        {
            foreach (var opened in new[] { tcpProxy as ICommunicationObject, tcpFactory })
                try { opened.Close(); }
                catch { opened.Abort(); }
        }

        string GetEndpoint()
        {
            var endpoint = string.Empty;
            // If the key is absent, GetValue returns null and ToString throws. The catch turns
            // that into an empty string, which the constructor treats as no target.
            try
            {
                // Get the preferred method of contact from the registry
                endpoint = Microsoft.Win32.Registry.GetValue(@"HKEY_LOCAL_MACHINE\SOFTWARE\Pegasus\Scheduler", "Client Target", string.Empty).ToString();
            }
            catch { endpoint = string.Empty; }

            return endpoint;
        }

        void MakeActualProxy()
        {
            int retries = 0;

            try
            {
                tcpProxy = tcpFactory.CreateChannel();

                // Waits while the channel reports Opening, for at most 11 pauses of 100 ms
                // (retries is compared before it is incremented, 0 through 10), which is roughly
                // 1.1 seconds.
                while ((tcpProxy as ICommunicationObject).State == CommunicationState.Opening && retries++ <= 10)
                    Thread.Sleep(100);

                (tcpProxy as ICommunicationObject).Faulted += ProxyFaulted;

                proxyCreated = true;
            }
            catch { proxyCreated = false; }
        }

        public object SendCommand(Func<object> lambdaFunc)
        {
            object res;
            var state = (tcpProxy as ICommunicationObject)?.State;

            if (state == CommunicationState.Faulted || state == CommunicationState.Closed)
                MakeActualProxy();

            if (proxyCreated)
            {
                // Close runs even when the delegate throws, so each Connection serves one command,
                // and the exception still reaches the caller.
                try { res = lambdaFunc.Invoke(); }
                finally { Close(); }
            }
            else
                throw new InvalidOperationException("No defined target server to connect to");

            return res;
        }
    }
}
