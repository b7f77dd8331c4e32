// Stands in for the MSComm serial port ActiveX control's Windows Forms wrapper (AxMSCommLib.AxMSComm),
// which can't be had here: only the members the I2C Bootloader uses, doing real serial I/O.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.IO.Ports;
using System.Runtime.InteropServices;
using System.Text;
using System.Windows.Forms;
using Microsoft.VisualBasic;

namespace AxMSCommLib
{
    /// <summary>
    /// A serial port that is invisible at run time. COM port N is the device named by the environment
    /// variable MSCOMM_PORT&lt;N&gt;, else /dev/ttyS&lt;N-1&gt;. Received bytes are queued by a Windows Forms
    /// timer, which raises OnComm on the UI thread once per byte while RThreshold bytes are waiting.
    /// </summary>
    public class AxMSComm : Control, ISupportInitialize
    {
        /// <summary>The CommEvent value of received data.</summary>
        private const short ComEvReceive = 2;

        private const short PollIn = 1;

        private readonly Queue<byte> received = new Queue<byte>();
        private readonly Timer timer = new Timer { Interval = 10 };
        private SerialPort port;
        private Stream input;
        private Stream output;

        public AxMSComm()
        {
            Visible = false;
            timer.Tick += Timer_Tick;
        }

        public event EventHandler OnComm;

        public short CommPort { get; set; } = 1;

        /// <summary>"baud,parity,data bits,stop bits", e.g. "19200,N,8,1".</summary>
        public string Settings { get; set; } = "9600,N,8,1";

        /// <summary>The most characters Input returns; 0 returns all.</summary>
        public short InputLen { get; set; }

        /// <summary>The received characters that raise OnComm; 0 raises none.</summary>
        public short RThreshold { get; set; }

        public short CommEvent { get; private set; }

        public AxHost.State OcxState { get; set; }

        public bool PortOpen
        {
            get { return input != null; }
            set
            {
                if (value && input == null)
                {
                    Open();
                }
                else if (!value && input != null)
                {
                    timer.Stop();
                    input.Dispose();
                    output.Dispose();
                    input = output = null;
                    port = null;
                    received.Clear();
                }
            }
        }

        /// <summary>Takes up to InputLen received bytes, as a string of Chr(byte).</summary>
        public object Input
        {
            get
            {
                int count = InputLen == 0 ? received.Count : Math.Min(InputLen, received.Count);
                var text = new StringBuilder();
                for (int i = 0; i < count; i++)
                {
                    text.Append(Strings.Chr(received.Dequeue()));
                }
                return text.ToString();
            }
        }

        /// <summary>Sends Asc(character) of each character of the string.</summary>
        public object Output
        {
            set
            {
                string text = Convert.ToString(value);
                var bytes = new byte[text.Length];
                for (int i = 0; i < text.Length; i++)
                {
                    bytes[i] = (byte)Strings.Asc(text[i]);
                }
                output.Write(bytes, 0, bytes.Length);
                output.Flush();
            }
        }

        public void BeginInit()
        {
        }

        public void EndInit()
        {
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                PortOpen = false;
                timer.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Opens the port's device with Settings. Mono's SerialPort can't open a pseudo-terminal (its
        /// DTR ioctl fails), so on one the device is opened as plain files, one to read and one to write
        /// (a FileStream's one buffer would send back the bytes it has read).
        /// </summary>
        private void Open()
        {
            string device = Environment.GetEnvironmentVariable("MSCOMM_PORT" + CommPort) ?? "/dev/ttyS" + (CommPort - 1);
            string[] settings = Settings.Split(',');
            var serial = new SerialPort(device, int.Parse(settings[0]), (Parity)"NOEMS".IndexOf(char.ToUpperInvariant(settings[1][0])),
                int.Parse(settings[2]), settings[3] == "1.5" ? StopBits.OnePointFive : (StopBits)int.Parse(settings[3]));
            try
            {
                serial.Open();
                port = serial;
                input = output = serial.BaseStream;
            }
            catch (IOException)
            {
                input = new FileStream(device, FileMode.Open, FileAccess.Read, FileShare.ReadWrite, 1);
                output = new FileStream(device, FileMode.Open, FileAccess.Write, FileShare.ReadWrite, 1);
            }
            timer.Start();
        }

        private void Timer_Tick(object sender, EventArgs e)
        {
            var buffer = new byte[256];
            while (input != null && Waiting())
            {
                int count = input.Read(buffer, 0, port == null ? buffer.Length : Math.Min(port.BytesToRead, buffer.Length));
                for (int i = 0; i < count; i++)
                {
                    received.Enqueue(buffer[i]);
                }
            }
            for (int n = received.Count; n > 0 && RThreshold > 0 && received.Count >= RThreshold; n--)
            {
                CommEvent = ComEvReceive;
                OnComm?.Invoke(this, EventArgs.Empty);
            }
        }

        /// <summary>True when bytes can be read without waiting.</summary>
        private bool Waiting()
        {
            if (port != null)
            {
                return port.BytesToRead > 0;
            }
            var poll = new PollFd { Fd = ((FileStream)input).SafeFileHandle.DangerousGetHandle().ToInt32(), Events = PollIn };
            return Poll(ref poll, 1, 0) == 1 && poll.REvents == PollIn;
        }

        [StructLayout(LayoutKind.Sequential)]
        private struct PollFd
        {
            public int Fd;
            public short Events;
            public short REvents;
        }

        [DllImport("libc", EntryPoint = "poll", SetLastError = true)]
        private static extern int Poll(ref PollFd fds, uint count, int timeout);
    }
}
