/*
 * Drives a clock-programming board over I2C through a PSoC Programmer COM object, and reads and
 * writes JEDEC files for the devices it programs. The UI first supplies the COM object, device
 * name, family, type, daughter-board id and file paths through the setters. The public operations
 * (Connect, Disconnect, Read, Verify, Program, CheckSum, Load, Save) then chain private steps and
 * return S_OK or E_FAIL. Each hardware command step sends a command byte (family in the high
 * nibble, command in the low nibble), polls checkStatusRegister every 100 ms for up to 600 tries,
 * and then writes MASTER_STATUS_CHKED to the current-status register. readDevice fills
 * m_baFlashImage and Load fills m_ActiveJedec; prettyPrint, calChecksum, Save, verifyToJedec and
 * shiftData read those shared fields through the per-family address tables, and every public
 * operation reports through the log events and catches every exception.
 */
using System;
using System.Runtime.CompilerServices;
using System.IO;
using System.Collections;
using PP_COM_Wrapper;

namespace ClockProgrammerLibrary
{
    /// <summary>
    /// Holds the selected device, the last read image and the loaded JEDEC data between calls, so
    /// the public operations depend on the setters and on earlier reads or loads. It is not
    /// thread-safe apart from the event accessors.
    /// </summary>
    public class ClockProgrammerOperations
    {
        #region register enumerations

        /// <summary>
        /// Byte positions inside the three-byte status reply read by checkStatusRegister: the
        /// command echo first, then the command status, then the current status.
        /// </summary>
        public enum statusRegister : int
        {
            CMD_REG = 0,
            CMD_STATUS_REG = 1,
            CUR_STATUS_REG = 2
        }

        /// <summary>
        /// Values for the low nibble of a command byte. Every value is at most 13, so it fits in
        /// four bits next to the family stored in the high nibble.
        /// </summary>
        public enum command : int
        {
            CMD_NONE = 0,

            CMD_RESET = 1,
            CMD_TEST_MODE = 2,
            CMD_READ_DATA = 3,
            CMD_WRITE_DATA = 4,

            CMD_BLANK_CHK = 5,
            CMD_PROG_PULSE = 6,
            CMD_MARGIN_LOAD = 7,

            CMD_DB_DETECT = 8,
            CMD_LED_PE = 9,
            CMD_LED_PO = 10,
            CMD_LED_USB_ON = 11,
            CMD_LED_USB_OFF = 12,
            CMD_LED_CHECK = 13
        }

        /// <summary>
        /// Outcomes of one checkStatusRegister poll. The polling loops break on PASS, OP_FAIL or
        /// COM_FAIL and keep waiting on NOT_READY.
        /// </summary>
        public enum statusErrorCode : int
        {
            PASS = 0,
            NOT_READY = 1,
            COM_FAIL = 2,
            OP_FAIL = 3
        }

        /// <summary>
        /// commandAddr is passed as the first argument of every I2C call and is also the register
        /// index of the command byte. curStatusRegAddr is the register index that
        /// updateCurStatusRegister writes to.
        /// </summary>
        public const int commandAddr = 0x00;
        public const int curStatusRegAddr = 0x02;

        /// <summary>
        /// Handshake values written to register curStatusRegAddr. The members count up from 0x00 to
        /// 5 in declaration order, so reordering them changes the values sent.
        /// </summary>
        public enum currentStatusRegister : int
        {
            SLAVE_READY_ACTIVITY = 0x00,
            SLAVE_PROCESS_COMMAND,
            SLAVE_COMMAND_DONE,
            MASTER_STATUS_CHKED,
            MASTER_WRITE_DONE,
            MASTER_READ_DONE
        }
        #endregion
        #region device family

        /// <summary>
        /// Family codes shifted into the high nibble of every command byte; with 5 as the largest,
        /// the byte tops out at 0x5D. NONE and any unlisted value fall into the CY25400 branches of
        /// the table and size selections.
        /// </summary>
        public enum devicefamilyInfo : int
        {
            NONE = 0,
            CY25400 = 1,
            CY5057 = 2,
            CY5077 = 3,
            CYFLEXO_INSIDE = 4,
            CYFLEXO_OUTSIDE = 5
        }

        /// <summary>
        /// OTP devices get a blank check before programming (and after a read); MTP devices skip
        /// it.
        /// </summary>
        public enum deviceTypeInfo : int
        {
            OTP = 0,
            MTP = 1
        }

        /// <summary>
        /// Settings for the device picked in the UI, filled by SetDevice, SetDBId and SetFamily. As
        /// a struct field it starts out zeroed, so the family is NONE and the name is null until
        /// they are set.
        /// </summary>
        struct ActiveDevice
        {
            public string deviceName;
            public int deviceFamily;
            public int deviceType;
            public int deviceDBId;
        }

        /// <summary>
        /// Copy of what Load parsed from a JEDEC file. compareToJedecDevice checks deviceName,
        /// verifyToJedec compares JedecData against the image, and shiftData turns JedecData into
        /// the bytes to program.
        /// </summary>
        public struct ActiveJedec
        {
            public string deviceName;
            public string JedecData;
            public string JedecUnivChecksum;
            public string JedecCypressChecksum;
            public string JedecExtra;
            public string jedecPath;
        }

        #endregion

        #region delegation

        /// <summary>
        /// Log callback: an action caption, a result text, and whether the UI should add a time
        /// stamp.
        /// </summary>
        public delegate void SetLogDelegate(string Actions, string Results, bool showTime);

        /// <summary>
        /// Explicit accessors over a private delegate field; Synchronized locks the instance, so
        /// subscribing and unsubscribing from different threads does not lose handlers.
        /// </summary>
        public event SetLogDelegate Event_AppendTextToLog
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                appendTextToLogHandlers += value;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                appendTextToLogHandlers -= value;
            }
        }

        /// <summary>
        /// Callback for logging many rows at once; AppendRangeToLog is the only code here that
        /// raises it.
        /// </summary>
        public delegate void SetLogRangeDelegate(string[][] rows);

        public event SetLogRangeDelegate Event_AppendRangeToLog
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                appendRangeToLogHandlers += value;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                appendRangeToLogHandlers -= value;
            }
        }
        #endregion
        #region class members

        /// <summary>
        /// F_FAIL is the command-status byte that checkStatusRegister maps to OP_FAIL. S_OK and
        /// E_FAIL are the return codes of the public operations.
        /// </summary>
        public const byte F_OK = 0x0F;
        public const byte F_FAIL = 0xF0;
        public const int S_OK = 0;
        public const int E_FAIL = -1;

        /// <summary>
        /// COM programmer object used for every I2C exchange; it must be set through the
        /// constructor or SetPPCOM before any hardware operation, or the first call throws inside
        /// the caller's catch.
        /// </summary>
        private PSoCProgrammerCOM_ObjectClass pp;
        private SetLogDelegate appendTextToLogHandlers;
        private SetLogRangeDelegate appendRangeToLogHandlers;

        /// <summary>
        /// Device chosen in the UI; every command byte, table choice and read size is derived from
        /// it.
        /// </summary>
        ActiveDevice m_ActiveDevice;

        public ushort m_usChecksum;
        /// <summary>
        /// Last image returned by readDevice, including the 7-byte prefix before the data. It stays
        /// null until a read succeeds, which Save treats as a blank device.
        /// </summary>
        public byte[] m_baFlashImage;
        /// <summary>
        /// Raw seven-byte reply from the last daughter-board check; byte 3 is compared with the
        /// expected board id.
        /// </summary>
        public byte[] m_baDB;

        /// <summary>
        /// Receives the error text from every I2C call, so it holds whatever the most recent call
        /// reported.
        /// </summary>
        private string m_sLastError;

        private string m_sSaveJedFile;
        private string m_sLoadJedFile;

        /// <summary>
        /// Filled only by a successful Load. Until then deviceName is null, and Verify and Program
        /// fail inside compareToJedecDevice.
        /// </summary>
        public ActiveJedec m_ActiveJedec;

        #region bytes to program devices

        /// <summary>
        /// Each table is a run of (row, byte count) pairs, read two at a time by Save, prettyPrint
        /// and shiftData. The counts add up to the data length readDevice requests: for example 16
        /// + 8 + 9 + 1 = 34 here, and 0x18 + 0x09 = 33 for the next table.
        /// </summary>
        public byte[] progMemAddr_CYFLEXO_INSIDE = {
                                      0x10, 0x10, 0x20, 0x08,
                                      0x40, 0x09, 0x4A, 0x01
                                  };

        public byte[] progMemAddr_CYFLEXO_OUTSIDE = {
                                      0x10, 0x18, 0x40, 0x09
                                  };

        public byte[] progMemAddr_CY5077 = {
                                      0x40, 0x0C
                                  };

        public byte[] progMemAddr_CY5057 = {
                                      0x08, 0x06,
                                      0x40, 0x06,
                                      0x48, 0x06,
                                      0x80, 0x10,
                                      0x90, 0x10,
                                      0xA0, 0x10,
                                      0xB0, 0x10,
                                      0xC0, 0x10,
                                      0xD0, 0x10,
                                      0xE0, 0x10,
                                      0xF0, 0x10
                                  };
        public byte[] progMemAddr_CY25400 = {
                                      0x20, 0x10,
                                      0x30, 0x10,
                                      0x40, 0x0D,
                                      0x50, 0x0D,
                                      0x60, 0x0D,
                                      0x70, 0x0D,
                                      0x80, 0x06,
                                      0x88, 0x06,
                                      0x90, 0x06,
                                      0x98, 0x06,
                                      0xA0, 0x06,
                                      0xA8, 0x06,
                                      0xB0, 0x06,
                                      0xB8, 0x06,
                                      0xC0, 0x10,
                                      0xD0, 0x04
                                  };
        #endregion

        /// <summary>
        /// One Jedec instance is reused for parsing in Load and for the bit and byte conversions in
        /// Save, calChecksum and shiftData.
        /// </summary>
        Jedec passedJedec = new Jedec();

        #endregion

        /// <summary>
        /// Returns the error text stored by the most recent I2C call.
        /// </summary>
        public string GetLastError()
        {
            return m_sLastError;
        }

        #region interactions with UI

        public ClockProgrammerOperations()
        {
        }

        /// <summary>
        /// Same as calling SetPPCOM right after the parameterless constructor.
        /// </summary>
        public ClockProgrammerOperations(PSoCProgrammerCOM_ObjectClass pp)
        {
            SetPPCOM(pp);
        }

        public void SetPPCOM(PSoCProgrammerCOM_ObjectClass pp)
        {
            this.pp = pp;
        }

        public void SetSaveJedFile(string jedFile)
        {
            m_sSaveJedFile = jedFile;
        }

        public void SetLoadJedFile(string jedFile)
        {
            m_sLoadJedFile = jedFile;
        }

        public void SetDevice(string device)
        {
            m_ActiveDevice.deviceName = device;
        }

        public void SetDBId(int DBId)
        {
            m_ActiveDevice.deviceDBId = DBId;
        }

        /// <summary>
        /// FamilyType must be a devicefamilyInfo value and DeviceType a deviceTypeInfo value; both
        /// are kept as plain ints and compared by cast.
        /// </summary>
        public void SetFamily(int FamilyType, int DeviceType)
        {
            m_ActiveDevice.deviceFamily = FamilyType;
            m_ActiveDevice.deviceType = DeviceType;
        }
        #endregion
        #region util

        private bool SUCCEEDED(long hr)
        {
            return hr >= 0;
        }

        /// <summary>
        /// Copies the delegate into a local before the null check, so a handler removed on another
        /// thread between the check and the call cannot cause a null call.
        /// </summary>
        private void AppendTextToLog(string actions, string results, bool showTime)
        {
            SetLogDelegate handler = appendTextToLogHandlers;
            if (handler != null)
            {
                handler(actions, results, showTime);
            }
        }

        private void AppendRangeToLog(string[][] rows)
        {
            SetLogRangeDelegate handler = appendRangeToLogHandlers;
            if (handler != null)
            {
                handler(rows);
            }
        }
        #endregion
        #region project operations

        /// <summary>
        /// Resets the board, lights the USB LED, then checks the daughter board, lighting the error
        /// LED only when that check fails. Returns S_OK when every step passes; any exception is
        /// logged and returns E_FAIL.
        /// </summary>
        public int Connect()
        {
            int status = E_FAIL;

            try
            {
                // A failed reset or USB LED command returns at once without lighting the error
                // LED; the step that failed has already logged its own message.
                if (!reset())
                {
                    return status;
                }

                if (!led_USB(true))
                {
                    return status;
                }

                // dbCheck also compares byte 3 of the board reply with the id from SetDBId, so a
                // wrong but working daughter board fails here too.
                if (!dbCheck())
                {
                    led_ERROR();
                    return status;
                }

                led_CHK_OK();

                AppendTextToLog("Successfully connected to " + m_ActiveDevice.deviceName,
                                string.Empty,
                                false);
            }
            catch
            {
                AppendTextToLog(string.Empty,
                                "Exception occured. Please, restart the Clock Programmer.",
                                false);

                return status;
            }
            return S_OK;
        }

        /// <summary>
        /// Resets the board and turns the USB LED off; no daughter-board check is made on the way
        /// out.
        /// </summary>
        public int Disconnect()
        {
            int status = E_FAIL;

            try
            {
                if (!reset())
                {
                    return status;
                }

                if (!led_USB(false))
                {
                    return status;
                }

                AppendTextToLog(m_ActiveDevice.deviceName + " successfully disconnected",
                                string.Empty,
                                false);
            }
            catch
            {
                AppendTextToLog(string.Empty,
                                "Exception occured. Please, restart the Clock Programmer.",
                                false);

                return status;
            }

            return S_OK;
        }

        /// <summary>
        /// Reads the device and logs a checksum computed from the read image. The board is reset
        /// again afterwards, and S_OK needs that second reset to pass as well.
        /// </summary>
        public int CheckSum()
        {
            int status = E_FAIL;

            try
            {
                if (reset() &&
                    dbCheck() &&
                    readDevice())
                {
                    // calChecksum works on m_baFlashImage, which readDevice has just filled in the
                    // preceding condition.
                    calChecksum();
                    if (reset())
                    {
                        status = S_OK;
                    }
                }
            }
            catch
            {
                AppendTextToLog(string.Empty,
                                "Exception occured. Please, restart the Clock Programmer.",
                                false);

                return status;
            }

            if (status == S_OK)
            {
                led_CHK_OK();
            }
            else
            {
                led_ERROR();
            }

            return status;
        }

        /// <summary>
        /// Parses the file set by SetLoadJedFile and, on success, copies its device name,
        /// checksums, data and extra text into m_ActiveJedec. Returns E_FAIL when parsing fails or
        /// throws, leaving the previous m_ActiveJedec fields as they were.
        /// </summary>
        public int Load()
        {
            int status = E_FAIL;

            try
            {
                // The same passedJedec object is reused, so its getters return the values of the
                // file parsed just now.
                if (passedJedec.AnalyzeJedec(m_sLoadJedFile))
                {
                    m_ActiveJedec.deviceName = passedJedec.getDevice();

                    m_ActiveJedec.JedecCypressChecksum = passedJedec.getCypressChecksum();
                    m_ActiveJedec.JedecUnivChecksum = passedJedec.getChecksum();
                    m_ActiveJedec.JedecData = passedJedec.getData();
                    m_ActiveJedec.JedecExtra = passedJedec.getExtra();
                    m_ActiveJedec.jedecPath = m_sLoadJedFile;

                    string jedecExtra = m_ActiveJedec.JedecExtra;
                    // JedecExtra may be null, in which case nothing extra is logged.
                    if (jedecExtra != null)
                    {
                        // Splits on each of the newline characters separately, so a CR LF pair
                        // leaves an empty entry between the two; the Length check below skips
                        // those entries.
                        string[] rows = jedecExtra.Split(Environment.NewLine.ToCharArray());
                        // Walks the rows from last to first. For the text "A\r\nB" the parts are
                        // A, empty, B: B is logged first with no caption, the empty part is
                        // skipped, and A comes last with the caption.
                        for (int i = rows.Length; i > 0; i--)
                        {
                            if (rows[i - 1].Length > 0)
                            {
                                // i == 1 is the first row of the extra text, and because of the
                                // reverse walk it is the last one logged.
                                if (i == 1)
                                {
                                    AppendTextToLog("Frequency Information", rows[i - 1].Trim(), false);
                                }
                                else
                                {
                                    AppendTextToLog(string.Empty, rows[i - 1].Trim(), false);
                                }
                            }
                        }
                    }
                    status = S_OK;
                    AppendTextToLog("Active JEDEC file set", m_sLoadJedFile, true);

                }
                else
                {
                    AppendTextToLog("JEDEC file is Not Valid", m_sLoadJedFile, true);
                }
            }
            catch
            {
                AppendTextToLog("JEDEC file is Not Valid", m_sLoadJedFile, true);
                status = E_FAIL;
                return status;
            }
            return status;
        }

        /// <summary>
        /// Writes a JEDEC file to the path set by SetSaveJedFile from the last read image, or from
        /// all zeros when nothing has been read. When an image is present it must be at least 7
        /// bytes plus the byte counts of the current family's table, or the copy throws and E_FAIL
        /// is returned.
        /// </summary>
        public int Save()
        {
            bool isBlank = false;

            try
            {
                // A null image means readDevice has not succeeded yet; the file is then written
                // with every data bit zero.
                if (m_baFlashImage == null)
                {
                    isBlank = true;
                }

                // Same family-to-table choice as prettyPrint and shiftData; NONE and unlisted
                // families use the CY25400 table.
                byte[] progMemAddr;

                if (m_ActiveDevice.deviceFamily == (int)devicefamilyInfo.CY5057)
                {
                    progMemAddr = progMemAddr_CY5057;
                }
                else if (m_ActiveDevice.deviceFamily == (int)devicefamilyInfo.CY5077)
                {
                    progMemAddr = progMemAddr_CY5077;
                }
                else if (m_ActiveDevice.deviceFamily == (int)devicefamilyInfo.CYFLEXO_INSIDE)
                {
                    progMemAddr = progMemAddr_CYFLEXO_INSIDE;
                }
                else if (m_ActiveDevice.deviceFamily == (int)devicefamilyInfo.CYFLEXO_OUTSIDE)
                {
                    progMemAddr = progMemAddr_CYFLEXO_OUTSIDE;
                }
                else
                {
                    progMemAddr = progMemAddr_CY25400;
                }

                // Fixed JEDEC header fields, handed to Jedec.AssembleJedecInHash through the
                // hashtable below together with the data.
                const string qp = "QP0000* ";
                const string qf = "QF2048* ";
                const string g = "G0*\r\n";
                const string config = "Spread Spectrum generated by Clock Programmer \r\n\r\n";
                string comments = string.Empty;

                #region comments section

                comments += "\r\nDon't modify file contents after this line:\r\n";
                comments += "# < Checksum:         \r\n";
                comments += "# s " + m_ActiveDevice.deviceName + " \r\n\r\n";

                comments += "\r\n";
                comments += "*\r\n";

                #endregion

                string lconfig = "\r\n";

                string fuse = string.Empty;
                string data = string.Empty;

                // Starts at 7 to skip the prefix that readDevice keeps in front of the data in
                // m_baFlashImage.
                int jumpCnt = 7;

                // fieldCnt is advanced once inside the body and once by the loop, so each pass
                // consumes one (row, count) pair.
                for (int fieldCnt = 0; fieldCnt < progMemAddr.Length; fieldCnt++)
                {
                    byte row = progMemAddr[fieldCnt++];
                    byte bytes = progMemAddr[fieldCnt];

                    // The fuse address is the row times 8 bits. Since row is a byte, it is at most
                    // 2040 (four digits); the smallest row in the tables, 0x08, gives 64.
                    int fuseAddress = row * 8;
                    string fuseAddress_S = fuseAddress.ToString();

                    // Pads the address to five digits after the L. For example, row 0x40 gives 512
                    // and the line L00512, and row 0x08 gives 64 and L00064.
                    if (fuseAddress_S.Length == 2)
                    {
                        lconfig = lconfig + "L000" + fuseAddress_S;
                    }
                    else if (fuseAddress_S.Length == 3)
                    {
                        lconfig = lconfig + "L00" + fuseAddress_S;
                    }
                    else if (fuseAddress_S.Length == 4)
                    {
                        lconfig = lconfig + "L0" + fuseAddress_S;
                    }

                    // One buffer per field, sized by the count from the table; for the CY5077 pair
                    // (0x40, 0x0C) it holds 12 bytes.
                    byte[] tempKey = new byte[bytes];
                    for (int i = 0; i < bytes; i++)
                    {
                        if (isBlank)
                        {
                            tempKey[i] = 0x00;
                        }
                        else
                        {
                            // Copies the field's bytes from the image, right after the previous
                            // field. In the CY5057 table the first field takes indices 7 to 12 and
                            // the second field starts at 13.
                            tempKey[i] = m_baFlashImage[jumpCnt + i];
                        }
                    }

                    // Moves the image offset past this field so the next pair reads the following
                    // bytes.
                    jumpCnt += bytes;

                    // convert bytes to bits list
                    bool[] tempKeyBits = passedJedec.BytesToBits(tempKey);
                    // The same bit text goes both into data, which collects every field for the
                    // whole fuse map, and into this field's L line.
                    string tempKey_S = passedJedec.BitsToString(tempKeyBits);

                    data += tempKey_S;

                    lconfig += "\r\n";
                    lconfig += tempKey_S;
                    lconfig += "*\r\n\r\n";
                }

                // Keys the header, comment and L-line sections by name for
                // Jedec.AssembleJedecInHash; Hashtable.Add throws on a duplicate key, so each key
                // appears once.
                Hashtable hash = new Hashtable();
                hash.Add("Config", config);
                hash.Add("Comments", comments);
                hash.Add("QP", qp);
                hash.Add("QF", qf);
                hash.Add("G", g);
                hash.Add("LConfig", lconfig);

                // assemble jedec file
                string wholeJedec = string.Empty;
                Jedec.AssembleJedecInHash(data, ref wholeJedec, hash);

                // start saving
                using (TextWriter tWriter = new StreamWriter(m_sSaveJedFile))
                {
                    // StreamWriter on a path replaces any existing file there.
                    tWriter.Write(wholeJedec);
                }

                AppendTextToLog("JEDEC file is saved", m_sSaveJedFile, true);

            }
            catch
            {
                AppendTextToLog(string.Empty,
                                "Exception occured. Please, restart the Clock Programmer.",
                                false);

                return E_FAIL;
            }
            return S_OK;
        }

        /// <summary>
        /// Reads the device and logs a 16 by 16 hex dump of it. For OTP parts it also runs a blank
        /// check whose result only changes the log, not the returned status. The trailing reset
        /// must pass for S_OK.
        /// </summary>
        public int Read()
        {
            int status = E_FAIL;

            try
            {
                if (reset() &&
                    dbCheck() &&
                    readDevice())
                {
                    prettyPrint();
                    // blankCheck(true) logs "not blank" as information, and the Read operation
                    // does not depend on its result.
                    if (m_ActiveDevice.deviceType == (int)deviceTypeInfo.OTP)
                    {
                        blankCheck(true);
                    }
                    if (reset())
                    {
                        status = S_OK;
                    }
                }
            }
            catch
            {
                AppendTextToLog(string.Empty,
                                "Exception occured. Please, restart the Clock Programmer.",
                                false);

                return status;
            }

            if (status == S_OK)
            {
                led_CHK_OK();
            }
            else
            {
                led_ERROR();
            }

            return status;
        }

        /// <summary>
        /// The &amp;&amp; chain stops at the first failing step. The JEDEC device name is checked
        /// before any board I/O beyond the reset, and the read image is then compared byte for byte
        /// with the loaded JEDEC data.
        /// </summary>
        public int Verify()
        {
            int status = E_FAIL;

            try
            {
                // compareToJedecDevice throws when no JEDEC file is loaded, because the stored
                // name is null; the catch below then logs the generic message and returns E_FAIL
                // without lighting an LED.
                if (reset() &&
                    compareToJedecDevice() &&
                    dbCheck() &&
                    readDevice() &&
                    verifyToJedec())
                {
                    AppendTextToLog(string.Empty,
                                    "Pass Verification",
                                    false);
                    if (reset())
                    {
                        status = S_OK;
                    }
                }
            }
            catch
            {
                AppendTextToLog(string.Empty,
                                "Exception occured. Please, restart the Clock Programmer.",
                                false);
                return status;
            }

            if (status == S_OK)
            {
                led_CHK_OK();
            }
            else
            {
                led_ERROR();
            }

            return status;
        }

        /// <summary>
        /// Programs the loaded JEDEC data in this order: reset, name check, board check, blank
        /// check for OTP only, data shift, program pulse, margin-load verify and a final reset.
        /// Each pass is logged as it happens, and S_OK lights both the check and program LEDs.
        /// </summary>
        public int Program()
        {
            int status = E_FAIL;
            bool step = false;

            try
            {
                if (reset() &&
                    compareToJedecDevice() &&
                    dbCheck())
                {
                    AppendTextToLog(string.Empty, "Pass: Daughter Board Check", false);

                    // step records whether programming may go on: OTP parts need a passing blank
                    // check, and MTP parts go ahead without one.
                    if (m_ActiveDevice.deviceType == (int)deviceTypeInfo.OTP)
                    {
                        if (blankCheck(false))
                        {
                            AppendTextToLog(string.Empty, "Pass: Blank Check", false);
                            step = true;
                        }
                    }
                    else
                    {
                        step = true;
                    }
                    // The nesting keeps the order shiftData, progPulse, marginLoad; each one runs
                    // only after the one before it has passed on the board.
                    if (step &&
                        shiftData())
                    {
                        AppendTextToLog(string.Empty, "Pass: Data Shifting", false);
                        if (progPulse())
                        {
                            AppendTextToLog(string.Empty, "Pass: Programming", false);
                            if (marginLoad())
                            {
                                AppendTextToLog(string.Empty, "Pass: Verification", false);
                                if (reset())
                                {
                                    AppendTextToLog(string.Empty, "Pass: Device Reset", false);
                                    status = S_OK;
                                }
                            }
                        }
                    }
                }
            }
            catch
            {
                AppendTextToLog(string.Empty,
                                "Exception occured. Please, restart the Clock Programmer.",
                                false);
                return status;
            }

            // Only the normal return paths reach here; after an exception the method returns from
            // the catch and no LED is changed.
            if (status == S_OK)
            {
                led_CHK_OK();
                led_PROG_OK();
            }
            else
            {
                led_ERROR();
            }
            return status;
        }

        /// <summary>
        /// Passes when the device name from SetDevice is a substring of the JEDEC device name, so a
        /// JEDEC name "ABC-1" is accepted for a device "ABC". A null on either side makes the call
        /// throw.
        /// </summary>
        private bool compareToJedecDevice()
        {
            bool result = true;

            if (!m_ActiveJedec.deviceName.Contains(m_ActiveDevice.deviceName))
            {
                AppendTextToLog(string.Empty, "Fail: Wrong Jedec File", false);
                result = false;
            }

            return result;
        }
        #endregion
        #region actions with programmer

        /// <summary>
        /// Writes one handshake value: the payload is the register index curStatusRegAddr followed
        /// by the status code, with no reply read back.
        /// </summary>
        private void updateCurStatusRegister(currentStatusRegister StatusType)
        {
            int[] regSend = { curStatusRegAddr, (int)StatusType };
            object sendData = regSend;

            pp.I2C_SendData(commandAddr, sendData, out m_sLastError);
        }

        /// <summary>
        /// Polls the board once and maps its three-byte reply to a statusErrorCode. The reply must
        /// echo sentCMD in byte 0; byte 1 then decides between NOT_READY (0), OP_FAIL (F_FAIL) and
        /// PASS (any other value).
        /// </summary>
        private int checkStatusRegister(int sentCMD)
        {
            // Sends only the register index CMD_REG before reading three bytes.
            int[] regSend = { (int)statusRegister.CMD_REG };
            object sendData = regSend;

            pp.I2C_SendData(commandAddr, sendData, out m_sLastError);

            object readData;
            pp.I2C_ReadData(commandAddr, 3, out readData, out m_sLastError);

            byte[] readData_byte = (byte[])readData;

            // An empty reply counts as a communication failure. A reply of one byte passes this
            // test, but the status index below is then out of range and throws.
            if (readData_byte.Length == 0)
            {
                return (int)statusErrorCode.COM_FAIL;
            }
            // An echo that differs from the sent command also counts as a communication failure;
            // for example, a reply starting 0x21 while 0x23 was sent.
            if (readData_byte[(int)statusRegister.CMD_REG] != sentCMD)
            {
                return (int)statusErrorCode.COM_FAIL;
            }

            // 0 means the board has not finished yet, and the callers keep polling.
            if (readData_byte[(int)statusRegister.CMD_STATUS_REG] == 0)
            {
                return (int)statusErrorCode.NOT_READY;
            }
            if (readData_byte[(int)statusRegister.CMD_STATUS_REG] == F_FAIL)
            {
                return (int)statusErrorCode.OP_FAIL;
            }

            // Any nonzero status other than F_FAIL counts as success.
            return (int)statusErrorCode.PASS;
        }

        /// <summary>
        /// Switches the USB LED on or off and waits for the board to confirm. This is the shared
        /// command pattern: send the command byte, sleep 100 ms per try for up to 600 tries (about
        /// 60 s), then write MASTER_STATUS_CHKED whatever the outcome.
        /// </summary>
        private bool led_USB(bool state)
        {
            int CMD;
            int[] regSend;

            object sendData;
            bool result = true;

            if (state)
            {
                // Family in the high nibble, command in the low nibble: with CY5057 (2), LED on
                // (11) gives 0x2B.
                CMD = (m_ActiveDevice.deviceFamily << 4) | (int)command.CMD_LED_USB_ON;
            }
            else
            {
                CMD = (m_ActiveDevice.deviceFamily << 4) | (int)command.CMD_LED_USB_OFF;
            }

            regSend = new int[] { commandAddr, CMD };
            sendData = regSend;

            pp.I2C_SendData(commandAddr, sendData, out m_sLastError);

            // Each comparison below calls checkStatusRegister again, so one pass can read the
            // status up to three times, and each later test sees a newer reply than the one
            // before.
            for (int cnt = 0; cnt < 600; cnt++)
            {
                System.Threading.Thread.Sleep(100);
                if (checkStatusRegister(CMD) == (int)statusErrorCode.PASS)
                {
                    break;
                }
                if (checkStatusRegister(CMD) == (int)statusErrorCode.OP_FAIL)
                {
                    AppendTextToLog(string.Empty, "Fail: USB LED (D5) cannot be operated", false);
                    result = false;
                    break;
                }
                if (checkStatusRegister(CMD) == (int)statusErrorCode.COM_FAIL)
                {
                    AppendTextToLog(string.Empty, "Fail: Communication Error (002)", false);
                    result = false;
                    break;
                }
                // On the last try the method returns false without a log line, so a timeout is
                // reported only by the caller's own failure path.
                if (cnt == 599)
                {
                    result = false;
                }
            }

            // Sent after success, failure and timeout alike, ending the handshake for this
            // command.
            updateCurStatusRegister(currentStatusRegister.MASTER_STATUS_CHKED);

            return result;
        }

        /// <summary>
        /// Lights the error LED using the same send, poll and acknowledge steps as led_USB. Its
        /// result is ignored by every caller here.
        /// </summary>
        private bool led_ERROR()
        {
            int CMD = (m_ActiveDevice.deviceFamily << 4) | (int)command.CMD_LED_PE;
            int[] regSend = { commandAddr, CMD };
            object sendData = regSend;
            bool result = true;

            pp.I2C_SendData(commandAddr, sendData, out m_sLastError);

            for (int cnt = 0; cnt < 600; cnt++)
            {
                System.Threading.Thread.Sleep(100);
                if (checkStatusRegister(CMD) == (int)statusErrorCode.PASS)
                {
                    break;
                }
                if (checkStatusRegister(CMD) == (int)statusErrorCode.OP_FAIL)
                {
                    AppendTextToLog(string.Empty, "Fail: ERR LED (D2) cannot be operated", false);
                    result = false;
                    break;
                }
                if (checkStatusRegister(CMD) == (int)statusErrorCode.COM_FAIL)
                {
                    AppendTextToLog(string.Empty, "Fail: Communication Error (003)", false);
                    result = false;
                    break;
                }
                if (cnt == 599)
                {
                    result = false;
                }
            }

            updateCurStatusRegister(currentStatusRegister.MASTER_STATUS_CHKED);

            return result;
        }

        /// <summary>
        /// Lights the program-OK LED; only Program calls it, after a full pass.
        /// </summary>
        private bool led_PROG_OK()
        {
            int CMD = (m_ActiveDevice.deviceFamily << 4) | (int)command.CMD_LED_PO;
            int[] regSend = { commandAddr, CMD };
            object sendData = regSend;
            bool result = true;

            pp.I2C_SendData(commandAddr, sendData, out m_sLastError);

            for (int cnt = 0; cnt < 600; cnt++)
            {
                System.Threading.Thread.Sleep(100);
                if (checkStatusRegister(CMD) == (int)statusErrorCode.PASS)
                {
                    break;
                }
                if (checkStatusRegister(CMD) == (int)statusErrorCode.OP_FAIL)
                {
                    AppendTextToLog(string.Empty, "Fail: Prog LED (D3) cannot be operated", false);
                    result = false;
                    break;
                }
                if (checkStatusRegister(CMD) == (int)statusErrorCode.COM_FAIL)
                {
                    AppendTextToLog(string.Empty, "Fail: Communication Error (004)", false);
                    result = false;
                    break;
                }
                if (cnt == 599)
                {
                    result = false;
                }
            }

            updateCurStatusRegister(currentStatusRegister.MASTER_STATUS_CHKED);

            return result;
        }

        /// <summary>
        /// Lights the check-OK LED; Connect, CheckSum, Read, Verify and Program call it when they
        /// succeed.
        /// </summary>
        private bool led_CHK_OK()
        {
            int CMD = (m_ActiveDevice.deviceFamily << 4) | (int)command.CMD_LED_CHECK;
            int[] regSend = { commandAddr, CMD };
            object sendData = regSend;
            bool result = true;

            pp.I2C_SendData(commandAddr, sendData, out m_sLastError);

            for (int cnt = 0; cnt < 600; cnt++)
            {
                System.Threading.Thread.Sleep(100);
                if (checkStatusRegister(CMD) == (int)statusErrorCode.PASS)
                {
                    break;
                }
                if (checkStatusRegister(CMD) == (int)statusErrorCode.OP_FAIL)
                {
                    AppendTextToLog(string.Empty, "Fail: Check LED (D4) cannot be operated", false);
                    result = false;
                    break;
                }
                if (checkStatusRegister(CMD) == (int)statusErrorCode.COM_FAIL)
                {
                    AppendTextToLog(string.Empty, "Fail: Communication Error (005)", false);
                    result = false;
                    break;
                }
                if (cnt == 599)
                {
                    result = false;
                }
            }

            updateCurStatusRegister(currentStatusRegister.MASTER_STATUS_CHKED);

            return result;
        }

        /// <summary>
        /// Sends the reset command for the current family and waits for the board to confirm it.
        /// Every hardware operation starts with it, and several also end with it.
        /// </summary>
        private bool reset()
        {
            bool result = true;

            // With the default family NONE (0) the command byte is just 0x01.
            int CMD = (m_ActiveDevice.deviceFamily << 4) | (int)command.CMD_RESET;
            int[] regSend = { commandAddr, CMD };
            object sendData = regSend;

            pp.I2C_SendData(commandAddr, sendData, out m_sLastError);

            for (int cnt = 0; cnt < 600; cnt++)
            {
                System.Threading.Thread.Sleep(100);
                if (checkStatusRegister(CMD) == (int)statusErrorCode.PASS)
                {
                    break;
                }
                if (checkStatusRegister(CMD) == (int)statusErrorCode.OP_FAIL)
                {
                    AppendTextToLog(string.Empty, "Fail: Reset operation has been failed", false);
                    result = false;
                    break;
                }
                if (checkStatusRegister(CMD) == (int)statusErrorCode.COM_FAIL)
                {
                    AppendTextToLog(string.Empty, "Fail: Communication Error (001)", false);
                    result = false;
                    break;
                }

                if (cnt == 599)
                {
                    result = false;
                }
            }

            updateCurStatusRegister(currentStatusRegister.MASTER_STATUS_CHKED);

            return result;
        }

        /// <summary>
        /// Asks the board to detect the daughter board. Once the board confirms, it reads a
        /// seven-byte reply into m_baDB and fails unless byte 3 equals the id from SetDBId.
        /// </summary>
        private bool dbCheck()
        {
            bool result = true;

            int CMD = (m_ActiveDevice.deviceFamily << 4) | (int)command.CMD_DB_DETECT;
            int[] regSend = { commandAddr, CMD };
            object sendData = regSend;

            pp.I2C_SendData(commandAddr, sendData, out m_sLastError);

            for (int cnt = 0; cnt < 600; cnt++)
            {
                System.Threading.Thread.Sleep(100);
                if (checkStatusRegister(CMD) == (int)statusErrorCode.PASS)
                {
                    break;
                }
                if (checkStatusRegister(CMD) == (int)statusErrorCode.OP_FAIL)
                {
                    AppendTextToLog(string.Empty, "Fail: Daughter Board Check operation has been failed", false);
                    result = false;
                    break;
                }
                if (checkStatusRegister(CMD) == (int)statusErrorCode.COM_FAIL)
                {
                    AppendTextToLog(string.Empty, "Fail: Communication Error (006)", false);
                    result = false;
                    break;
                }
                if (cnt == 599)
                {
                    result = false;
                }
            }

            if (result)
            {
                // Seven bytes, so indices 3 to 6 below are in range only when the board returns
                // the full reply; a shorter one throws into the caller's catch.
                int devSize = 7;

                object readData;
                pp.I2C_ReadData(commandAddr, devSize, out readData, out m_sLastError);
                m_baDB = (byte[])readData;

                // Only checkCode is compared; the other three bytes are read into locals and
                // nothing else here uses them.
                byte checkCode = m_baDB[3];
                byte revCode = m_baDB[4];
                byte typeCode = m_baDB[5];
                byte progCode = m_baDB[6];

                // The id is compared as an int, so only SetDBId values from 0 to 255 can match a
                // byte.
                if (m_ActiveDevice.deviceDBId != checkCode)
                {
                    AppendTextToLog(string.Empty, "Fail: Wrong Daughter Board is connected", false);
                    result = false;
                }
            }

            updateCurStatusRegister(currentStatusRegister.MASTER_STATUS_CHKED);

            return result;
        }

        /// <summary>
        /// Runs the board's blank check. OP_FAIL means the device is not blank, and fromRead only
        /// picks the log wording: information after Read, failure code 014 before Program.
        /// </summary>
        private bool blankCheck(bool fromRead)
        {
            bool result = true;

            int CMD = (m_ActiveDevice.deviceFamily << 4) | (int)command.CMD_BLANK_CHK;
            int[] regSend = { commandAddr, CMD };
            object sendData = regSend;

            pp.I2C_SendData(commandAddr, sendData, out m_sLastError);

            for (int cnt = 0; cnt < 600; cnt++)
            {
                System.Threading.Thread.Sleep(100);
                if (checkStatusRegister(CMD) == (int)statusErrorCode.PASS)
                {
                    break;
                }
                if (checkStatusRegister(CMD) == (int)statusErrorCode.OP_FAIL)
                {
                    // The return value is false in both wordings; only Program acts on it.
                    if (fromRead)
                    {
                        AppendTextToLog(string.Empty, "The selected device is not blank!", false);
                    }
                    else
                    {
                        AppendTextToLog(string.Empty, "Fail: Blank Check (014)", false);
                    }
                    result = false;
                    break;
                }
                if (checkStatusRegister(CMD) == (int)statusErrorCode.COM_FAIL)
                {
                    AppendTextToLog(string.Empty, "Fail: Communication Error (007)", false);
                    result = false;
                    break;
                }
                if (cnt == 599)
                {
                    result = false;
                }
            }

            updateCurStatusRegister(currentStatusRegister.MASTER_STATUS_CHKED);

            return result;
        }

        /// <summary>
        /// Asks the board to read the device, then fetches the image into m_baFlashImage. The read
        /// length is the family's data length plus the 7-byte prefix that every consumer skips.
        /// </summary>
        private bool readDevice()
        {
            bool result = true;

            int devSize;

            int CMD = (m_ActiveDevice.deviceFamily << 4) | (int)command.CMD_READ_DATA;
            int[] regSend = { commandAddr, CMD };
            object sendData = regSend;

            pp.I2C_SendData(commandAddr, sendData, out m_sLastError);

            for (int cnt = 0; cnt < 600; cnt++)
            {
                System.Threading.Thread.Sleep(100);
                if (checkStatusRegister(CMD) == (int)statusErrorCode.PASS)
                {
                    break;
                }
                if (checkStatusRegister(CMD) == (int)statusErrorCode.OP_FAIL)
                {
                    AppendTextToLog(string.Empty, "Fail: Read operation has been failed (009)", false);
                    result = false;
                    break;
                }
                if (checkStatusRegister(CMD) == (int)statusErrorCode.COM_FAIL)
                {
                    AppendTextToLog(string.Empty, "Fail: Communication Error (008)", false);
                    result = false;
                    break;
                }
                if (cnt == 599)
                {
                    result = false;
                }
            }

            // Sizes equal the sum of the counts in the matching table: CY5057 has 3 × 6 + 8 × 16 =
            // 146 and CY25400 has 32 + 52 + 48 + 16 + 4 = 152, each plus 7.
            if (result)
            {
                // NONE and unlisted families read the CY25400 size, matching the table choice made
                // elsewhere.
                if (m_ActiveDevice.deviceFamily == (int)devicefamilyInfo.CY5057)
                {
                    devSize = 146 + 7;
                }
                else if (m_ActiveDevice.deviceFamily == (int)devicefamilyInfo.CY5077)
                {
                    devSize = 12 + 7;
                }
                else if (m_ActiveDevice.deviceFamily == (int)devicefamilyInfo.CYFLEXO_INSIDE)
                {
                    devSize = 34 + 7;
                }
                else if (m_ActiveDevice.deviceFamily == (int)devicefamilyInfo.CYFLEXO_OUTSIDE)
                {
                    devSize = 0x18 + 0x09 + 7;
                }
                else
                {
                    devSize = 152 + 7;
                }

                object readData;
                pp.I2C_ReadData(commandAddr, devSize, out readData, out m_sLastError);
                // The image is replaced only after a confirmed read; on failure or timeout the
                // previous image stays in place.
                m_baFlashImage = (byte[])readData;

                // For CY25400 the image is 159 bytes and byte 149 + 8 = 157 is cleared, so the
                // checksum, dump, save and verify all see it as zero.
                if (m_ActiveDevice.deviceFamily == (int)devicefamilyInfo.CY25400)
                {
                    m_baFlashImage[149 + 8] = 0x00;
                }
            }

            updateCurStatusRegister(currentStatusRegister.MASTER_STATUS_CHKED);

            return result;
        }

        /// <summary>
        /// Formats each image byte after the 7-byte prefix as two uppercase hex digits and compares
        /// the result with the loaded JEDEC data. Bytes 0x0A, 0xFF give "0AFF", so the match is
        /// exact and case-sensitive.
        /// </summary>
        private bool verifyToJedec()
        {
            bool result = true;

            string tempKey_S = string.Empty;
            // Starting at 7 skips the prefix; the string is built by repeated concatenation, one
            // byte at a time.
            for (int i = 7; i < m_baFlashImage.Length; i++)
            {
                tempKey_S += m_baFlashImage[i].ToString("X2");
            }

            // String.Equals is ordinal, so a difference in length, case or separators counts as a
            // mismatch.
            if (!tempKey_S.Equals(m_ActiveJedec.JedecData))
            {
                AppendTextToLog(string.Empty, "Fail: Data mismatch", false);
                result = false;
            }

            return result;
        }

        /// <summary>
        /// Lays the image fields out in a 256-byte map at the row offsets from the family table,
        /// fills the gaps with zeros, and logs the map as 16 lines of 16 hex bytes.
        /// </summary>
        private void prettyPrint()
        {
            byte[] progMemAddr;

            if (m_ActiveDevice.deviceFamily == (int)devicefamilyInfo.CY5057)
            {
                progMemAddr = progMemAddr_CY5057;
            }
            else if (m_ActiveDevice.deviceFamily == (int)devicefamilyInfo.CY5077)
            {
                progMemAddr = progMemAddr_CY5077;
            }
            else if (m_ActiveDevice.deviceFamily == (int)devicefamilyInfo.CYFLEXO_INSIDE)
            {
                progMemAddr = progMemAddr_CYFLEXO_INSIDE;
            }
            else if (m_ActiveDevice.deviceFamily == (int)devicefamilyInfo.CYFLEXO_OUTSIDE)
            {
                progMemAddr = progMemAddr_CYFLEXO_OUTSIDE;
            }
            else
            {
                progMemAddr = progMemAddr_CY25400;
            }

            // 256 bytes covers every row + count in the tables; the largest is 0xF0 + 16 = 256.
            byte[] display = new byte[256];
            int jumpCnt = 7;

            // Consumes (row, count) pairs exactly as Save does, again reading from image index 7
            // onward.
            for (int fieldCnt = 0; fieldCnt < progMemAddr.Length; fieldCnt++)
            {
                int row = progMemAddr[fieldCnt++];
                int bytes = progMemAddr[fieldCnt];

                for (int i = 0; i < bytes; i++)
                {
                    // For CY5077 this puts image bytes 7 to 18 at map offsets 0x40 to 0x4B.
                    display[row + i] = m_baFlashImage[jumpCnt + i];
                }

                jumpCnt += bytes;
            }

            // Lines are logged from the row at 0xF0 down to the row at 0x00.
            for (int byteRow = 16; byteRow > 0; byteRow--)
            {
                string tmpOnScreen = string.Empty;
                // Columns run from 16 down to 1 and each byte is prepended, so the finished line
                // reads in ascending address order.
                for (int byteColumn = 16; byteColumn > 0; byteColumn--)
                {
                    int rowIndex = 16 * (byteRow - 1);
                    int index = rowIndex + byteColumn - 1;

                    // With this prepending, a row holding 01 at 0x40 and 02 at 0x41 becomes "01 02
                    // ...".
                    tmpOnScreen = display[index].ToString("X2") + " " + tmpOnScreen;

                    // byteColumn 1 is the row's first byte, so index is the row start used as the
                    // label, for example "40 | ...".
                    if (byteColumn == 1)
                    {
                        AppendTextToLog(string.Empty,
                            index.ToString("X2") +
                            " | " + tmpOnScreen,
                            false);
                    }
                }
            }
        }

        /// <summary>
        /// Turns the image into a bit string with Jedec.BytesToBits, passing 7 (the prefix length
        /// used elsewhere), runs Jedec.JedCRC over it and logs the result with the device name.
        /// </summary>
        private void calChecksum()
        {
            bool[] tempKeyBits = passedJedec.BytesToBits(m_baFlashImage, 7);
            string tempKey_S = passedJedec.BitsToString(tempKeyBits);
            string jedecChecksum = Jedec.JedCRC(tempKey_S);

            AppendTextToLog(string.Empty,
                            "Checksum of " +
                            m_ActiveDevice.deviceName +
                            " : " + jedecChecksum,
                            false);
        }

        /// <summary>
        /// Sends the write command, writes the JEDEC data in one I2C block per table field, marks
        /// the write done, then waits for the board to confirm it. Fields of the data are placed
        /// right after one another, and the row values in the table are not used here.
        /// </summary>
        private bool shiftData()
        {
            int CMD;
            int[] regSend;
            object sendData;

            bool result = true;

            CMD = (m_ActiveDevice.deviceFamily << 4) | (int)command.CMD_WRITE_DATA;
            regSend = new int[] { commandAddr, CMD };
            sendData = regSend;

            pp.I2C_SendData(commandAddr, sendData, out m_sLastError);

            byte[] progMemAddr;

            if (m_ActiveDevice.deviceFamily == (int)devicefamilyInfo.CY5057)
            {
                progMemAddr = progMemAddr_CY5057;
            }
            else if (m_ActiveDevice.deviceFamily == (int)devicefamilyInfo.CY5077)
            {
                progMemAddr = progMemAddr_CY5077;
            }
            else if (m_ActiveDevice.deviceFamily == (int)devicefamilyInfo.CYFLEXO_INSIDE)
            {
                progMemAddr = progMemAddr_CYFLEXO_INSIDE;
            }
            else if (m_ActiveDevice.deviceFamily == (int)devicefamilyInfo.CYFLEXO_OUTSIDE)
            {
                progMemAddr = progMemAddr_CYFLEXO_OUTSIDE;
            }
            else
            {
                progMemAddr = progMemAddr_CY25400;
            }

            // The JEDEC data must hold at least the family's total byte count; a shorter buffer
            // throws while the blocks are built.
            byte[] fileIn = passedJedec.StringToBytes(m_ActiveJedec.JedecData);

            // Starts at 0 because the JEDEC data has no prefix; the 7 is added to the register
            // address instead.
            int jumpCnt = 0;

            for (int fieldCnt = 0; fieldCnt < progMemAddr.Length; fieldCnt++)
            {
                // The row is read only to step past it; the offset is tracked by jumpCnt.
                byte row = progMemAddr[fieldCnt++];
                int bytes = progMemAddr[fieldCnt];

                regSend = new int[bytes + 1];

                // Block address = 7 + bytes already sent. For CY5057 the second pair (0x40, 0x06)
                // goes to address 13 with data bytes 6 to 11.
                regSend[0] = commandAddr + 7 + jumpCnt;
                for (int i = 0; i < bytes; i++)
                {
                    regSend[i + 1] = fileIn[jumpCnt + i];
                }
                jumpCnt += bytes;

                sendData = regSend;
                pp.I2C_SendData(commandAddr, sendData, out m_sLastError);
            }

            // MASTER_WRITE_DONE is sent only after every block, and only then does polling for the
            // write command begin.
            updateCurStatusRegister(currentStatusRegister.MASTER_WRITE_DONE);

            // Same 600 × 100 ms polling as the other commands, keyed on the write command byte
            // sent at the start.
            for (int cnt = 0; cnt < 600; cnt++)
            {
                System.Threading.Thread.Sleep(100);
                if (checkStatusRegister(CMD) == (int)statusErrorCode.PASS)
                {
                    break;
                }
                if (checkStatusRegister(CMD) == (int)statusErrorCode.OP_FAIL)
                {
                    AppendTextToLog(string.Empty, "Fail: Write operation has been failed (011)", false);
                    result = false;
                    break;
                }
                if (checkStatusRegister(CMD) == (int)statusErrorCode.COM_FAIL)
                {
                    AppendTextToLog(string.Empty, "Fail: Communication Error (010)", false);
                    result = false;
                    break;
                }
                if (cnt == 599)
                {
                    result = false;
                }
            }

            updateCurStatusRegister(currentStatusRegister.MASTER_STATUS_CHKED);

            return result;
        }

        /// <summary>
        /// Sends the program-pulse command and waits for the board; Program calls it only after
        /// shiftData has passed.
        /// </summary>
        private bool progPulse()
        {
            int CMD;
            int[] regSend;
            object sendData;
            bool result = true;

            CMD = (m_ActiveDevice.deviceFamily << 4) | (int)command.CMD_PROG_PULSE;
            regSend = new int[] { commandAddr, CMD };
            sendData = regSend;

            pp.I2C_SendData(commandAddr, sendData, out m_sLastError);

            for (int cnt = 0; cnt < 600; cnt++)
            {
                System.Threading.Thread.Sleep(100);
                if (checkStatusRegister(CMD) == (int)statusErrorCode.PASS)
                {
                    break;
                }
                if (checkStatusRegister(CMD) == (int)statusErrorCode.OP_FAIL)
                {
                    AppendTextToLog(string.Empty, "Fail: Program operation has been failed", false);
                    result = false;
                    break;
                }
                if (checkStatusRegister(CMD) == (int)statusErrorCode.COM_FAIL)
                {
                    AppendTextToLog(string.Empty, "Fail: Communication Error (012)", false);
                    result = false;
                    break;
                }
                if (cnt == 599)
                {
                    result = false;
                }
            }

            updateCurStatusRegister(currentStatusRegister.MASTER_STATUS_CHKED);

            return result;
        }

        /// <summary>
        /// Sends the margin-load command; in Program an OP_FAIL here is logged as a failed data
        /// verification, and it is the last check before the final reset.
        /// </summary>
        private bool marginLoad()
        {
            int CMD;
            int[] regSend;
            object sendData;
            bool result = true;

            CMD = (m_ActiveDevice.deviceFamily << 4) | (int)command.CMD_MARGIN_LOAD;
            regSend = new int[] { commandAddr, CMD };
            sendData = regSend;

            pp.I2C_SendData(commandAddr, sendData, out m_sLastError);

            for (int cnt = 0; cnt < 600; cnt++)
            {
                System.Threading.Thread.Sleep(100);
                if (checkStatusRegister(CMD) == (int)statusErrorCode.PASS)
                {
                    break;
                }
                if (checkStatusRegister(CMD) == (int)statusErrorCode.OP_FAIL)
                {
                    AppendTextToLog(string.Empty, "Fail: Data Verification", false);
                    result = false;
                    break;
                }
                if (checkStatusRegister(CMD) == (int)statusErrorCode.COM_FAIL)
                {
                    AppendTextToLog(string.Empty, "Fail: Communication Error (013)", false);
                    result = false;
                    break;
                }
                if (cnt == 599)
                {
                    result = false;
                }
            }

            updateCurStatusRegister(currentStatusRegister.MASTER_STATUS_CHKED);

            return result;
        }
        #endregion
    }
}
