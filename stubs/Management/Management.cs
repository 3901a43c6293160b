// Stand-in for System.Management (WMI), which Mono does not implement. There is no WMI here, so
// every query finds nothing: a search for Win32_Processor returns no processor.
using System.Collections;
using System.Collections.Generic;

namespace System.Management {
    public class ManagementObjectSearcher {
        private readonly string query;

        public ManagementObjectSearcher(string queryString) {
            query = queryString;
        }

        public ManagementObjectCollection Get() {
            return new ManagementObjectCollection(new List<ManagementObject>());
        }
    }

    public class ManagementObjectCollection : IEnumerable {
        private readonly List<ManagementObject> oggetti;

        internal ManagementObjectCollection(List<ManagementObject> trovati) {
            oggetti = trovati;
        }

        public IEnumerator GetEnumerator() {
            return oggetti.GetEnumerator();
        }
    }

    public class ManagementObject {
        private readonly Dictionary<string, object> proprieta = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);

        public object this[string propertyName] {
            get {
                object valore;
                return proprieta.TryGetValue(propertyName, out valore) ? valore : null;
            }
        }
    }
}
