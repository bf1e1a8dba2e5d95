/*
 * Exposes a COM-visible command object that collects named string parameters and sends them with a
 * command name to the scheduler service, using a new Connection for each Send. The reply is kept
 * in _result so that Success and MessageText can be queried after Send returns. Commands beginning
 * with Authentication. or MtdVat. first get extra parameters describing the client machine: MAC
 * addresses, private IPs, a UTC timestamp, time zone, OS and device, screens and the Windows user
 * name, each percent-encoded. Any failure, including a missing server address, becomes an
 * unsuccessful result rather than an exception.
 */
using System;
using System.Linq;
using System.Management;
using System.Net;
using System.Net.NetworkInformation;
using System.Net.Sockets;
using System.Text.RegularExpressions;
using Microsoft.Win32;

namespace Pegasus.SchedulerInterface
{
    [System.Runtime.InteropServices.ComVisible(true), System.Runtime.InteropServices.Guid("881AD505-AD21-43D7-9E4A-BCE24B7BE5DF")]
    public class Command
    {
        /// <summary>
        /// Send does not clear this field, so parameters added before one Send are sent again with
        /// later Sends on the same instance.
        /// </summary>
        Pegasus.Scheduler.NamedStringsMessage _namedStringsParams;
        Pegasus.Scheduler.SimpleMessage _result = null;

        public Command()
        {
            _namedStringsParams = new Pegasus.Scheduler.NamedStringsMessage();
        }

        [System.Runtime.InteropServices.ComVisible(true), System.Runtime.InteropServices.DispId(1)]
        public bool Send(string commandName)
        {
            _result = null;

            try
            {
                Scheduler.Connection cnx = new Scheduler.Connection();

                if (commandName.StartsWith("Authentication.") ||
                    commandName.StartsWith("MtdVat."))
                    AutoIncludeAFHParameters();

                Func<object> lambdaFunc = () =>
                {
                    // Runs inside SendCommand after any faulted channel has been rebuilt, so Proxy
                    // is read when the lambda runs rather than when it is built.
                    return cnx.Proxy.RunCommand(commandName, _namedStringsParams);
                };

                // A reply that is not a SimpleMessage becomes null, which Send, Success and
                // MessageText report as failure and empty text.
                _result = cnx.SendCommand(lambdaFunc) as Scheduler.SimpleMessage;
            }
            catch (Exception e)
            {
                // Catches construction, parameter-collection and service errors alike. With no
                // registry target, the text reads "Unable to run command. No defined target server
                // to connect to".
                _result = new Scheduler.SimpleMessage { Success = false, MessageText = "Unable to run command. " + e.Message };
            }

            return _result?.Success ?? false;
        }

        [System.Runtime.InteropServices.ComVisible(true), System.Runtime.InteropServices.DispId(2)]
        public bool Success()
        {
            return _result?.Success ?? false;
        }

        [System.Runtime.InteropServices.ComVisible(true), System.Runtime.InteropServices.DispId(3)]
        public string MessageText()
        {
            return _result?.MessageText ?? string.Empty;
        }

        [System.Runtime.InteropServices.ComVisible(true), System.Runtime.InteropServices.DispId(4)]
        public void AddNamedParam(string name, string value)
        {
            if (_namedStringsParams == null)
                _namedStringsParams = new Pegasus.Scheduler.NamedStringsMessage();
            _namedStringsParams.AddItem(name, value);
        }

        void AutoIncludeAFHParameters()
        {
            #region MAC Address Logic
            string listMac = string.Empty;
            foreach (NetworkInterface n in NetworkInterface.GetAllNetworkInterfaces())
            {
                // Skips interfaces that are down or have no hardware address, such as loopback.
                // PhysicalAddress.ToString gives bare hex such as 001A2B3C4D5E.
                if (n.OperationalStatus == OperationalStatus.Up && !string.IsNullOrEmpty(n.GetPhysicalAddress().ToString()))
                {
                    // Adds a comma only once the list is non-empty, so two adapters give "A,B"
                    // with no leading comma.
                    listMac += (listMac == string.Empty ? string.Empty : ",") + PercentEncode(n.GetPhysicalAddress().ToString());
                }
            }

            AddNamedParam("Override.AFH.Gov-Client-MAC-Addresses", listMac);

            #endregion

            #region List of local IPs Encoded

            string hostName = Dns.GetHostName();
            string listIps = string.Empty;

            IPAddress[] hostAddresses = Dns.GetHostAddresses(hostName);
            foreach (IPAddress address in hostAddresses)
            {
                if (IsPrivateAddress(address))
                {
                    listIps += (listIps == string.Empty ? string.Empty : ",") + PercentEncode(address.ToString());
                }
            }

            // When no address is private, the first resolved address is sent instead, so the value
            // is empty only if the host resolves to nothing.
            if (listIps == string.Empty && hostAddresses.Length > 0)
                listIps = PercentEncode(hostAddresses[0].ToString());

            AddNamedParam("Override.AFH.Gov-Client-Local-IPs", listIps);

            #endregion

            #region Timestamp UTC in ISO 8601, format with ‘Z’ signifying UTC

            // Gives millisecond precision. T and Z are not format specifiers, so they appear
            // literally.
            var timestamp = DateTime.UtcNow.ToString("yyyy-MM-ddTHH:mm:ss.fffZ");

            AddNamedParam("Override.AFH.Gov-Client-Local-IPs-Timestamp", timestamp);

            #endregion

            #region Timezone

            // Round to whole minutes so the small gap between the two clock reads does not skew the offset
            TimeSpan timeZoneDiff = TimeSpan.FromMinutes(Math.Round((DateTime.Now - DateTime.UtcNow).TotalMinutes));
            // A local offset of -330 minutes gives Hours -5 and Minutes -30. The sign comes from
            // the total, and Abs strips it from both parts, giving UTC-05:30.
            string tz = "UTC" + (timeZoneDiff.TotalMinutes >= 0 ? "+" : "-") +
                        Math.Abs(timeZoneDiff.Hours).ToString("D2") +
                        ":" +
                        Math.Abs(timeZoneDiff.Minutes).ToString("D2");

            // Any string that does not have the UTC+hh:mm shape is replaced by UTC+00:00.
            if (!Regex.IsMatch(tz, @"^UTC[+-]\d{2}:\d{2}$"))
                tz = "UTC+00:00";

            AddNamedParam("Override.AFH.Gov-Client-Timezone", tz);
            #endregion

            #region User Agent

            // This default is sent when WMI returns no computer system entry or both values are
            // blank.
            string device = "device-manufacturer=&device-model=";

            using (var searcher = new ManagementObjectSearcher(new SelectQuery("Select * from Win32_ComputerSystem")))
            {
                foreach (var item in searcher.Get().OfType<ManagementObject>())
                {
                    item.Get();

                    // A null property makes ToString throw. That exception leaves this method, and
                    // Send reports it as a failed command.
                    var manu = item["Manufacturer"].ToString().Trim();
                    var model = item["Model"].ToString().Trim();
                    // If several entries have a non-blank manufacturer or model, the last one
                    // wins.
                    if (!string.IsNullOrWhiteSpace(manu) || !string.IsNullOrWhiteSpace(model))
                        device = "device-manufacturer=" + PercentEncode(manu) + "&device-model=" + PercentEncode(model);
                }
            }

            // The result looks like os-family=Windows&os-version=Microsoft%20Windows%2010%20Pro
            // followed by the device pair.
            string userAgent = "os-family=Windows&os-version=" + PercentEncode(FriendlyOSName().Trim()) + "&" + device;

            AddNamedParam("Override.AFH.Gov-Client-User-Agent", userAgent);

            #endregion

            #region Screen Size in the format width=1920&height=1080&scaling-factor=100&colour-depth=32

            string listScreens = string.Empty;

            foreach (var screen in System.Windows.Forms.Screen.AllScreens)
            {
                // Each screen gives one comma-separated entry such as
                // width=1920&height=1080&scaling-factor=1.25&colour-depth=32. The factor is
                // GetFactor's fraction, formatted by double.ToString under the current culture.
                listScreens += (listScreens == string.Empty ? string.Empty : ",") +
                        "width=" + PercentEncode(screen.Bounds.Size.Width.ToString()) +
                        "&height=" + PercentEncode(screen.Bounds.Size.Height.ToString()) +
                        "&scaling-factor=" + PercentEncode(screen.GetFactor().ToString()) +
                        "&colour-depth=" + PercentEncode(screen.BitsPerPixel.ToString());
            }

            AddNamedParam("Override.AFH.Gov-Client-Screens", listScreens);

            #endregion

            #region User name (Win Login)

            var user = Environment.UserName.Trim();
            // A blank login name is replaced with administrator, so the os= value is never empty.
            if (string.IsNullOrWhiteSpace(user))
                user = "administrator";

            string clientUserId = "os=" + PercentEncode(user);

            AddNamedParam("Override.AFH.Gov-Client-User-IDs", clientUserId);

            #endregion
        }

        /// <summary>
        /// Beyond the IPv4 ranges noted below, IPv6 link-local or site-local addresses count as
        /// private. Every other address family, and any exception, gives false.
        /// </summary>
        bool IsPrivateAddress(IPAddress ipAddress)
        {
            try
            {
                bool toReturn = false;

                switch (ipAddress.AddressFamily)
                {
                    case AddressFamily.InterNetwork:
                        {
                            byte[] addrBytes = ipAddress.GetAddressBytes();
                            toReturn =
                                addrBytes[0] == 10 || // 10.0.0.0 / 8
                                (addrBytes[0] == 172 && (addrBytes[1] >= 16 && addrBytes[1] <= 31)) || // 172.16.0.0 / 12
                                (addrBytes[0] == 192 && addrBytes[1] == 168); // 192.168.0.0 / 16
                        }
                        break;
                    case AddressFamily.InterNetworkV6:
                        {
                            toReturn = (ipAddress.IsIPv6LinkLocal || ipAddress.IsIPv6SiteLocal);
                        }
                        break;
                }

                return toReturn;
            }
            catch { return false; }
        }

        private static string HKLM_GetString(string path, string key)
        {
            try
            {
                using (RegistryKey rk = Registry.LocalMachine.OpenSubKey(path))
                {
                    // Returns empty when the subkey is absent, but a missing value comes back as
                    // null from the cast instead.
                    if (rk == null) return "";
                    return (string)rk.GetValue(key);
                }
            }
            catch { return ""; }
        }

        private static string FriendlyOSName()
        {
            string ProductName = HKLM_GetString(@"SOFTWARE\Microsoft\Windows NT\CurrentVersion", "ProductName");
            string CSDVersion = HKLM_GetString(@"SOFTWARE\Microsoft\Windows NT\CurrentVersion", "CSDVersion");
            if (ProductName != "")
                return (ProductName.StartsWith("Microsoft") ? "" : "Microsoft ") + ProductName + (CSDVersion != "" ? " " + CSDVersion : "");
            // This fallback is used when the product name is empty, including when the registry
            // read failed.
            return "Microsoft Windows";
        }

        private static string PercentEncode(string value)
        {
            string output = Uri.EscapeDataString(value);

            // Uri.EscapeDataString may leave these characters unescaped, so each is replaced by
            // its uppercase %XX form from HexEscape. For example, "a (b)" becomes "a%20%28b%29".
            string AdditionalCharsToEscape = "!*'()";
            for (int i = 0; i < AdditionalCharsToEscape.Length; i++)
                output = output.Replace(AdditionalCharsToEscape[i].ToString(), Uri.HexEscape(AdditionalCharsToEscape[i]));

            return output;
        }
    }
}
