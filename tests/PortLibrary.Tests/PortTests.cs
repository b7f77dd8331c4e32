/*
 * Tests the Port classes. Port_PPCOM is tested over a PSoCProgrammerCOM_ObjectClass whose state,
 * such as clock, speeds, queues and I2C devices, the tests set and read back. Port_RS232 is tested
 * over a SerialPort that is never opened, and the tests also cover registry-based port listing and
 * the COM-port watcher thread. Calls return 0 on success and -1 on failure, with the reason in the
 * err out parameter. The static constructor points Mono's registry at a temporary folder before
 * any test runs, so the registry tests write there.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using Microsoft.Win32;
using PortLibrary;
using PP_COM_Wrapper;
using Xunit;

namespace PortLibrary.Tests
{
    public class PortTests
    {
        // Mono's registry reads this on first use, so it is set before any test touches a SerialPort.
        static PortTests()
        {
            // The same folder is reused across runs. CreateDirectory does nothing if the folder
            // already exists.
            string dir = Path.Combine(Path.GetTempPath(), "PortLibrary.Tests.registry");
            Directory.CreateDirectory(dir);
            Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", dir);
        }

        /// <summary>
        /// The value is typed as object so tests can pass an int, a long or other types and see how
        /// SetParams checks the type.
        /// </summary>
        static Dictionary<string, object> Speed(object value) =>
            new Dictionary<string, object> { { RX8_Settings.key_BITS_PER_SEC, value } };

        static PSoCProgrammerCOM_ObjectClass OpenProgrammer(out Port port)
        {
            var pp = new PSoCProgrammerCOM_ObjectClass();
            // The port is created before the programmer opens, so IsOpen and GetPortName follow
            // the programmer's state rather than a copy taken at construction.
            port = new Port_PPCOM(pp, "PROGRAMMER/0001");
            Assert.False(port.IsOpen());
            string err;
            Assert.Equal(0, pp.OpenPort("PROGRAMMER/0001", out err));
            Assert.True(port.IsOpen());
            Assert.Equal("PROGRAMMER/0001", port.GetPortName());
            return pp;
        }

        [Fact]
        public void PPCOM_SetParamsStartsSwvAndReadsSamples()
        {
            Port port;
            var pp = OpenProgrammer(out port);
            string err;
            object data;

            Assert.Equal(0, port.RX8_SetParams(Speed(1000000), out err));
            // A speed of 1,000,000 sets the SWV clock to 24 MHz and stores the speed as given.
            Assert.Equal(enumFrequencies.SWV_CLK_24MHz, pp.ProtocolClock);
            Assert.Equal(1000000, pp.SwvSpeed);

            // No samples: the programmer's timeout counts as success.
            Assert.Equal(0, port.RX8_ReadData(out data, out err));
            // The timeout text is still reported in err even though the return value is 0.
            Assert.StartsWith("Timeout", err);

            pp.SwvSamples.Enqueue(0x41);
            pp.SwvSamples.Enqueue(0x42);
            Assert.Equal(0, port.RX8_ReadData(out data, out err));
            // Queued samples come back as a byte array in queue order.
            Assert.Equal(new byte[] { 0x41, 0x42 }, data);

            pp.SwvSamples.Enqueue(0x43);
            Assert.Equal(0, port.RX8_CleanUp(out err));
            // CleanUp drops samples that were never read.
            Assert.Empty(pp.SwvSamples);
        }

        [Fact]
        public void PPCOM_SetParamsFailures()
        {
            Port port;
            var pp = OpenProgrammer(out port);
            string err;

            Assert.Equal(-1, port.RX8_SetParams(new Dictionary<string, object>(), out err));
            // An empty dictionary gives one message. A dictionary that has another key but not
            // bits per second gives a second message. A long value where an int is expected gives
            // the second message too, and the programmer's speed stays at 0.
            Assert.Equal("Incorrect structure of 'param' value found!", err);
            Assert.Equal(-1, port.RX8_SetParams(new Dictionary<string, object> { { RX8_Settings.key_PARITY, 0 } }, out err));
            Assert.Equal("Incorrect 'param' structure found!", err);
            Assert.Equal(-1, port.RX8_SetParams(Speed(1000000L), out err));
            Assert.Equal("Incorrect 'param' structure found!", err);
            Assert.Equal(0, pp.SwvSpeed);

            // The programmer's own failure is passed on with its text.
            Assert.Equal(-1, port.RX8_SetParams(Speed(0), out err));
            // A speed of 0 passes the checks, but the programmer refuses it, and its own text is
            // returned.
            Assert.Equal("Invalid SWV speed 0", err);
            // A read before SWV is set up is a real failure.
            object data;
            // Every SetParams call so far has failed, so SWV was never set up and the read fails
            // instead of timing out.
            Assert.Equal(-1, port.RX8_ReadData(out data, out err));

            pp.ClosePort(out err);
            Assert.Equal(-1, port.RX8_SetParams(Speed(1000000), out err));
            // Once the programmer's port is closed, SetParams fails before it reaches the
            // programmer.
            Assert.Equal("Failed to initialize Port's connector! Port is not open", err);
        }

        [Fact]
        public void PPCOM_ForwardsToTheProgrammer()
        {
            Port port;
            var pp = OpenProgrammer(out port);
            string err;
            object data;
            int power, v1, v2;

            // enum_Interfaces.RX8 is mapped to the programmer's IF_RX8.
            Assert.Equal(0, port.SetProtocol(enum_Interfaces.RX8, out err));
            Assert.Equal(enumInterfaces.IF_RX8, pp.Protocol);
            Assert.Equal(-1, port.SetProtocolConnector(5, out err));
            Assert.Equal("Connector 5 does not exist", err);

            Assert.Equal(0, port.SetPowerVoltage("3300", out err));
            Assert.Equal(0, port.PowerOn(out err));
            // Power comes back as 1, and the first voltage is the 3300 set as a string above.
            Assert.Equal(0, port.GetPower2(out power, out v1, out v2, out err));
            Assert.Equal(1, power);
            Assert.Equal(3300, v1);
            Assert.Equal(0, port.PowerOff(out err));
            Assert.Equal(0, port.GetPower(out power, out err));
            Assert.Equal(0, power);

            pp.I2CDevices[0x50] = new I2CSlave();
            Assert.Equal(0, port.I2C_SetSpeed(enum_I2CSpeed.CLK_400K, out err));
            Assert.Equal(enumI2Cspeed.CLK_400K, pp.I2CSpeed);
            // Writes 3 bytes to device 0x50 and then reads 2 back after writing only 0x10. The
            // read returns 7 and 8.
            Assert.Equal(0, port.I2C_DataTransfer(0x50, 0, 0, new byte[] { 0x10, 7, 8 }, out data, out err));
            Assert.Equal(0, port.I2C_DataTransfer(0x50, 0, 2, new byte[] { 0x10 }, out data, out err));
            Assert.Equal(new byte[] { 7, 8 }, data);
            Assert.Equal(0, port.USB2IIC_DataTransfer(new byte[] { 0x50 << 1, 0x11 }, out data, out err));
            // Raw transfers put the device address in the first byte, shifted left, with the low
            // bit 1 for a read. Writing 0xA0 then 0x11, and then reading 1 byte with 0xA1, returns
            // 8, the second byte written earlier.
            Assert.Equal(0, port.USB2IIC_DataTransfer(new byte[] { 0x50 << 1 | 1, 1 }, out data, out err));
            Assert.Equal(new byte[] { 8 }, data);
            Assert.Equal(0, port.I2C_GetDeviceList(out data, out err));
            Assert.Contains((byte)0x50, (byte[])data);
            // No device is registered at 0x51, so the read fails and names the address in hex.
            Assert.Equal(-1, port.I2C_DataTransfer(0x51, 0, 1, null, out data, out err));
            Assert.Equal("No ACK from I2C address 0x51", err);
            Assert.Equal(0, port.I2C_ResetBus(out err));
            // Resetting the bus also sets the speed back from 400K to 100K.
            Assert.Equal(enumI2Cspeed.CLK_100K, pp.I2CSpeed);

            Assert.Equal(0, port.SPI_GetSupportedFreq(out data, out err));
            int freq = ((int[])data)[0];
            // The first frequency from the supported list is used, so the configuration is
            // accepted.
            Assert.Equal(0, port.SPI_ConfigureBus(enum_SpiBitOrder.LSB, enum_SpiMode.Mode_03, freq, null, out err));
            Assert.Equal(enumSpiBitOrder.LSB, pp.SpiBitOrder);
            Assert.Equal(enumSpiMode.Mode_03, pp.SpiMode);
            Assert.Equal(0, port.SPI_DataTransfer(0, new byte[] { 1, 2 }, out data, out err));
            // The transfer returns the bytes that were sent, 1 and 2.
            Assert.Equal(new byte[] { 1, 2 }, data);

            string version;
            Assert.Equal(0, port.GetProgrammerVersion(out version, out err));
            Assert.Equal(pp.Version, version);
            Assert.Equal(0, port.GetProgrammerCapabilities(out data, out err));
            // Version and capabilities are the programmer's own values, passed through.
            Assert.Equal(pp.Capabilities, data);
        }

        [Fact]
        public void BaudRateLists()
        {
            int[] rates;
            Assert.Equal(0, new Port_PPCOM(new PSoCProgrammerCOM_ObjectClass(), "P").RX8_GetBaudRate(out rates));
            // The programmer's list has 254 rates, starting at 24,000,000 and 16,000,000 and
            // ending at 188,235. The serial port's list has 13 rates, from 110 to 921,600.
            Assert.Equal(254, rates.Length);
            Assert.Equal(new[] { 24000000, 16000000 }, rates.Take(2));
            Assert.Equal(188235, rates[253]);

            Assert.Equal(0, new Port_RS232(new SerialPort(), "COM3").RX8_GetBaudRate(out rates));
            Assert.Equal(13, rates.Length);
            Assert.Equal(110, rates[0]);
            Assert.Equal(921600, rates[12]);
        }

        [Fact]
        public void LineSpeedsAreTheRatesTheyName()
        {
            foreach (SerialPort.LineSpeed speed in Enum.GetValues(typeof(SerialPort.LineSpeed)))
                Assert.Equal("Baud_" + (int)speed, speed.ToString());
        }

        /// <summary>
        /// Bits per second is given as the string "115200", while the other three keys are ints.
        /// </summary>
        static Dictionary<string, object> SerialParams() => new Dictionary<string, object>
        {
            { RX8_Settings.key_BITS_PER_SEC, "115200" }, { RX8_Settings.key_DATA_BITS, 8 },
            { RX8_Settings.key_STOP_BITS, 0 }, { RX8_Settings.key_PARITY, 0 },
        };

        [Fact]
        public void RS232_SetParams()
        {
            Port port = new Port_RS232(new SerialPort(), "COM3");
            string err;

            // All four keys are read; the closed port then gives its own reason.
            Assert.Equal(-1, port.RX8_SetParams(SerialParams(), out err));
            // Every key is accepted, so the failure comes from the unopened port, with its own
            // message.
            Assert.Equal("Failed to apply settings to port. Port is not opened.", err);

            var p = SerialParams();
            p.Remove(RX8_Settings.key_PARITY);
            Assert.Equal(-1, port.RX8_SetParams(p, out err));
            // Leaving out a key gives one message. Adding an unknown key in its place, or setting
            // data bits to 300, gives the other message.
            Assert.Equal("Incorrect structure of 'param' value found!", err);
            p.Add("PARITY_BITS", 0);
            Assert.Equal(-1, port.RX8_SetParams(p, out err));
            Assert.Equal("Incorrect 'param' structure found!", err);
            p = SerialParams();
            p[RX8_Settings.key_DATA_BITS] = 300;
            Assert.Equal(-1, port.RX8_SetParams(p, out err));
            Assert.Equal("Incorrect 'param' structure found!", err);
        }

        [Fact]
        public void RS232_OnAClosedPort()
        {
            Port port = new Port_RS232(new SerialPort(), "COM3");
            string err;
            object data;

            Assert.False(port.IsOpen());
            Assert.Equal(-1, port.RX8_ReadData(out data, out err));
            // On a closed port, reading fails and sets data to null, and CleanUp fails too.
            Assert.Null(data);
            Assert.Equal(-1, port.RX8_CleanUp(out err));

            Assert.Equal(0, port.SetProtocol(enum_Interfaces.RX8, out err));
            // RX8 is accepted even while the port is closed. SPI is refused with a message that
            // names the protocol.
            Assert.Equal(-1, port.SetProtocol(enum_Interfaces.SPI, out err));
            Assert.Equal("'SPI' protocol is not supported by COM-port!", err);

            string version;
            Assert.Equal(0, port.GetProgrammerVersion(out version, out err));
            // The version text is built from the port name. Capabilities are a fixed six-byte
            // array.
            Assert.Equal("COM3 Serial Port", version);
            Assert.Equal(0, port.GetProgrammerCapabilities(out data, out err));
            Assert.Equal(new byte[] { 0, 0, 0, 0, 0x20, 0 }, data);

            // What only the programmer's port does is answered by the base class.
            Assert.Equal(-1, port.I2C_DataTransfer(0x50, 0, 1, null, out data, out err));
            // The base class's refusal names both the method and the port.
            Assert.Equal("'I2C_DataTransfer' is not supported by COM3 port!", err);
        }

        [Fact]
        public void SerialPort_ClosedPortFails()
        {
            var serial = new SerialPort();
            byte[] buffer;

            Assert.False(serial.IsOpen());
            // Each operation on the unopened port returns -1 and leaves its own reason in
            // GetLastError. Read also sets the buffer to null.
            Assert.Equal(-1, serial.SetReadTimeout(500));
            Assert.Equal("Failed to set timeout. Port is not opened.", serial.GetLastError());
            Assert.Equal(-1, serial.Flush());
            Assert.Equal("Can not discard COM port I/O buffers. Port is not opened.", serial.GetLastError());
            Assert.Equal(-1, serial.Read(out buffer));
            Assert.Null(buffer);
            Assert.Equal("COM-port is not available! Please check connection.", serial.GetLastError());
        }

        [Fact]
        public void GetPortsReadsTheRegistry()
        {
            const string path = @"HARDWARE\DEVICEMAP\SERIALCOMM";
            // Passing false makes DeleteSubKeyTree skip a missing key without throwing. With the
            // key gone, no ports are listed.
            Registry.LocalMachine.DeleteSubKeyTree(path, false);
            Assert.Empty(SerialPort.GetPorts());

            using (RegistryKey key = Registry.LocalMachine.CreateSubKey(path))
            {
                key.SetValue(@"\Device\Serial0", "COM3");
                key.SetValue(@"\Device\VCP0", "COM10");
                // The "com4" entry is not listed. Both listing methods return the same ports in no
                // set order, so the results are sorted, and "COM10" comes before "COM3".
                key.SetValue(@"\Device\Other", "com4");
            }
            Assert.Equal(new[] { "COM10", "COM3" }, SerialPort.GetPorts().OrderBy(s => s));
            Assert.Equal(new[] { "COM10", "COM3" }, ComPortChangeEvents.GetPortNames().OrderBy(s => s));
        }

        [Fact]
        public void WatcherStartsAgainAfterItEndedOnItsOwn()
        {
            Registry.LocalMachine.DeleteSubKeyTree(@"HARDWARE\DEVICEMAP\SERIALCOMM", false);
            var watcher = new ComPortChangeEvents();
            watcher.Start();
            // With no key to watch, the thread ends by itself.
            for (int i = 0; i < 500 && watcher.Monitoring; i++)
                Thread.Sleep(10);
            Assert.False(watcher.Monitoring);

            // Start must work again after the thread ended by itself, and Stop then ends the new
            // thread.
            watcher.Start();
            watcher.Stop();
        }
    }
}
