/*
 * Watches the registry key that lists the machine's serial ports and raises DeviceArrived or
 * DeviceRemoved for each COM name that appears or disappears. Start launches a background thread.
 * The thread opens the key and pulls its native handle out of RegistryKey by reflection. It then
 * takes a snapshot of the names with GetPortNames, blocks in RegNotifyChangeKeyValue until a value
 * changes, and compares a fresh listing with the snapshot. Stop, Dispose and the finalizer end the
 * thread and close the key. Start, Stop and the thread's opening of the key all lock on the
 * instance, and handlers run on the monitor thread.
 */
using System;
using System.Threading;
using System.Reflection;
using System.Security.Permissions;
using System.Runtime.InteropServices;
using System.Collections.Generic;
using Microsoft.Win32;



namespace PortLibrary
{
    /// <remarks>
    /// COM-port change event handling routines.
    /// </remarks>
    public class ComPortChangeEvents : IDisposable
    {
        /// <summary>
        /// Path under HKEY_LOCAL_MACHINE, read both by the static listing and by the monitor
        /// thread.
        /// </summary>
        private static string m_ComPortsRegistryPath = @"HARDWARE\DEVICEMAP\SERIALCOMM";

        #region Declaration
        /// <summary>
        /// Called with no event handle and asynchronous set to false, so each call blocks the
        /// monitor thread until a change under the key occurs; zero means success.
        /// </summary>
        [DllImport("Advapi32.dll")]
        static extern int RegNotifyChangeKeyValue(IntPtr hKey, bool watchSubtree, [MarshalAs(UnmanagedType.U4)]REG_NOTIFY_CHANGE notifyFilter, IntPtr hEvent, bool asynchronous);

        /// <summary>
        /// Flag values matching the Win32 REG_NOTIFY_CHANGE_* constants; the Flags attribute lets
        /// them be combined.
        /// </summary>
        [Flags]
        public enum REG_NOTIFY_CHANGE : uint
        {
            NAME = (0x00000001),
            ATTRIBUTES = (0x00000002),
            LAST_SET = (0x00000004),
            SECURITY = (0x00000008)
        }

        /// <summary>
        /// Only value changes are watched, which is how adding or removing a port entry under the
        /// key shows up.
        /// </summary>
        private REG_NOTIFY_CHANGE m_filter = REG_NOTIFY_CHANGE.LAST_SET;

        private Thread m_monitorThread = null;
        private RegistryKey m_monitorKey = null;

        /// <summary>
        /// Port names seen at the last scan; written only by the monitor thread and compared with
        /// each new scan.
        /// </summary>
        private string[] m_ports_prev = null;
        #endregion

        /// <summary>
        /// Destructor.
        /// </summary>
        ~ComPortChangeEvents()
        {
            this.Dispose(false);
        }

        /// <summary>
        /// Dispose internal members.
        /// </summary>
        /// <param name="disposing"></param>
        private void Dispose(bool disposing)
        {
            if (disposing)
            {
                // Only the explicit Dispose path suppresses finalization; the finalizer path still
                // reaches Stop.
                GC.SuppressFinalize(this);
            }

            this.Stop();
        }

        /// <summary>
        /// Dispose internal members.
        /// </summary>
        public void Dispose()
        {
            this.Dispose(true);
        }

     
        /// <summary>
        /// Get list of the current COM-ports.
        /// </summary>
        /// <returns></returns>
        public static string[] GetPortNames()
        {
            List<string> result = new List<string>();

            // OpenSubKey gives null when the key is absent, and then an empty array is returned,
            // never null.
            RegistryKey key = Registry.LocalMachine.OpenSubKey(m_ComPortsRegistryPath);

            if (key != null)
            {
                // Any exception ends the scan silently, and the names gathered so far are still
                // returned.
                try
                {
                    string[] valueNames = key.GetValueNames();

                    for (int i = 0; i < valueNames.Length; i++)
                    {
                        // A value removed since the listing, or one that is not a string, is
                        // skipped and the scan goes on.
                        string val = key.GetValue(valueNames[i]) as string;

                        // Only string data starting with "COM" counts, and the value data, not the
                        // value name, is what gets returned.
                        if (val != null && val.StartsWith("COM"))
                        {
                            result.Add(val);
                        }
                    }
                }
                catch
                {
                }
                finally
                {
                    if (key != null)
                    {
                        key.Close();
                    }
                }
            }

            return  result.ToArray();
        }

        /// <summary>
        /// Start monitoring COM-ports.
        /// </summary>
        public void Start()
        {
            // The lock is shared with Stop and with the monitor thread while it opens the key, so
            // Start cannot interleave with a Stop in progress.
            lock (this)
            {
                // A thread that ended on its own cannot start again, so a new one takes its place.
                if (m_monitorThread == null || !m_monitorThread.IsAlive)
                {
                    m_monitorThread = new Thread(new ThreadStart(MonitorThread));
                    // A background thread does not keep the process alive at exit.
                    m_monitorThread.IsBackground = true;
                }

                if (!m_monitorThread.IsAlive)
                {
                    m_monitorThread.Start();
                }
            }
        }

        /// <summary>
        /// Stop monitoring COM-ports.
        /// </summary>
        public void Stop()
        {
            lock (this)
            {
                if (m_monitorThread != null)
                {
                    // The thread is aborted and given up to one second. The field is cleared
                    // either way, so Monitoring reports false and a later Start creates a new
                    // thread.
                    m_monitorThread.Abort();
                    m_monitorThread.Join(1000);
                    m_monitorThread = null;
                }

                if (m_monitorKey != null)
                {
                    // Closing and clearing the key makes a loop that is still running return at
                    // its next null check.
                    m_monitorKey.Close();
                    m_monitorKey = null;
                }
            }
        }

        /// <summary>
        /// COM-port monitoring process thread routine.
        /// </summary>
        private void MonitorThread()
        {
            IntPtr key = IntPtr.Zero;

            try
            {
                // Held while the key is opened so that Stop cannot close it between the open and
                // the handle extraction.
                lock (this)
                {
                    m_monitorKey = Registry.LocalMachine.OpenSubKey(m_ComPortsRegistryPath);

                    if (m_monitorKey != null)
                    {
                        // The private hkey field of RegistryKey, a SafeHandle, is read by
                        // reflection, and then its private handle field; if either lookup throws,
                        // the catch below zeroes the handle and the thread ends.
                        object keyHandle = typeof(RegistryKey).InvokeMember("hkey", BindingFlags.NonPublic | BindingFlags.Instance | BindingFlags.GetField, null, m_monitorKey, null);

                        key = (IntPtr)typeof(SafeHandle).InvokeMember("handle", BindingFlags.NonPublic | BindingFlags.Instance | BindingFlags.GetField, null, keyHandle, null);
                    }
                }
            }
            catch
            {
                key = IntPtr.Zero;
            }

            // No key or no handle means the thread ends at once and Monitoring turns false.
            if (key == IntPtr.Zero)
            {
                return;
            }

            // The baseline is taken before the first wait, so only later changes raise events.
            m_ports_prev = ComPortChangeEvents.GetPortNames();

            while (true)
            {
                // These checks run only between waits, so Stop takes effect after the current
                // native call returns.
                if (m_monitorThread == null)
                {
                    break; // The monitoring has been stopped already
                }

                if (m_monitorKey == null)
                {
                    return; // The registry key disapeared
                }

                // watchSubtree is true, so changes below the key also wake the loop; a nonzero
                // result leaves the snapshot as is and the call is simply made again.
                int result = ComPortChangeEvents.RegNotifyChangeKeyValue(key, true, m_filter, IntPtr.Zero, false);

                if (result == 0) // The registry key value changed
                {
                    // Example: snapshot {COM1, COM3} and new scan {COM1, COM4}; the first pass
                    // raises DeviceArrived("COM4"), the second raises DeviceRemoved("COM3"), and
                    // {COM1, COM4} becomes the snapshot. Matching is exact, case-sensitive string
                    // equality.
                    string[] ports_new = ComPortChangeEvents.GetPortNames();

                    // detect arrived ports
                    for (int i = 0; i < ports_new.Length; i++)
                    {
                        bool found = false;

                        for (int j = 0; j < m_ports_prev.Length; j++)
                        {
                            if (m_ports_prev[j] == ports_new[i])
                            {
                                found = true;
                                break;
                            }
                        }

                        if (!found) // A COM-port has been arrived
                        {
                            // Copying the delegate first means a handler removed by another thread
                            // between the null check and the call cannot cause a null invocation.
                            DeviceChangedHandler arrived = DeviceArrived;
                            if (arrived != null)
                            {
                                arrived(ports_new[i]);
                            }
                        }
                    }

                    // detect removed ports
                    for (int i = 0; i < m_ports_prev.Length; i++)
                    {
                        bool found = false;

                        for (int j = 0; j < ports_new.Length; j++)
                        {
                            if (ports_new[j] == m_ports_prev[i])
                            {
                                found = true;
                                break;
                            }
                        }

                        if (!found) // A COM-port has been removed
                        {
                            DeviceChangedHandler removed = DeviceRemoved;
                            if (removed != null)
                            {
                                removed(m_ports_prev[i]);
                            }
                        }
                    }

                    // Replaced only after both passes, so every event from one notification is
                    // measured against the same snapshot.
                    m_ports_prev = ports_new;
                }
            }
        }

        /// <summary>
        /// Generic device change event handler.
        /// </summary>
        public event DeviceChangedHandler DeviceArrived;

        /// <summary>
        /// Generic device change event handler.
        /// </summary>
        public event DeviceChangedHandler DeviceRemoved;

        /// <summary>
        /// Get value showing if the event handling has been running.
        /// </summary>
        public bool Monitoring
        {
            get
            {
                // True only while a thread exists and is running; a thread that returned early
                // because the key could not be opened shows false.
                return (m_monitorThread != null) && m_monitorThread.IsAlive;
            }
        }
    }
}
