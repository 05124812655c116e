/*
 * Lists display monitors through user32 and reads or changes monitor settings through the dxva2
 * monitor configuration API. GetMonitors returns MonitorInfo objects whose Desktop property holds
 * the monitor handle. The other public methods each take one of those objects and open its
 * physical monitors with GetPhysicalMonitors. They act on the first physical monitor only and
 * release the handles in a finally block. Errors are never thrown back to callers: each method
 * catches the exception and writes it to a daily log file through WriteError. It then returns an
 * empty string, false, or the list collected so far.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Text;

namespace pellaVik
{
    public class DDCTools
    {
        [DllImport("dxva2.dll", SetLastError = true)]
        private static extern bool GetVCPFeatureAndVCPFeatureReply(IntPtr hMonitor, char code, IntPtr i, out uint currentValue, out uint maxValue);
        [DllImport("dxva2.dll", SetLastError = true)]
        private static extern bool GetPhysicalMonitorsFromHMONITOR(IntPtr hMonitor, uint dwPhysicalMonitorArraySize, [Out] PHYSICAL_MONITOR[] pPhysicalMonitorArray);
        [DllImport("dxva2.dll", SetLastError = true)]
        private static extern bool GetNumberOfPhysicalMonitorsFromHMONITOR(IntPtr hMonitor, out uint pdwNumberOfPhysicalMonitors);
        [DllImport("dxva2.dll", SetLastError = true)]
        private static extern bool GetCapabilitiesStringLength(IntPtr hMonitor, out uint length);
        [DllImport("dxva2.dll", SetLastError = true)]
        private static extern bool CapabilitiesRequestAndCapabilitiesReply(IntPtr hMonitor, StringBuilder output, uint length);
        [DllImport("dxva2.dll", SetLastError = true)]
        private static extern bool SetVCPFeature(IntPtr hMonitor, char code, uint val);
        [DllImport("dxva2.dll", SetLastError = true)]
        private static extern bool DestroyPhysicalMonitors(uint dwPhysicalMonitorArraySize, PHYSICAL_MONITOR[] pPhysicalMonitorArray);
        [DllImport("user32.dll", CharSet = CharSet.Auto)]
        private static extern bool GetMonitorInfo(HandleRef hmonitor, [In, Out] MonitorInfoEx info);
        [DllImport("user32", SetLastError = true)]
        private static extern bool EnumDisplayMonitors(IntPtr hdc, IntPtr lpRect, MonitorEnumProc callback, int dwData);
        /// <summary>
        /// Callback shape for EnumDisplayMonitors; returning true tells Windows to go on to the
        /// next monitor, and pRect receives that monitor's rectangle.
        /// </summary>
        private delegate bool MonitorEnumProc(IntPtr hMonitor, IntPtr hdc, ref Rect pRect, int dwData);
        private const int PHYSICAL_MONITOR_DESCRIPTION_SIZE = 128;
        private const int MonitorinfofPrimary = 0x00000001;

        public List<MonitorInfo> GetMonitors()
        {
            List<MonitorInfo> monitors = new List<MonitorInfo>();
            try
            {
                // With both arguments null, Windows enumerates every monitor of the virtual
                // desktop and calls the anonymous callback once per monitor before this call
                // returns. The HMONITOR becomes Desktop, and the callback's device-context
                // argument becomes Handle.
                EnumDisplayMonitors(IntPtr.Zero, IntPtr.Zero,
                delegate (IntPtr hMonitor, IntPtr hdc, ref Rect prect, int d)
                {
                    monitors.Add(new MonitorInfo() { Desktop = hMonitor, Handle = hdc });
                    return true;
                }, 0);

                // add monitor names
                foreach (MonitorInfo monitor in monitors)
                {
                    MonitorInfoEx mEx = new MonitorInfoEx();
                    // The return value is ignored: if the call fails, szDevice keeps its 32 zero
                    // chars and Name ends up as an empty string after the trim below.
                    GetMonitorInfo(new HandleRef(null, monitor.Desktop), mEx);
                    // The device name is copied out of the fixed 32-char buffer, and TrimEnd
                    // strips the zero padding that follows the name.
                    monitor.Name = (new string(mEx.szDevice)).TrimEnd('\0');
                }
            }
            catch (Exception ex)
            {
                if (ex != null && !String.IsNullOrEmpty(ex.Message))
                {
                    if (ex.InnerException != null && !String.IsNullOrEmpty(ex.InnerException.Message))
                    {
                        WriteError(String.Format("GetMonitors: Fehlermeldung: {0}, InnerException: {1}", ex.Message, ex.InnerException.Message));
                    }
                    else
                    {
                        WriteError(String.Format("GetMonitors: Fehlermeldung: {0}", ex.Message));
                    }
                }
            }
            return monitors;
        }

        public string GetCapabilities(MonitorInfo monitorInfo)
        {
            uint capStrLenUint = 0;
            StringBuilder capStrSB = null;
            PHYSICAL_MONITOR[] pPhysicalMonitorArray = null;
            try
            {
                // Only element 0 is used. If the array is empty, indexing it throws; the catch
                // logs the error and the method returns an empty string.
                pPhysicalMonitorArray = GetPhysicalMonitors(monitorInfo.Desktop);
                if (pPhysicalMonitorArray != null)
                {
                    if (!GetCapabilitiesStringLength(pPhysicalMonitorArray[0].hPhysicalMonitor, out capStrLenUint))
                    {
                        capStrSB = null;
                    }

                    // A length of 0 skips the request, so capStrSB stays null and the method
                    // returns an empty string.
                    if (capStrLenUint != 0)
                    {
                        // The buffer capacity is the reported length, and that same capacity is
                        // passed as the size limit. If the request fails, the builder is dropped
                        // and the result is an empty string.
                        capStrSB = new StringBuilder((int)capStrLenUint);
                        if (!CapabilitiesRequestAndCapabilitiesReply(pPhysicalMonitorArray[0].hPhysicalMonitor, capStrSB, (uint)capStrSB.Capacity))
                        {
                            capStrSB = null;
                        }
                    }
                }
                if (capStrSB == null)
                {
                    return "";
                }
                return capStrSB.ToString();
            }
            catch (Exception ex)
            {
                if (ex != null && !String.IsNullOrEmpty(ex.Message))
                {
                    if (ex.InnerException != null && !String.IsNullOrEmpty(ex.InnerException.Message))
                    {
                        WriteError(String.Format("GetCapabilities: Fehlermeldung: {0}, InnerException: {1}", ex.Message, ex.InnerException.Message));
                    }
                    else
                    {
                        WriteError(String.Format("GetCapabilities: Fehlermeldung: {0}", ex.Message));
                    }
                }
            }
            finally
            {
                // The handles are released on every path once the call is done.
                if (pPhysicalMonitorArray != null)
                    DestroyPhysicalMonitors((uint)pPhysicalMonitorArray.Length, pPhysicalMonitorArray);
            }
            // Reached only after an exception has been caught and logged; the finally block has
            // already released the handles.
            return "";
        }

        public bool SetDDCFeature(MonitorInfo monitorInfo, string code, uint val)
        {
            bool retval = false;
            PHYSICAL_MONITOR[] pPhysicalMonitorArray = null;
            try
            {
                pPhysicalMonitorArray = GetPhysicalMonitors(monitorInfo.Desktop);
                if (pPhysicalMonitorArray != null)
                {
                    // code is parsed as hexadecimal, so "10" becomes 16 and "1F" becomes 31. Text
                    // that is not hex throws FormatException, which is logged, and the method
                    // returns false.
                    char nCode = (char)int.Parse(code, NumberStyles.HexNumber);
                    // The result is the API's success flag for writing val to the first physical
                    // monitor; val is passed through unchanged.
                    retval = SetVCPFeature(pPhysicalMonitorArray[0].hPhysicalMonitor, nCode, val);
                }
            }
            catch (Exception ex)
            {
                if (ex != null && !String.IsNullOrEmpty(ex.Message))
                {
                    if (ex.InnerException != null && !String.IsNullOrEmpty(ex.InnerException.Message))
                    {
                        WriteError(String.Format("SetDDCFeature: Fehlermeldung: {0}, InnerException: {1}", ex.Message, ex.InnerException.Message));
                    }
                    else
                    {
                        WriteError(String.Format("SetDDCFeature: Fehlermeldung: {0}", ex.Message));
                    }
                }
            }
            finally
            {
                // The handles are released on every path once the call is done.
                if (pPhysicalMonitorArray != null)
                    DestroyPhysicalMonitors((uint)pPhysicalMonitorArray.Length, pPhysicalMonitorArray);
            }
            return retval;
        }

        public bool IsDDCFeatureSupported(MonitorInfo monitorInfo, string code)
        {
            bool retval = false;
            PHYSICAL_MONITOR[] pPhysicalMonitorArray = null;
            try
            {
                pPhysicalMonitorArray = GetPhysicalMonitors(monitorInfo.Desktop);
                if (pPhysicalMonitorArray != null)
                {
                    char nCode = (char)int.Parse(code, NumberStyles.HexNumber);
                    uint currentValue = 0;
                    uint maxValue = 0;
                    // The code-type output is not requested (IntPtr.Zero). True is returned only
                    // when the read succeeds and the current value is nonzero, so a successful
                    // read that returns 0 also yields false.
                    if (GetVCPFeatureAndVCPFeatureReply(pPhysicalMonitorArray[0].hPhysicalMonitor, nCode, IntPtr.Zero, out currentValue, out maxValue))
                    {
                        if (currentValue != 0)
                            retval = true;
                    }
                }
            }
            catch (Exception ex)
            {
                if (ex != null && !String.IsNullOrEmpty(ex.Message))
                {
                    if (ex.InnerException != null && !String.IsNullOrEmpty(ex.InnerException.Message))
                    {
                        WriteError(String.Format("IsDDCFeatureSupported: Fehlermeldung: {0}, InnerException: {1}", ex.Message, ex.InnerException.Message));
                    }
                    else
                    {
                        WriteError(String.Format("IsDDCFeatureSupported: Fehlermeldung: {0}", ex.Message));
                    }
                }
            }
            finally
            {
                // The handles are released on every path once the call is done.
                if (pPhysicalMonitorArray != null)
                    DestroyPhysicalMonitors((uint)pPhysicalMonitorArray.Length, pPhysicalMonitorArray);
            }
            return retval;
        }

        /// <summary>
        /// Returns the physical monitors behind one HMONITOR, or null when the array query fails or
        /// an exception is logged. The caller owns the returned handles and must pass the array to
        /// DestroyPhysicalMonitors.
        /// </summary>
        private PHYSICAL_MONITOR[] GetPhysicalMonitors(IntPtr hMonitor)
        {
            PHYSICAL_MONITOR[] pPhysicalMonitorArray = null;
            try
            {
                uint number = 0;
                if (!GetNumberOfPhysicalMonitorsFromHMONITOR(hMonitor, out number))
                {
                    pPhysicalMonitorArray = null;
                }

                // The array is sized from the count reported by the query above, and the API fills
                // it in place.
                pPhysicalMonitorArray = new PHYSICAL_MONITOR[number];
                if (!GetPhysicalMonitorsFromHMONITOR(hMonitor, number, pPhysicalMonitorArray))
                {
                    pPhysicalMonitorArray = null;
                }
            }
            catch (Exception ex)
            {
                if (ex != null && !string.IsNullOrEmpty(ex.Message))
                {
                    if (ex.InnerException != null && !String.IsNullOrEmpty(ex.InnerException.Message))
                    {
                        WriteError(String.Format("GetPhysicalMonitors: Fehlermeldung: {0}, InnerException: {1}", ex.Message, ex.InnerException.Message));
                    }
                    else
                    {
                        WriteError(String.Format("GetPhysicalMonitors: Fehlermeldung: {0}", ex.Message));
                    }
                }
            }
            return pPhysicalMonitorArray;
        }

        /// <summary>
        /// Appends a time-stamped entry to a per-day text file and swallows any exception of its
        /// own, so logging never throws back into the catch blocks that call it.
        /// </summary>
        private void WriteError(string errorMessage)
        {
            try
            {
                DirectoryInfo objLogDirInfo = new DirectoryInfo(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location));
                // The log folder hangs off the parent of the executable's folder: for an assembly
                // in X\bin, entries go to X\player0\Error.
                string strLogDirectory = Path.Combine(objLogDirInfo.Parent.FullName, "player0", "Error");
                if (!Directory.Exists(strLogDirectory))
                    Directory.CreateDirectory(strLogDirectory);

                if (!String.IsNullOrEmpty(strLogDirectory))
                {
                    // One file per calendar day, e.g. pellaVik_2000-01-31.txt. The date uses the
                    // invariant pattern, but the time stamp below uses the current culture.
                    string errorFile = strLogDirectory + @"\" + "pellaVik_" + DateTime.Today.ToString("yyyy-MM-dd") + ".txt";
                    // File.Create returns an open stream, so it is closed at once, before
                    // AppendText opens the file again.
                    if (!File.Exists(errorFile))
                        File.Create(errorFile).Close();

                    using (StreamWriter sw = File.AppendText(errorFile))
                    {
                        sw.WriteLine(Environment.NewLine + "Log Entry : " + DateTime.Now.ToString());
                        sw.WriteLine("pellaVik Error Message: " + errorMessage);
                        sw.WriteLine("__________________________");
                        sw.Flush();
                        sw.Close();
                    }
                }
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Managed mirror of the Win32 MONITORINFOEX structure. cbSize is preset to the marshaled
        /// size so GetMonitorInfo fills in the extended form, including the device name. With
        /// CharSet.Auto on Windows the name is UTF-16, giving 4 + 16 + 16 + 4 + 64 = 104 bytes.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 4, CharSet = CharSet.Auto)]
        public class MonitorInfoEx {
            internal int cbSize = Marshal.SizeOf(typeof(MonitorInfoEx));
            internal Rect rcMonitor;
            internal Rect rcWork;
            internal int dwFlags;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 32)]
            internal char[] szDevice = new char[32];
        }

        /// <summary>
        /// Mirror of the dxva2 PHYSICAL_MONITOR structure: a handle followed by a 128-char UTF-16
        /// description. Only the handle is read here.
        /// </summary>
        private struct PHYSICAL_MONITOR
        {
            public IntPtr hPhysicalMonitor;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = PHYSICAL_MONITOR_DESCRIPTION_SIZE, ArraySubType = UnmanagedType.U2)]
            public char[] szPhysicalMonitorDescription;
        }
        /// <summary>
        /// Same layout as the Win32 RECT: four 32-bit edge coordinates in this order.
        /// </summary>
        public struct Rect
        {
            public int left;
            public int top;
            public int right;
            public int bottom;
        }
    }
}
