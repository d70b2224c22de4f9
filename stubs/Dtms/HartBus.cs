// Stand-in device: the HART bus behind the stand-in gateway, with the field devices on it. Each device holds
// its own parameter values and its status byte; commands are "READ" (answers "name=value;..."), "WRITE name=value;..."
// and "CMD0" (HART command 0: answers the device status byte). Each device has its device type, as its scan reports it.
using System.Collections.Generic;
using System.Linq;

namespace StandInDtms
{
    public static class HartBus
    {
        private static readonly Dictionary<string, Dictionary<string, string>> s_Devices = new Dictionary<string, Dictionary<string, string>>
        {
            { "0", Values("PT-101", "bar", "0", "10", "0.5") },
            { "1", Values("TT-102", "degC", "-50", "150", "1") },
        };

        internal static Dictionary<string, string> Values(string tag, string unit, string lower, string upper, string damping)
        {
            return new Dictionary<string, string> { { "Tag", tag }, { "Unit", unit }, { "LowerRange", lower }, { "UpperRange", upper }, { "Damping", damping } };
        }

        private static readonly Dictionary<string, string> s_Types = new Dictionary<string, string> { { "0", "HART Device" }, { "1", "HART Temperature Device" } };

        public static string DeviceType(string address) { lock (s_Devices) return s_Types[address]; }

        private static readonly Dictionary<string, byte> s_Status = new Dictionary<string, byte>();

        /// <summary>Sets the device status byte at address: bit 7 failure, bit 4 check function, bit 0 out of specification.</summary>
        public static void SetStatus(string address, byte status) { lock (s_Devices) s_Status[address] = status; }

        public static string[] Addresses { get { lock (s_Devices) return s_Devices.Keys.ToArray(); } }

        public static string Execute(string address, string request)
        {
            lock (s_Devices)
            {
                Dictionary<string, string> dev;
                if (address == null || !s_Devices.TryGetValue(address, out dev)) return "ERROR no device at address " + address;
                if (request == "READ") return Format(dev);
                byte status;
                if (request == "CMD0") return s_Status.TryGetValue(address, out status) ? status.ToString() : "0";
                if (request.StartsWith("WRITE "))
                {
                    foreach (var kv in Parse(request.Substring(6))) dev[kv.Key] = kv.Value;
                    return "OK";
                }
                return "ERROR unknown command " + request;
            }
        }

        internal static string Format(Dictionary<string, string> values) { return string.Join(";", values.Select(kv => kv.Key + "=" + kv.Value)); }

        internal static Dictionary<string, string> Parse(string text)
        {
            return text.Split(new[] { ';' }, System.StringSplitOptions.RemoveEmptyEntries).Select(p => p.Split(new[] { '=' }, 2)).ToDictionary(p => p[0], p => p.Length > 1 ? p[1] : "");
        }
    }
}
