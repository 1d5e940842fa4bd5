/*
 * Drives SMS sending, the internal-service wrapper and NetUtility against stub services on
 * loopback ports. The tests point settings at each stub by replacing MxAppSettingsBase.Provider,
 * which is static and so seen by every later settings read.
 */
using System;
using System.Collections.Specialized;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.ServiceModel;
using Brinofen.Common.Cache;
using Brinofen.Configuration;
using InternalService.Stub;
using MessageNet.Stub;
using Xunit;

namespace Brinofen.Common.Tests
{
    public class ServiceTests
    {
        static string FreeLoopbackUrl()
        {
            // Port 0 lets the OS pick a free port. The listener is stopped so the stub can bind
            // the port.
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            var port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            return "http://127.0.0.1:" + port;
        }

        [Fact]
        public void SendSms_lodges_one_message_per_recipient_with_the_configured_account()
        {
            var url = FreeLoopbackUrl() + "/dotnet/lodge.asmx";
            MxAppSettingsBase.Provider = new MxSettingsProvider(new NameValueCollection {
                { "MessageNetLodgeUrl", url }, { "SMSUser", "store" }, { "SMSPassword", "pw" } });
            using (var lodge = new Lodge(url))
            {
                SMS.SendSms("Fridge alarm", new[] { "0400000001", "0400000002" });
                // The single-recipient call's return value is expected to be "3".
                Assert.Equal("3", SMS.SendSms("Door open", "0400000003"));
                Assert.Equal(new[] { "store 0400000001 Fridge alarm", "store 0400000002 Fridge alarm", "store 0400000003 Door open" },
                    lodge.Messages.Select(m => m.Username + " " + m.PhoneNumber + " " + m.Text));
            }
            // Once the stub is disposed nothing answers at the URL, so sending fails with a
            // CommunicationException.
            Assert.ThrowsAny<CommunicationException>(() => SMS.SendSms("x", "1"));
        }

        [Fact]
        public void InternalServiceWrapper_pings_and_clears_the_cache_on_every_call()
        {
            var live = FreeLoopbackUrl();
            // Two base URLs are configured: the live stub first, then a second free port where
            // nothing listens.
            MxAppSettingsBase.Provider = new MxSettingsProvider(new NameValueCollection { { "InternalServiceBaseUrl", live + "," + FreeLoopbackUrl() } });
            using (new InternalService.Stub.InternalService(live))
            {
                var wrapper = new InternalServiceWrapper();
                Assert.True(wrapper.PingServer());
                CommonCache.Insert("k", 1, DateTime.MaxValue, TimeSpan.FromMinutes(5));
                Assert.Equal("Cache cleared", wrapper.ClearCache().Message);
                // Clearing through the service is expected to empty the local CommonCache as well.
                Assert.Null(CommonCache.Get<object>("k"));
                Assert.True(wrapper.PingServer());
            }
            // With the stub disposed neither URL answers, so the ping reports false.
            Assert.False(new InternalServiceWrapper().PingServer());
        }

        [Fact]
        public void GetIP4Address_gives_the_hosts_IPv4_or_else_the_local_machines()
        {
            Assert.Equal("127.0.0.1", NetUtility.GetIP4Address("localhost"));
            // For the IPv6 loopback name the result must still be an IPv4 address.
            Assert.Equal(AddressFamily.InterNetwork, IPAddress.Parse(NetUtility.GetIP4Address("::1")).AddressFamily);
        }
    }
}
