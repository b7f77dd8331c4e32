using System;
using System.Collections.Generic;

namespace PortLibrary
{
    public class Port_PPCOM : Port
    {
        /// <summary>
        /// Every port operation is forwarded to this COM object. The port name is kept only for
        /// GetPortName and is never passed to it.
        /// </summary>
        PP_COM_Wrapper.PSoCProgrammerCOM_ObjectClass m_ppcom;
        private string portName = "";   

        public Port_PPCOM(PP_COM_Wrapper.PSoCProgrammerCOM_ObjectClass ppcom,string portName)
        {
            m_ppcom = ppcom;
            this.portName = portName;
        }

        /// <summary>
        /// Query porter open status
        /// </summary>
        /// <returns></returns>
        public override bool IsOpen()
        {
            string strError;
            int isOpen = 0;

            // Neither the result code nor the error text is checked; any nonzero isOpen counts as
            // open.
            m_ppcom.IsPortOpen(out isOpen,out strError);

            if(isOpen != 0){
                return true;
            }

            return false;
        }
        /// <summary>
        /// Gets the port name
        /// </summary>
        /// <returns></returns>
        public override string GetPortName()
        {
            return portName;
        }
        /// <summary>
        /// Set the element data in the param key value as per the PPCOM library
        /// </summary>
        /// <param name="param">The Dictionary which contains the values corrospond to the keys</param>
        /// <param name="strError">error string</param>
        /// <returns>0=success..-1=fail</returns>
        public override int RX8_SetParams(Dictionary<string,object>param, out string strError)
        {
            PP_COM_Wrapper.enumSWVMode swvMode = PP_COM_Wrapper.enumSWVMode.HSIOM_ON_OCD_OFF;
            int scanSpeed = 0;

            byte[] extra = null;

            ClearErrorMsg(out strError);

            try
            {
                // Exactly one entry is accepted, so a dictionary with all four RS232 keys is
                // rejected with -1.
                if (param.Count != 1)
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

                // This is an unboxing cast, so the value must be a boxed int. A long, byte or
                // string stored under the key throws InvalidCastException instead of being
                // converted, unlike Port_RS232, which uses Convert.
                scanSpeed= (int) (value);
                
                // SWV_Setup runs only after the 24 MHz protocol clock is set successfully. On a
                // clock failure the COM error text is kept behind a prefix.
                int ret = m_ppcom.SetProtocolClock(PP_COM_Wrapper.enumFrequencies.SWV_CLK_24MHz,out strError);
                if (SUCCEEDED(ret))
                {
                    // The mode is fixed to HSIOM_ON_OCD_OFF and no extra bytes are sent, so only
                    // the scan speed comes from param.
                    ret = m_ppcom.SWV_Setup(swvMode, scanSpeed, extra, out strError);
                    if (!SUCCEEDED(ret))
                    {return ret;}
                }
                else
                {
                    strError = "Failed to initialize Port's connector! " + strError;
                    return ret;
                }     
            }
            catch
            {
                strError = "Incorrect 'param' structure found!";
                return -1;
            }

            return 0;
        }
        /// <summary>
        /// Sets the port protocol parameters as per the PPCOM Library
        /// </summary>
        /// <param name="protocol">enum_Interfaces</param>
        /// <param name="strError">error string</param>
        /// <returns>0=success..-1=fail</returns>
        public override int SetProtocol(enum_Interfaces protocol, out string strError)
        {
            // The result code and error text come straight from the COM object, and the same holds
            // for the other single-call methods below.
            return m_ppcom.SetProtocol((PP_COM_Wrapper.enumInterfaces)protocol, out strError);
        }
        /// <summary>
        /// Sets Power supply as per the library used
        /// </summary>
        /// <param name="voltage">voltage in mv as a string </param>
        /// <param name="strError">error string</param>
        /// <returns>0=success..-1=fail</returns>
        public override int SetPowerVoltage(string voltage, out string strError)
        {
            // The voltage is passed on as text, unparsed and unchecked.
            return m_ppcom.SetPowerVoltage(voltage, out strError);
        }
        /// <summary>
        /// Sets the port border connecter as per the PPCOM library connecter values
        /// </summary>
        /// <param name="connector">The connector number</param>
        /// <param name="strError">error string</param>
        /// <returns>0=success..-1=fail</returns>
        public override int SetProtocolConnector(int connector, out string strError)
        {
            return m_ppcom.SetProtocolConnector(connector, out strError);
        }
        /// <summary>
        /// Reads Data from the port 
        /// </summary>
        /// <param name="dataOUT"></param>
        /// <param name="strError">error string</param>
        /// <returns>0=success..-1=fail</returns>
        public override int RX8_ReadData(out Object dataOUT, out string strError)
        {
            int ret = m_ppcom.SWV_ReadData (out dataOUT, out strError);

            // A timeout only means no new samples arrived, so it is reported as success. The match
            // is on the case-sensitive error text prefix "Timeout", and any other failure is
            // passed through.
            if (!SUCCEEDED(ret) && strError.StartsWith("Timeout"))
            {
                ret = 0; // No new samples when timeout expired
            }

            return ret;
        }

        /// <summary>
        /// Cleanup of a port
        /// </summary>
        /// <param name="strError">error string</param>
        /// <returns>0=success..-1=fail</returns>
        public override int RX8_CleanUp(out string strError)
        {
            // Read all remaining data
            Object packet;
            
            // Two reads drain what the probe has buffered, and the second runs only if the first
            // succeeded. Both results are discarded, and cleanup always returns 0.
            int ret = m_ppcom.SWV_ReadData (out packet, out strError);

            if (SUCCEEDED(ret))
            {
                m_ppcom.SWV_ReadData (out packet, out strError);
            }

            return 0;
        }
        /// <summary>
        /// Gets the power in the port in millivolts(mV)
        /// </summary>
        /// <param name="power">power in millivolts(mV)</param>
        /// <param name="strError">error string</param>
        /// <returns>0=success..-1=fail</returns>
        public override int GetPower(out int power, out string strError)
        {
            return m_ppcom.GetPower(out power, out strError);
        }

        /// <summary>
        /// Gets Power values in mV in port1 and port2
        /// </summary>
        /// <param name="power"></param>
        /// <param name="Voltage1"></param>
        /// <param name="Voltage2"></param>
        /// <param name="strError"></param>
        /// <returns>0=success..-1=fail</returns>
        public override int GetPower2(out int power,out int Voltage1,out int Voltage2, out string strError)
        {
            return m_ppcom.GetPower2(out power,out Voltage1,out Voltage2, out strError);    
        }
        /// <summary>
        /// Gets the library version as per the COM object library
        /// </summary>
        /// <param name="version"></param>
        /// <param name="strError"></param>
        /// <returns>0=success..-1=fail</returns>
        public override int GetProgrammerVersion(out string version, out string strError)
        {
            return m_ppcom.GetProgrammerVersion(out version, out strError);
        }
        /// <summary>
        /// Gets the miniprogrammer capabilities as per the CO microcontroller  programmer library
        /// </summary>
        /// <param name="caps"></param>
        /// <param name="strError"></param>
        /// <returns>0=success..-1=fail</returns>
        public override int GetProgrammerCapabilities(out object caps, out string strError)
        {
            return m_ppcom.GetProgrammerCapabilities(out caps, out strError);
        }
        
        public override int RX8_GetBaudRate(out int[] baudRate)
        {
            // There is one entry per divisor 2..255 of 48,000,000, using integer division: index 0
            // = 24,000,000, index 1 = 16,000,000, index 253 = 188,235. The list is in descending
            // order.
            baudRate = new int[254];

            for (int i = 2; i < 256; ++i)
            {
                baudRate[i-2] = 48000000 / i;
            }

            return 0;
        }

        /// <summary>
        /// Powers on the port connected
        /// </summary>
        /// <param name="strError">returns the error if any </param>
        /// <returns>0=success..-1=fail</returns>
        public override int PowerOn(out string strError)
        {
            return  m_ppcom.PowerOn(out strError);
        }
        /// <summary>
        /// Powers off the port connected
        /// </summary>
        /// <param name="strError"></param>
        /// <returns>0=success..-1=fail</returns>
        public override int PowerOff(out string strError)
        {
            return m_ppcom.PowerOff(out strError);
        }
        /// <summary>
        /// Gets the list of I2C devices
        /// </summary>
        /// <param name="deviceList">returns the list</param>
        /// <param name="strError">returns the error if any</param>
        /// <returns>0=success..-1=fail</returns>
        public override int I2C_GetDeviceList(out object deviceList, out string strError)
        {
            return m_ppcom.I2C_GetDeviceList(out deviceList, out strError);
        }
        /// <summary>
        /// Resets the I2C buss and brings back to the default values
        /// </summary>
        /// <param name="strError">returns the error if any</param>
        /// <returns>0=success..-1=fail</returns>
        public override int I2C_ResetBus(out string strError)
        {
            return m_ppcom.I2C_ResetBus(out strError);
        }
        /// <summary>
        /// Transfers the data in I2C buss as per the PPCOM library
        /// </summary>
        /// <param name="deviceAddr">device Address</param>
        /// <param name="mode">mode of transfer</param>
        /// <param name="readLen">Lenghth of the Data to be read</param>
        /// <param name="dataIN">data</param>
        /// <param name="dataOUT">data out</param>
        /// <param name="strError">Error if any</param>
        /// <returns>0=success..-1=fail</returns>
        public override int I2C_DataTransfer(int deviceAddr, int mode, int readLen, Object dataIN, out Object dataOUT, out string strError)
        {
            return m_ppcom.I2C_DataTransfer(deviceAddr, mode, readLen, dataIN, out dataOUT, out strError);
        }
        /// <summary>
        /// Sets the I2C speed
        /// </summary>
        /// <param name="speed">The speed between==100-3400 khHZ</param>
        /// <param name="strError">Error string if any</param>
        /// <returns>0=success..-1=fail</returns>
        public override int I2C_SetSpeed(enum_I2CSpeed speed, out string strError)
        {
            return m_ppcom.I2C_SetSpeed((PP_COM_Wrapper.enumI2Cspeed)speed, out strError);
        }
        /// <summary>
        /// Configures the SPI bus of the device as per the library 
        /// </summary>
        /// <param name="BitOrder">enum_SpiBitOrder</param>
        /// <param name="mode">The Transfer mode</param>
        /// <param name="freq">The transfer frequency in hz</param>
        /// <param name="extra">extra</param>
        /// <param name="strError">Error in string if any</param>
        /// <returns>0=success..-1=fail</returns>
        public override int SPI_ConfigureBus(enum_SpiBitOrder BitOrder, enum_SpiMode mode, int freq, Byte[] extra, out string strError)
        {
            return m_ppcom.SPI_ConfigureBus((PP_COM_Wrapper.enumSpiBitOrder)BitOrder, (PP_COM_Wrapper.enumSpiMode)mode, freq, extra, out strError);
        }
        /// <summary>
        /// Transfers data over the Port SPI bus as per the PPCOM library
        /// </summary>
        /// <param name="mode">transfer mode</param>
        /// <param name="dataIN">data going out to port</param>
        /// <param name="dataOUT">data coming in from port</param>
        /// <param name="strError">Error string if any</param>
        /// <returns>0=success..-1=fail</returns>
        public override int SPI_DataTransfer(int mode, Object dataIN, out Object dataOUT, out string strError)
        {
            return m_ppcom.SPI_DataTransfer(mode, dataIN, out dataOUT, out strError);
        }
        /// <summary>
        /// Gets the supported SPI frequencies supported by the port
        /// </summary>
        /// <param name="freq">returns the supported SPI frwequencies</param>
        /// <param name="strError">Error if any</param>
        /// <returns>0=success..-1=fail</returns>
        public override int SPI_GetSupportedFreq(out object freq, out string strError)
        {
            return m_ppcom.SPI_GetSupportedFreq(out freq, out strError);
        }
        /// <summary>
        /// Transfers data over the Port USB2I2C  bus as per the PPCOM library
        /// </summary>
        /// <param name="dataIN">data going out to port</param>
        /// <param name="dataOUT">data coming in from port</param>
        /// <param name="strError">Error string if any</param>
        /// <returns>0=success..-1=fail</returns>
        public override int USB2IIC_DataTransfer(Object dataIN, out Object dataOUT, out string strError)
        {
            return m_ppcom.USB2IIC_DataTransfer(dataIN, out dataOUT, out strError);
        }
    }
}
