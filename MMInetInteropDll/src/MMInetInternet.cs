/*
 * Exposes route-metric operations as instance methods, each passing straight to the matching
 * Win32Interop static method and returning its Win32-style error code, where 0 means success.
 */
namespace MMInetInteropDll
{
    public class MMInetInternet
    {
        public int SetEthernetInternet()
        {
            return Win32Interop.setEthernetInternet();
        }

        public int SetWireLessInternet()
        {
            return Win32Interop.setWireLessInternet();
        }

        public int GetDefaultMetricValue(out int ethernetMetricValue, out int wirelessMetricValue)
        {
            // Both values stay -1 unless the interop call finds and matches the default routes.
            ethernetMetricValue = -1;
            wirelessMetricValue = -1;
            return Win32Interop.getDefaultMetricValue(ref ethernetMetricValue, ref wirelessMetricValue);
        }

        public int SetDefaultMetricValue(int ethernetMetricValue, int wirelessMetricValue)
        {
            return Win32Interop.setDefaultMetricValue(ethernetMetricValue, wirelessMetricValue);
        }
    }
}
