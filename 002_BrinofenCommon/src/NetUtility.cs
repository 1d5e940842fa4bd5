/*
 * Resolves a host name or address string to an IPv4 address. It returns the first InterNetwork
 * address for the given name. If there is none, it falls back to the first InterNetwork address of
 * the local host, and returns an empty string when neither lookup yields one.
 */
using System;
using System.Net;

namespace Brinofen.Common
{
    /// <summary>
    /// Provides utilities for network related functions.
    /// </summary>
    public static class NetUtility
    {
        /// <summary>
        /// Gets the I p4 address.
        /// </summary>
        /// <param name="ipAddr">The ip addr.</param>
        /// <returns></returns>
        public static string GetIP4Address(string ipAddr)
        {
            string IP4Address = String.Empty;

            foreach (IPAddress IPA in Dns.GetHostAddresses(ipAddr))
            {
                // Compares the enum name, so only IPv4 entries qualify and IPv6 ones are skipped.
                if (IPA.AddressFamily.ToString() == "InterNetwork")
                {
                    IP4Address = IPA.ToString();
                    break;
                }
            }

            if (IP4Address != String.Empty)
            {
                return IP4Address;
            }

            foreach (IPAddress IPA in Dns.GetHostAddresses(Dns.GetHostName()))
            {
                if (IPA.AddressFamily.ToString() == "InterNetwork")
                {
                    IP4Address = IPA.ToString();
                    break;
                }
            }

            return IP4Address;
        }
    }
}
