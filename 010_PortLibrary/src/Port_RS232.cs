/*
 * Adapts a serial-port object to the Port interface, for the RX8 data stream only. RX8_SetParams
 * turns a four-entry dictionary keyed by RX8_Settings names into a SerialPortSettings and applies
 * it with a fixed read timeout. RX8_ReadData and RX8_CleanUp both go through the port's Read. The
 * version, capability and baud-rate methods return fixed values without touching the port, and the
 * methods that take strError clear it first.
 */
using System;
using System.Collections.Generic;
using System.IO.Ports;

namespace PortLibrary
{
    /// <summary>
    /// Field initial values are 115200 baud and eight data bits; stopBit and parity start at their
    /// enums' zero value. RX8_SetParams assigns all four.
    /// </summary>
    public class SerialPortSettings
    {
        public SerialPort.LineSpeed baud = SerialPort.LineSpeed.Baud_115200;
        public SerialPort.ByteSize dataBits = SerialPort.ByteSize.Eight;
        public SerialPort.StopBits stopBit;
        public SerialPort.Parity parity;
    }

    public class Port_RS232 : Port
    {
        SerialPort m_rs232;
        private string portName = "";   

        /// <summary>
        /// The serial-port object arrives already constructed, and this class has no code that
        /// opens or closes it.
        /// </summary>
        public Port_RS232(SerialPort sPort, string portName)
        {
            m_rs232 = sPort;
            this.portName = portName;
        }
        // returns port open status
        public override  bool IsOpen()
        {
            return m_rs232.IsOpen();
        }
        public override string GetPortName()
        {
            return portName;
        }
        // set port parameters
        public override int RX8_SetParams(Dictionary<string,object> param, out string strError) 
        {
            // Starting values only; on every path that reaches the settings object, each one has
            // been overwritten from param, since a missing key returns early.
            SerialPort.LineSpeed baud     = SerialPort.LineSpeed.Baud_9600;
            SerialPort.ByteSize  dataBits = SerialPort.ByteSize.Eight;
            SerialPort.StopBits  stopBit  = SerialPort.StopBits.One;
            SerialPort.Parity    parity   = SerialPort.Parity.None;

            ClearErrorMsg(out strError);
            
            try
            {
                // Exactly four entries are required, so an extra key fails even when all four
                // expected ones are present.
                if (param.Count != 4)
                {
                    strError = "Incorrect structure of 'param' value found!";
                    return -1;
                }

                object value = null;
                bool found = param.TryGetValue(RX8_Settings.key_BITS_PER_SEC, out value);
                if (!found)
                {
                    strError = "Incorrect 'param' structure found!";
                    return -1;
                }

                // Values are converted rather than cast, so boxed ints, bytes or numeric strings
                // all work; the number becomes the enum value directly, with no check that it
                // names a defined member.
                baud = (SerialPort.LineSpeed)Convert.ToInt32(value);

                found = param.TryGetValue(RX8_Settings.key_DATA_BITS, out value);
                if (!found)
                {
                    strError = "Incorrect 'param' structure found!";
                    return -1;
                }

                dataBits = (SerialPort.ByteSize)Convert.ToByte(value);
                
                found = param.TryGetValue(RX8_Settings.key_STOP_BITS, out value);
                if (!found)
                {
                    strError = "Incorrect 'param' structure found!";
                    return -1;
                }

                stopBit = (SerialPort.StopBits)Convert.ToByte(value);
                
                found = param.TryGetValue(RX8_Settings.key_PARITY, out value);
                if (!found)
                {
                    strError = "Incorrect 'param' structure found!";
                    return -1;
                }

                parity = (SerialPort.Parity)Convert.ToByte(value);
            }
            catch
            {
                // Conversion failures, such as a non-numeric string or a value above 255 for the
                // byte fields, land here with the same message as a missing key.
                strError = "Incorrect 'param' structure found!";
                return -1;
            }

            SerialPortSettings settings = new SerialPortSettings();

            settings.baud = baud;
            settings.dataBits = dataBits;
            settings.stopBit = stopBit;
            settings.parity = parity;

            // The timeout is set again on every call, before the settings are applied.
            m_rs232.SetReadTimeout(500);
            
            int ret = m_rs232.SetSerialPortSerrings(settings);
            
            if (!SUCCEEDED(ret))
            {
                // On failure the port's own error text becomes the message, and -1 is returned
                // whatever code the port gave.
                strError = m_rs232.GetLastError();
                return -1;
            }

            return 0;
        }
        // read out all data in buffer to clear out data stream
        public override int RX8_CleanUp(out string strError)
        {
            Object packet = null;
            
            // One Read call whose data is discarded; its result code is passed back unchanged.
            return RX8_ReadData(out packet, out strError);
        }
        // set communication protocol type
        public override int SetProtocol(enum_Interfaces protocol, out string strError)
        {
            ClearErrorMsg(out strError);
            
            // RX8 is the only protocol accepted; the rejection message embeds the enum member's
            // name.
            if (protocol == enum_Interfaces.RX8)
            {
                return 0;
            }
            
            strError = "'" + protocol + "' protocol is not supported by COM-port!";
            return -1;
        }
        // read the data available on the port
        public override int RX8_ReadData (out Object dataOUT, out string strError)
        {
            ClearErrorMsg(out strError);
            dataOUT = null;

            Byte[] packet;

            int ret = m_rs232.Read(out packet);

            // dataOUT stays null on failure; on success it holds the byte array from Read, boxed
            // as an object.
            if (!SUCCEEDED(ret))
            {
                return ret;
            }

            dataOUT = packet;
            return ret;
        }
        // gets the port name followed by " Serial Port"
        public override int GetProgrammerVersion(out string version, out string strError)
        {
            ClearErrorMsg(out strError);
            // For example, a port named COM3 reports "COM3 Serial Port".
            version = GetPortName() + " Serial Port";
            return 0;
        }
        // get the binary capabilities of this device
        // see PSoCProgrammerCOM_ObjectClass.GetProgrammerCapabilities() for definition of bits
        public override int GetProgrammerCapabilities(out object caps, out string strError)
        {
            ClearErrorMsg(out strError);

            Byte[] tmp = new Byte[6];

            // Six zero bytes with only the 0x20 bit of byte 4 set; the bit meanings are defined by
            // the class cited above.
            tmp[4] = (Byte)0x20;

            caps = tmp;
            return 0;
        }

        // This function returns the standard baud rates supported by the serial port.
        public override int RX8_GetBaudRate(out int[] baudRate)
        {
            // Thirteen fixed standard rates in ascending order, from 110 to 921600.
            baudRate = new int[13];

            baudRate[0]  = 110;
            baudRate[1]  = 300;
            baudRate[2]  = 1200;
            baudRate[3]  = 2400;
            baudRate[4]  = 4800;
            baudRate[5]  = 9600;
            baudRate[6]  = 19200;
            baudRate[7]  = 38400;
            baudRate[8]  = 57600;
            baudRate[9]  = 115200;
            baudRate[10] = 230400;
            baudRate[11] = 460800;
            baudRate[12] = 921600;

            return 0;
        }
    }
}
