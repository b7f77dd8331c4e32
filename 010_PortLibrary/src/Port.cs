/*
 * Callers drive a port by status code: each operation returns an int, where a non-negative value
 * means success, and it fills strError with text. Every subclass must supply the abstract members.
 * Each virtual member falls back to NotSupported, which returns -1 with a message naming the
 * operation and the port. The fallbacks first set any out values to 0 or null, so callers still
 * get defined outputs.
 */
using System;
using System.Collections.Generic;

namespace PortLibrary
{
    /// <summary>
    /// A port that RX8 data and the programmer's buses are reached through. The members both
    /// Port_PPCOM and Port_RS232 implement are abstract; the others answer -1 ("not supported")
    /// unless a port overrides them.
    /// </summary>
    public abstract class Port
    {
        public abstract bool IsOpen();
        public abstract string GetPortName();
        public abstract int RX8_SetParams(Dictionary<string,object> param, out string strError);
        public abstract int SetProtocol(enum_Interfaces protocol, out string strError);
        public abstract int RX8_ReadData(out Object dataOUT, out string strError);
        public abstract int RX8_CleanUp(out string strError);
        public abstract int GetProgrammerVersion(out string version, out string strError);
        public abstract int GetProgrammerCapabilities(out object caps, out string strError);
        /// <summary>
        /// Unlike the other abstract members, this one reports no error text, only its status code.
        /// </summary>
        public abstract int RX8_GetBaudRate(out int[] baudRate);

        public virtual int SetPowerVoltage(string voltage, out string strError)
        {
            return NotSupported("SetPowerVoltage", out strError);
        }
        public virtual int SetProtocolConnector(int connector, out string strError)
        {
            return NotSupported("SetProtocolConnector", out strError);
        }
        public virtual int GetPower(out int power, out string strError)
        {
            // Out parameters must be assigned before returning, so the fallback zeroes power
            // before it reports no support.
            power = 0;
            return NotSupported("GetPower", out strError);
        }
        public virtual int GetPower2(out int power, out int Voltage1, out int Voltage2, out string strError)
        {
            // The chained assignment sets all three outputs to 0.
            power = Voltage1 = Voltage2 = 0;
            return NotSupported("GetPower2", out strError);
        }
        public virtual int PowerOn(out string strError)
        {
            return NotSupported("PowerOn", out strError);
        }
        public virtual int PowerOff(out string strError)
        {
            return NotSupported("PowerOff", out strError);
        }
        public virtual int I2C_GetDeviceList(out object deviceList, out string strError)
        {
            deviceList = null;
            return NotSupported("I2C_GetDeviceList", out strError);
        }
        public virtual int I2C_ResetBus(out string strError)
        {
            return NotSupported("I2C_ResetBus", out strError);
        }
        public virtual int I2C_DataTransfer(int deviceAddr, int mode, int readLen, Object dataIN, out Object dataOUT, out string strError)
        {
            // Transfer fallbacks set dataOUT to null, so a caller that ignores the -1 gets null
            // data, not stale data.
            dataOUT = null;
            return NotSupported("I2C_DataTransfer", out strError);
        }
        public virtual int I2C_SetSpeed(enum_I2CSpeed speed, out string strError)
        {
            return NotSupported("I2C_SetSpeed", out strError);
        }
        public virtual int SPI_ConfigureBus(enum_SpiBitOrder BitOrder, enum_SpiMode mode, int freq, Byte[] extra, out string strError)
        {
            return NotSupported("SPI_ConfigureBus", out strError);
        }
        public virtual int SPI_DataTransfer(int mode, Object dataIN, out Object dataOUT, out string strError)
        {
            dataOUT = null;
            return NotSupported("SPI_DataTransfer", out strError);
        }
        public virtual int SPI_GetSupportedFreq(out object freq, out string strError)
        {
            freq = null;
            return NotSupported("SPI_GetSupportedFreq", out strError);
        }
        public virtual int USB2IIC_DataTransfer(Object dataIN, out Object dataOUT, out string strError)
        {
            dataOUT = null;
            return NotSupported("USB2IIC_DataTransfer", out strError);
        }

        // clears the error text
        protected void ClearErrorMsg(out string strError)
        {
            strError = "";
        }
        // any non-negative status code counts as success
        protected bool SUCCEEDED(int hr)
        {
            // For example, NotSupported's -1 fails here, while 0 succeeds.
            return hr >= 0;
        }

        /// <summary>
        /// This is private, so subclasses never call it; they reach it only by leaving a virtual
        /// member un-overridden. For a port whose GetPortName returns COM1, the fallback for
        /// GetPower returns -1 with "'GetPower' is not supported by COM1 port!".
        /// </summary>
        int NotSupported(string operation, out string strError)
        {
            // GetPortName is abstract, so the port name in the message comes from the subclass.
            strError = "'" + operation + "' is not supported by " + GetPortName() + " port!";
            return -1;
        }
    }
}
