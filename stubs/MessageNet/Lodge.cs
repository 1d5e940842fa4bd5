// Stands in for MessageNet's Lodge SOAP web service (lodge.asmx), of which the code calls
// LodgeSMSMessage only: a WCF BasicHttpBinding service at the loopback address it is given. Each
// lodged SMS is split into one message per comma-separated phone number and kept in Messages; the
// answer is the new messages' ids, comma-joined.
using System;
using System.Collections.Generic;
using System.Linq;
using System.ServiceModel;
using System.Threading;

namespace MessageNet.Stub
{
    [ServiceContract(Namespace = Lodge.Namespace)]
    public interface ILodge
    {
        [OperationContract(Action = Lodge.Namespace + "/LodgeSMSMessage"), XmlSerializerFormat]
        string LodgeSMSMessage(string Username, string Pwd, string PhoneNumber, string PhoneMessage);
    }

    public class Sms
    {
        public int Id;
        public string Username, PhoneNumber, Text;
    }

    [ServiceBehavior(InstanceContextMode = InstanceContextMode.Single, ConcurrencyMode = ConcurrencyMode.Multiple)]
    public class Lodge : ILodge, IDisposable
    {
        public const string Namespace = "http://www.messagenet.com.au/dotnet";
        public readonly List<Sms> Messages = new List<Sms>();
        readonly ServiceHost _host;

        public Lodge(string address)
        {
            _host = new ServiceHost(this);
            _host.AddServiceEndpoint(typeof(ILodge), new BasicHttpBinding(), address);
            OnOwnThread(_host.Open);
        }

        public string LodgeSMSMessage(string Username, string Pwd, string PhoneNumber, string PhoneMessage)
        {
            lock (Messages)
            {
                var ids = new List<int>();
                foreach (var number in (PhoneNumber ?? "").Split(',').Select(x => x.Trim()).Where(x => x != ""))
                {
                    var sms = new Sms { Id = Messages.Count + 1, Username = Username, PhoneNumber = number, Text = PhoneMessage };
                    Messages.Add(sms);
                    ids.Add(sms.Id);
                }
                return string.Join(",", ids);
            }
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
