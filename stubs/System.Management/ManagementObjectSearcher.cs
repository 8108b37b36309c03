// Stand-in for Windows WMI (System.Management), which Mono does not implement: only the members
// SerialPortDriver calls. A query on Win32_PnPEntity answers one object a caption listed in the
// environment variable PNP_ENTITY_CAPTIONS (separated by ';'); none when it is unset.
using System;
using System.Collections.Generic;

namespace System.Management
{
    public class ManagementObjectSearcher
    {
        private readonly string _query;

        public ManagementObjectSearcher(string queryString)
        {
            _query = queryString;
        }

        public IEnumerable<ManagementObject> Get()
        {
            var found = new List<ManagementObject>();
            string captions = Environment.GetEnvironmentVariable("PNP_ENTITY_CAPTIONS");
            if (captions != null && _query.IndexOf("FROM Win32_PnPEntity", StringComparison.OrdinalIgnoreCase) >= 0)
            {
                foreach (string caption in captions.Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries))
                {
                    found.Add(new ManagementObject(caption));
                }
            }
            return found;
        }
    }

    public class ManagementObject
    {
        private readonly string _caption;

        public ManagementObject(string caption)
        {
            _caption = caption;
        }

        public object this[string propertyName]
        {
            get { return propertyName == "Caption" ? _caption : null; }
        }
    }
}
