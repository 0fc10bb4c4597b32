/*
 * Runs a console process that hosts the WCF `Service` and also offers a cached net.tcp client
 * factory for calling it via `IService`. `Main` loads the Sage assemblies, opens the host and
 * stamps `API.LastActivity` as the start of activity. It then starts a one-minute timer that ends
 * the process once that stamp is more than an hour old.
 */
using Sage200APIHelper;
using Sage200APIHelper.Helpers;
using System;
using System.ServiceModel;
using System.ServiceModel.Channels;
using System.ServiceModel.Description;
using System.Threading;

namespace Sage200API
{
    public class Application
    {
        /// <summary>
        /// Two-hour timeouts and `int.MaxValue` size limits allow long-running calls with large XML
        /// payloads; `GetService` uses this binding for its client channels.
        /// </summary>
        private static NetTcpBinding _netTcpBinding = new NetTcpBinding
        {
            ReceiveTimeout = new TimeSpan(2, 0, 0),
            SendTimeout = new TimeSpan(2, 0, 0),
            OpenTimeout = new TimeSpan(2, 0, 0),
            CloseTimeout = new TimeSpan(2, 0, 0),
            MaxBufferPoolSize = int.MaxValue,
            MaxBufferSize = int.MaxValue,
            MaxReceivedMessageSize = int.MaxValue,
        };

        private static void Main(string[] args)
        {
            Sage200Helper.FindAssemblies();

            var serviceHost = new ServiceHost(typeof(Service));
            var serviceDebugBehaviour = serviceHost.Description.Behaviors.Find<ServiceDebugBehavior>();
            serviceDebugBehaviour.HttpHelpPageEnabled = false;
            serviceHost.Open();
            API.LastActivity = DateTime.Now;

            // The first tick runs at once, then one runs every 60000 ms.
            System.Threading.Timer timer = new System.Threading.Timer(TimerElapsed, null, 0, 60000);

            Console.WriteLine($"Contoso Sage 200 API started @{DateTime.Now}");
            Console.Read();
            // Keeps the timer reachable until `Console.Read` returns, so it cannot be collected
            // and stop ticking.
            GC.KeepAlive(timer);
        }

        private static ChannelFactory<IService> _factory;

        public static IService GetService()
        {
            var endpoint = new EndpointAddress(Constants.API_ADDRESS);
            // The factory is built on the first call and reused after that, so the endpoint built
            // on later calls is not used.
            var factory = _factory ?? (_factory = new ChannelFactory<IService>(_netTcpBinding, endpoint));
            return factory.CreateChannel();
        }

        private static void TimerElapsed(object o)
        {
            // For example, if `LastActivity` is 09:00, the tick at 10:01 compares against 09:01
            // and exits, while the tick at 09:59 does not.
            if (API.LastActivity < DateTime.Now.AddHours(-1))
            {
                Console.WriteLine("Exiting ...");
                Environment.Exit(0);
            }
        }
    }
}
