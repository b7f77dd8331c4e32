// Stand-in for the device programmer's COM server (PP_COM_Wrapper.PSoCProgrammerCOM_ObjectClass, declared in
// 004_PPCOMWrapper), used where there is no COM. It simulates the programmer and the devices on its far side:
// this file holds the programmer session and the I2C, SPI and SWV buses. Only the members the project calls
// are here, with the declared signatures. Every call returns 0 on success and -1 with a text on failure.
using System;
using System.Collections.Generic;

namespace PP_COM_Wrapper
{
    public partial class PSoCProgrammerCOM_ObjectClass
    {
        const int S_OK = 0;
        const int E_FAIL = -1;

        /// <summary>The programmers attached to this machine; each new object finds them.</summary>
        public static string[] Attached = { "PROGRAMMER/0001" };
        /// <summary>The programmers on this machine, as GetPorts lists them.</summary>
        public string[] Ports = (string[])Attached.Clone();
        /// <summary>Bytes 0..5 of the capabilities; byte 3: 0x01, 0x02 chip families, byte 4: 0x20 RX8.</summary>
        public byte[] Capabilities = { 0, 0, 0, 0x03, 0x20, 0 };
        public string Version = "Programmer stand-in 1.0";
        /// <summary>The I2C bus: a device a 7-bit address.</summary>
        public Dictionary<int, I2CSlave> I2CDevices = new Dictionary<int, I2CSlave>();
        /// <summary>Samples that the target sends to the SWV (RX8) receiver.</summary>
        public Queue<byte> SwvSamples = new Queue<byte>();

        public string OpenedPort;
        public enumInterfaces Protocol;
        public enumFrequencies ProtocolClock;
        public int Connector;
        public int VoltageMV = 3300;
        public bool Powered;
        public enumI2Cspeed I2CSpeed = enumI2Cspeed.CLK_100K;
        public enumSpiBitOrder SpiBitOrder;
        public enumSpiMode SpiMode;
        public int SpiFrequency;
        public int SwvSpeed;

        int NotOpen(out string strError)
        {
            strError = "Port is not open";
            return E_FAIL;
        }

        int Ok(out string strError)
        {
            strError = "";
            return S_OK;
        }

        public virtual int GetPorts(out object ports, out string strError)
        {
            ports = Ports.Clone();
            return Ok(out strError);
        }

        public virtual int OpenPort(string port, out string strError)
        {
            if (Array.IndexOf(Ports, port) < 0)
            {
                strError = "Port " + port + " not found";
                return E_FAIL;
            }
            OpenedPort = port;
            return Ok(out strError);
        }

        public virtual int ClosePort(out string strError)
        {
            if (OpenedPort == null) return NotOpen(out strError);
            OpenedPort = null;
            Powered = false;
            return Ok(out strError);
        }

        public virtual int IsPortOpen(out int isOpen, out string strError)
        {
            isOpen = OpenedPort != null ? 1 : 0;
            return Ok(out strError);
        }

        public virtual int SetProtocol(enumInterfaces protocol, out string strError)
        {
            if (OpenedPort == null) return NotOpen(out strError);
            if (!Enum.IsDefined(typeof(enumInterfaces), protocol))
            {
                strError = "Protocol " + (int)protocol + " is not supported";
                return E_FAIL;
            }
            Protocol = protocol;
            return Ok(out strError);
        }

        public virtual int SetProtocolClock(enumFrequencies clock, out string strError)
        {
            if (OpenedPort == null) return NotOpen(out strError);
            ProtocolClock = clock;
            return Ok(out strError);
        }

        public virtual int SetProtocolConnector(int connector, out string strError)
        {
            if (OpenedPort == null) return NotOpen(out strError);
            if (connector != 0 && connector != 1)
            {
                strError = "Connector " + connector + " does not exist";
                return E_FAIL;
            }
            Connector = connector;
            return Ok(out strError);
        }

        /// <summary>The voltage in volts ("3.3") or millivolts ("3300").</summary>
        public virtual int SetPowerVoltage(string voltage, out string strError)
        {
            if (OpenedPort == null) return NotOpen(out strError);
            double value;
            if (!double.TryParse(voltage, System.Globalization.NumberStyles.Float,
                System.Globalization.CultureInfo.InvariantCulture, out value) || value <= 0)
            {
                strError = "Invalid voltage: " + voltage;
                return E_FAIL;
            }
            VoltageMV = (int)(value < 100 ? value * 1000 : value);
            return Ok(out strError);
        }

        public virtual int PowerOn(out string strError)
        {
            if (OpenedPort == null) return NotOpen(out strError);
            Powered = true;
            return Ok(out strError);
        }

        public virtual int PowerOff(out string strError)
        {
            if (OpenedPort == null) return NotOpen(out strError);
            Powered = false;
            return Ok(out strError);
        }

        /// <summary>power: 1 when the target is powered, else 0.</summary>
        public virtual int GetPower(out int power, out string strError)
        {
            int voltage1, voltage2;
            return GetPower2(out power, out voltage1, out voltage2, out strError);
        }

        /// <summary>voltage1: the target supply in mV; voltage2: the second connector's, unused here.</summary>
        public virtual int GetPower2(out int power, out int voltage1, out int voltage2, out string strError)
        {
            power = Powered ? 1 : 0;
            voltage1 = Powered ? VoltageMV : 0;
            voltage2 = 0;
            if (OpenedPort == null) return NotOpen(out strError);
            return Ok(out strError);
        }

        public virtual int GetProgrammerVersion(out string versionString, out string strError)
        {
            versionString = "";
            if (OpenedPort == null) return NotOpen(out strError);
            versionString = Version;
            return Ok(out strError);
        }

        public virtual int GetProgrammerCapabilities(out object caps, out string strError)
        {
            caps = Capabilities.Clone();
            if (OpenedPort == null) return NotOpen(out strError);
            return Ok(out strError);
        }

        int I2CReady(int address, out I2CSlave device, out string strError)
        {
            device = null;
            if (OpenedPort == null) return NotOpen(out strError);
            if (!I2CDevices.TryGetValue(address, out device))
            {
                strError = "No ACK from I2C address 0x" + address.ToString("X2");
                return E_FAIL;
            }
            return Ok(out strError);
        }

        public virtual int I2C_SendData(int deviceAddress, object data, out string strError)
        {
            I2CSlave device;
            if (I2CReady(deviceAddress, out device, out strError) < 0) return E_FAIL;
            device.Write(ToBytes(data));
            return S_OK;
        }

        public virtual int I2C_ReadData(int deviceAddress, int readSize, out object data, out string strError)
        {
            I2CSlave device;
            data = new byte[0];
            if (I2CReady(deviceAddress, out device, out strError) < 0) return E_FAIL;
            data = device.Read(readSize);
            return S_OK;
        }

        /// <summary>Writes dataIN (when it has bytes), then reads readLen bytes (when readLen > 0).</summary>
        public virtual int I2C_DataTransfer(int deviceAddr, int mode, int readLen, object dataIN, out object dataOUT, out string strError)
        {
            I2CSlave device;
            dataOUT = new byte[0];
            if (I2CReady(deviceAddr, out device, out strError) < 0) return E_FAIL;
            byte[] bytes = ToBytes(dataIN);
            if (bytes.Length > 0) device.Write(bytes);
            if (readLen > 0) dataOUT = device.Read(readLen);
            return S_OK;
        }

        /// <summary>The addresses that answer on the bus, in ascending order.</summary>
        public virtual int I2C_GetDeviceList(out object deviceList, out string strError)
        {
            var addresses = new List<byte>();
            foreach (int address in I2CDevices.Keys) addresses.Add((byte)address);
            addresses.Sort();
            deviceList = addresses.ToArray();
            if (OpenedPort == null) return NotOpen(out strError);
            return Ok(out strError);
        }

        public virtual int I2C_ResetBus(out string strError)
        {
            if (OpenedPort == null) return NotOpen(out strError);
            I2CSpeed = enumI2Cspeed.CLK_100K;
            return Ok(out strError);
        }

        public virtual int I2C_SetSpeed(enumI2Cspeed speed, out string strError)
        {
            if (OpenedPort == null) return NotOpen(out strError);
            if (!Enum.IsDefined(typeof(enumI2Cspeed), speed))
            {
                strError = "I2C speed " + (int)speed + " is not supported";
                return E_FAIL;
            }
            I2CSpeed = speed;
            return Ok(out strError);
        }

        /// <summary>
        /// The USB-I2C bridge packet: byte 0 is the address shifted left with the read bit in bit 0; a write
        /// carries the data after it, a read the count. dataOUT holds the bytes read (empty for a write).
        /// </summary>
        public virtual int USB2IIC_DataTransfer(object dataIN, out object dataOUT, out string strError)
        {
            dataOUT = new byte[0];
            byte[] packet = ToBytes(dataIN);
            if (OpenedPort == null) return NotOpen(out strError);
            if (packet.Length < 2)
            {
                strError = "Packet too short";
                return E_FAIL;
            }
            I2CSlave device;
            if (I2CReady(packet[0] >> 1, out device, out strError) < 0) return E_FAIL;
            if ((packet[0] & 1) != 0)
                dataOUT = device.Read(packet[1]);
            else
                device.Write(SubArray(packet, 1, packet.Length - 1));
            return S_OK;
        }

        public virtual int SPI_ConfigureBus(enumSpiBitOrder bitOrder, enumSpiMode mode, int freq, object extra, out string strError)
        {
            if (OpenedPort == null) return NotOpen(out strError);
            if (Array.IndexOf(SpiFrequencies, freq) < 0)
            {
                strError = "SPI frequency " + freq + " is not supported";
                return E_FAIL;
            }
            SpiBitOrder = bitOrder;
            SpiMode = mode;
            SpiFrequency = freq;
            return Ok(out strError);
        }

        static readonly int[] SpiFrequencies = { 100000, 400000, 1000000, 3000000, 6000000 };

        /// <summary>The SPI target's MISO is tied to MOSI: every byte sent comes back.</summary>
        public virtual int SPI_DataTransfer(int mode, object dataIN, out object dataOUT, out string strError)
        {
            dataOUT = new byte[0];
            if (OpenedPort == null) return NotOpen(out strError);
            if (SpiFrequency == 0)
            {
                strError = "SPI bus is not configured";
                return E_FAIL;
            }
            dataOUT = ToBytes(dataIN).Clone();
            return Ok(out strError);
        }

        public virtual int SPI_GetSupportedFreq(out object freq, out string strError)
        {
            freq = SpiFrequencies.Clone();
            if (OpenedPort == null) return NotOpen(out strError);
            return Ok(out strError);
        }

        public virtual int SWV_Setup(enumSWVMode mode, int targetFreq, object extra, out string strError)
        {
            if (OpenedPort == null) return NotOpen(out strError);
            if (targetFreq <= 0)
            {
                strError = "Invalid SWV speed " + targetFreq;
                return E_FAIL;
            }
            SwvSpeed = targetFreq;
            return Ok(out strError);
        }

        /// <summary>Hands back the samples received since the last read; with none it fails with "Timeout...".</summary>
        public virtual int SWV_ReadData(out object dataOUT, out string strError)
        {
            dataOUT = new byte[0];
            if (OpenedPort == null) return NotOpen(out strError);
            if (SwvSpeed == 0)
            {
                strError = "SWV is not set up";
                return E_FAIL;
            }
            if (SwvSamples.Count == 0)
            {
                strError = "Timeout: no SWV data";
                return E_FAIL;
            }
            dataOUT = SwvSamples.ToArray();
            SwvSamples.Clear();
            return Ok(out strError);
        }

        /// <summary>The data a caller passes: byte[], or int[] of byte values.</summary>
        static byte[] ToBytes(object data)
        {
            if (data == null) return new byte[0];
            byte[] bytes = data as byte[];
            if (bytes != null) return bytes;
            int[] values = (int[])data;
            bytes = new byte[values.Length];
            for (int i = 0; i < values.Length; i++) bytes[i] = (byte)values[i];
            return bytes;
        }

        static byte[] SubArray(byte[] data, int start, int length)
        {
            byte[] part = new byte[length];
            Array.Copy(data, start, part, 0, length);
            return part;
        }
    }

    /// <summary>
    /// A plain I2C device with 256 registers: a write sets the register pointer from its first byte and stores
    /// the rest from there; a read returns registers from the pointer on. The pointer advances and wraps.
    /// </summary>
    public class I2CSlave
    {
        public byte[] Registers = new byte[256];
        public int Pointer;

        public virtual void Write(byte[] data)
        {
            if (data.Length == 0) return;
            Pointer = data[0];
            for (int i = 1; i < data.Length; i++) Registers[Pointer++ & 0xFF] = data[i];
            Pointer &= 0xFF;
        }

        public virtual byte[] Read(int count)
        {
            byte[] data = new byte[Math.Max(count, 0)];
            for (int i = 0; i < data.Length; i++) data[i] = Registers[Pointer++ & 0xFF];
            Pointer &= 0xFF;
            return data;
        }
    }
}
