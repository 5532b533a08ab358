/*
 * Builds the device identifier that the activate, validate and logout requests send. It takes the
 * first IPv4 address that DNS lists for the local host name, and the first network interface that
 * is up and has a non-empty physical address. It hashes that MAC text with SHA-1 and keeps the
 * first four bytes as eight lowercase hex characters. The result is the hash, then ",ClientIP=",
 * then the address. Either part is left empty, with a warning logged, when it cannot be found.
 */
using System;
using System.Linq;
using System.Text;
using System.Net;
using System.Net.NetworkInformation;
using System.Net.Sockets;
using System.Security.Cryptography;
using GARRADEX.PeldevioCrossCutter;
using System.Diagnostics;
namespace GARRADEX.SpineClient
{
    public static class DeviceIdGenerator
    {
        public static string GetDeviceId()
        {
            string ip = string.Empty;
            string hostName = Dns.GetHostName();
            // Dns.GetHostEntry throws SocketException when the host name cannot be resolved, so in
            // that case the method throws instead of returning an id without an address.
            IPHostEntry hostEntry = Dns.GetHostEntry(hostName);
            if (hostEntry != null)
            {
                var addressList = hostEntry.AddressList;
                // Filtering on InterNetwork keeps only IPv4, so a host that resolves only to IPv6
                // addresses ends up with an empty ip.
                var foundHostAddress = addressList.Where(a => a.AddressFamily.Equals(AddressFamily.InterNetwork)).FirstOrDefault();
                if (foundHostAddress != null)
                {
                    ip = foundHostAddress.ToString();
                }
            }

            if (string.IsNullOrEmpty(ip))
            {
                Logger.LogData(TraceEventType.Warning, EventId.DeviceIdGeneratorNoIpAddress, 
                    string.Format("No ipaddress could be determined for machine {0} via dns"
                    , hostName));
            }

            var nic = NetworkInterface.GetAllNetworkInterfaces().Where(x => x.OperationalStatus == OperationalStatus.Up && !string.IsNullOrEmpty(x.GetPhysicalAddress().ToString())).FirstOrDefault();
            string macAddress = null;
            if (nic != null)
            {
                macAddress = nic.GetPhysicalAddress().ToString();
            }

            string deviceId = string.Empty;
            if (string.IsNullOrEmpty(macAddress))
            {
                Logger.LogData(TraceEventType.Warning, EventId.DeviceIdGeneratorNoMacAddress, string.Format("No mac address could be determined from network interfaces"));
            }
            else 
            {
                SHA1 sha1 = new SHA1CryptoServiceProvider();
                byte[] hashedBytes = sha1.ComputeHash(Encoding.Default.GetBytes(macAddress));
                if (hashedBytes.Length < 4)
                {
                    byte[] paddedResults = new byte[4];
                    Array.Copy(hashedBytes, paddedResults, hashedBytes.Length);
                    hashedBytes = paddedResults;
                }
                // BitConverter writes four bytes as, for example, "AB-CD-EF-01". Removing the
                // dashes and lowering the case gives "abcdef01".
                deviceId = BitConverter.ToString(hashedBytes, 0, 4).Replace("-", string.Empty).ToLowerInvariant();
            }

            // With no MAC address the id starts directly with ",ClientIP=". With no IP address it
            // ends with "=".
            string deviceFullId = deviceId + ",ClientIP=" + ip;

            return deviceFullId;
        }
    }
}
