/*
 * Holds one monitor's handle, device-context value and device name.
 */
using System;

namespace pellaVik
{
    public class MonitorInfo
    {
        public IntPtr Desktop { get; set; }
        public IntPtr Handle { get; set; }
        public string Name { get; set; }
    }
}
