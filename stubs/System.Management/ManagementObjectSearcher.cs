// Stand-in for WMI (System.Management), used on Linux in place of Mono's, whose Get() is not
// implemented. Win32_PnPEntity lists the stand-in modules: each subfolder of the folder that
// CSR_DEVICES names is one USB module, csrN in normal mode and dfuN in DFU mode.
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;

namespace System.Management
{
    public class ManagementException : Exception
    {
    }

    public class ManagementObject
    {
        private readonly Dictionary<string, object> properties;

        internal ManagementObject(Dictionary<string, object> properties)
        {
            this.properties = properties;
        }

        public object this[string propertyName] => properties.TryGetValue(propertyName, out object value) ? value : null;

        public override string ToString() => (string)properties["DeviceID"];
    }

    public class ManagementObjectSearcher
    {
        private readonly string query;

        public ManagementObjectSearcher(string scope, string queryString)
        {
            query = queryString;
        }

        /// <summary>
        /// Answers "... WHERE DeviceID like 'pattern'": % stands for any text, _ for one character,
        /// and a backslash escapes the next character of the WQL string.
        /// </summary>
        public ManagementObject[] Get()
        {
            Match like = Regex.Match(query, @"\bDeviceID\s+like\s+'((?:[^'\\]|\\.)*)'", RegexOptions.IgnoreCase);
            if (!like.Success) throw new ManagementException();
            string pattern = Regex.Replace(like.Groups[1].Value, @"\\(.)", "$1");
            var regex = new Regex("^" + Regex.Escape(pattern).Replace("%", ".*").Replace("_", ".") + "$", RegexOptions.IgnoreCase);

            string root = Environment.GetEnvironmentVariable("CSR_DEVICES");
            if (root == null || !Directory.Exists(root)) return new ManagementObject[0];
            return Directory.GetDirectories(root)
                .Select(Path.GetFileName)
                .Where(name => Regex.IsMatch(name, @"^(csr|dfu)\d+$"))
                .OrderBy(name => int.Parse(name.Substring(3)))
                .Select(name => (name.StartsWith("csr") ? @"USB\VID_0A12&PID_0001\" : @"USB\VID_0A12&PID_FFFF\") + name)
                .Where(id => regex.IsMatch(id))
                .Select(id => new ManagementObject(new Dictionary<string, object> { { "DeviceID", id }, { "Status", "OK" } }))
                .ToArray();
        }
    }
}
