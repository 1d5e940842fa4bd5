// Stands in for the internal WCF service that InternalServiceWrapper calls: the contract
// IInternalService (Brinofen.Common) served over BasicHttpBinding at
// <base address>/Brinofen.EnterpriseServices/Internal/InternalService.svc. Ping answers with the
// server's time; ClearCache empties this process's Brinofen.Common cache (CommonCache.Clear).
using System;
using System.ServiceModel;
using System.Threading;
using Brinofen.Common.Cache;
using Brinofen.Common.InternalServiceClient;

namespace InternalService.Stub
{
    [ServiceBehavior(InstanceContextMode = InstanceContextMode.Single, ConcurrencyMode = ConcurrencyMode.Multiple)]
    public class InternalService : IInternalService, IDisposable
    {
        readonly ServiceHost _host;

        public InternalService(string baseAddress)
        {
            _host = new ServiceHost(this, new Uri(baseAddress.TrimEnd('/') + "/"));
            _host.AddServiceEndpoint(typeof(IInternalService), new BasicHttpBinding(), "Brinofen.EnterpriseServices/Internal/InternalService.svc");
            OnOwnThread(_host.Open);
        }

        public ServiceResponse Ping()
        {
            return new ServiceResponse { Message = Environment.MachineName, ServerTime = DateTime.Now };
        }

        public ServiceResponse ClearCache()
        {
            CommonCache.Clear();
            return new ServiceResponse { Message = "Cache cleared", ServerTime = DateTime.Now };
        }

        public void Dispose()
        {
            OnOwnThread(_host.Close);
        }

        // Mono's ServiceHost.Open and Close leave a transaction scope on the calling thread, after
        // which that thread's SqlClient calls fail; so they run on a thread of their own.
        static void OnOwnThread(Action action)
        {
            Exception error = null;
            var thread = new Thread(() => { try { action(); } catch (Exception e) { error = e; } });
            thread.Start();
            thread.Join();
            if (error != null) throw error;
        }
    }
}
