/*
 * Runs device operations (checksum, read, verify, program, erase, patch, firmware upgrade) through
 * the pp object and reports progress and results through events. The setters store the chosen hex
 * file, device, acquire mode, protocol and options in fields, and several of them also pass the
 * value straight on to pp. Each public operation then branches on m_eProtocol: IF_SWD goes to the
 * PSoC1_ methods, and IF_MM_16 or IF_JTAG goes to the PSoC3_ methods. Most operations acquire the
 * device through AcquireDevice, work out the flash size from the chip's ID with
 * GetFlashSize_via_SiID, do their work, and call the release again in a finally block. Results are
 * int codes tested with SUCCEEDED, and m_sLastError holds the text of the latest pp call or
 * failure.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using PP_COM_Wrapper;
using System.IO;

namespace ProgrammerLibrary
{
    /// <summary>
    /// An instance keeps its settings between calls, and every operation uses whatever the setters
    /// stored last. SetHexFile, SetDevice and SetProtocol therefore have to run before Program,
    /// Verify or the other operations give meaningful results.
    /// </summary>
    public class ProgrammerOperations
    {
        /// <summary>
        /// These codes follow the sign rule in SUCCEEDED: zero and any positive value count as
        /// success. E_FAIL is the negative value that methods return when they decide on failure
        /// themselves rather than passing on a pp code.
        /// </summary>
        public const int S_OK = 0;
        public const int E_FAIL = -1;

        /// <summary>
        /// These two values are compared with the output of GetGenerationByJtagID, which builds an
        /// eight-bit value from the first two JTAG ID bytes. The chosen constant then selects the
        /// register addresses used in GetPSoC3_RevisionID and the register write sequence.
        /// </summary>
        const int LEOPARD_ID = 0xE0;
        const int PANTHER_ID = 0xE1;

        /// <summary>
        /// Only SetPPCOM assigns this field, and the second constructor calls SetPPCOM. With the
        /// parameterless constructor the field stays null until SetPPCOM runs, and nearly every
        /// method here dereferences it.
        /// </summary>
        private PSoCProgrammerCOM_ObjectClass pp;
        /// <summary>
        /// Holds the device chosen by SetFamily and SetDevice. SetDevice passes familyName as an
        /// out argument to GetDeviceInfo, so a later SetDevice replaces whatever SetFamily stored.
        /// </summary>
        private struct ActiveDevice
        {
            public string familyName;
            public string deviceName;
            public int flashSize;
            public int pins;
            public int acquireModes;
            public int familyCode;
            /// <summary>
            /// SetDevice fills this from the database on success and sets an empty array on
            /// failure.
            /// </summary>
            public string[] sIDs;
        }
        /// <summary>
        /// Holds a copy of the last chain passed to SetJtagChainConfig. IrDr has one pair per
        /// device in the chain, and selectedDevice is the index sent to pp as a byte.
        /// </summary>
        private struct JtagChain
        {
            public ushort[][] IrDr;
            public int selectedDevice;
        }

        /// <summary>
        /// Every operation that loads a hex file passes this value to pp.ReadHexFile. When the path
        /// did not exist, SetHexFile stores its marker text here instead, and that text is what
        /// those calls receive.
        /// </summary>
        string m_sHexFile;
        /// <summary>
        /// The familyCode and deviceName in this field decide the capability check in
        /// CheckProgrammerCompatibility and the Krypton test. They are also what CheckSiliconID,
        /// AutoChipDetection and GetFlashSize_via_SiID compare the chip against.
        /// </summary>
        ActiveDevice m_ActiveDevice;
        /// <summary>
        /// AcquireDevice sends this value to pp.SetAcquireMode on every acquire. The code that call
        /// returns is not checked.
        /// </summary>
        string m_sAcquireMode;

        /// <summary>
        /// Only PSoC1_Program reads this flag, and only for families other than Krypton. The PSoC3_
        /// programming path does not consult it.
        /// </summary>
        bool   m_bVerification;
        /// <summary>
        /// When true, PSoC1_Program and PSoC3_Program_Core take the device found on the chip
        /// through AutoChipDetection instead of checking the chip against the chosen device.
        /// </summary>
        bool   m_bAutoChipDetection = false;

        JtagChain m_jtagChain;

        /// <summary>
        /// This value drives the branch in every public operation. It also picks between the plain
        /// pp calls and the PSoC3_ calls in the helpers: only IF_SWD takes the silicon-ID branches,
        /// and every other value takes the JTAG-ID branches.
        /// </summary>
        enumInterfaces m_eProtocol;
        enumFrequencies m_eClock;

        int     m_iConnector;
        /// <summary>
        /// Only zero versus nonzero matters here: when it is 0, CheckHexAndDeviceCompatibility
        /// skips all hex and device checks. The parameterless constructor sets it to 1, while the
        /// other constructor leaves the default of 0.
        /// </summary>
        int     m_iStrict;
        int     m_iAutoReset = 0;

        /// <summary>
        /// PSoC1_CheckSum and PSoC3_CheckSum set this to the device sum only after the device read
        /// succeeds; the PSoC3 sum is masked to 16 bits first. A run that fails before that point
        /// keeps the previous value.
        /// </summary>
        public ushort       m_usChecksum;
        /// <summary>
        /// ReadFlashImage allocates this at exactly flashSize bytes and fills it block after block.
        /// PrintFlashInBuffer then prints it 16 bytes per line.
        /// </summary>
        public byte[]       m_baFlashImage;
        /// <summary>
        /// Uses two bits per block and four blocks per byte, laid out the way IsBlockProtected
        /// reads it. ReadProtection fills it, and the read, verify and patch paths each overwrite
        /// it before use.
        /// </summary>
        public byte[]       m_baFlashProtection;

        /// <summary>
        /// ReadFlashArrays builds one entry per flash array. userFlash is sized from the array
        /// size. configFlash is an eighth of that when the ECC option is on and empty otherwise,
        /// and PrintReadArrays uses a zero length to skip the config section.
        /// </summary>
        public struct FlashArrayData
        {
            public byte arrayID;
            public int rowSize;
            public int rowsPerArray;
            public int eccPresence;
            public byte[] userFlash;
            public byte[] configFlash;
            public byte[] protectionFlash;
        }

        /// <summary>
        /// Holds one user NVL array as read back by ReadUserNVLs. data is the byte[] returned by
        /// pp.PSoC3_ReadNvlArray.
        /// </summary>
        public struct NvlArrayData
        {
            public byte arrayID;
            public byte[] data;
        }

        /// <summary>
        /// ReadUserNVLs clears and refills this list on every call, and PrintReadArrays prints it.
        /// </summary>
        public List<NvlArrayData> m_arraysNVL = new List<NvlArrayData>();
        /// <summary>
        /// ReadFlashArrays clears and refills this list. It stops adding entries after the array in
        /// which the byte count reached flashSize, and that last entry can be only partly read.
        /// </summary>
        public List<FlashArrayData> m_arraysFlash = new List<FlashArrayData>();

        /// <summary>
        /// Almost every pp call writes its error text here through an out argument, so the field
        /// holds the message of the latest call rather than of the step that failed. A few places
        /// write their own message just before failing, and FormatErrorMsg reads it for the final
        /// log line.
        /// </summary>
        string m_sLastError;

        /// <summary>
        /// Every call in this class passes showTime as false. Actions usually carries an empty
        /// string; the ERROR and WARNING prefixes in CheckHexAndDeviceCompatibility are the
        /// exceptions.
        /// </summary>
        public delegate void SetLogDelegate(string Actions, string Results, bool showTime);
        public delegate void SetLogRangeDelegate(string[][] rows);
        /// <summary>
        /// Value and Max are in whatever unit the caller counts in: blocks in the PSoC1_ paths and
        /// steps in UpgradeFirmware, but bytes in the PSoC3_ flash paths.
        /// </summary>
        public delegate void SetProgressBarDelegate(int Value, int Max);
        public delegate void SetPowerStatus(int power);
        public delegate void SetDetectedChipName(string familyName, string deviceName);
        /// <summary>
        /// This class sends these codes: 1 for acquired, 2 for the ID check, 3 for erasing, 4 for
        /// user NVL done, 5 for row progress and 7 for success. It sends 11, 13, 14, 16 and 100 for
        /// failures, each with its matching text in parameters.
        /// </summary>
        public delegate void SetPSoC3ProgStatus(int code, string parameters);

        /// <summary>
        /// Each event is raised by a private helper that first checks for null, so an instance with
        /// no handlers attached still runs every operation to the end.
        /// </summary>
        public event SetLogDelegate Event_AppendTextToLog;
        public event SetLogRangeDelegate Event_AppendRangeToLog;
        public event SetProgressBarDelegate Event_UpdateProgressBar;
        public event SetPowerStatus Event_UpdatePowerStatus;
        public event SetDetectedChipName Event_UpdateChipName;
        public event SetPSoC3ProgStatus Event_IGenProg;

        /// <summary>
        /// Returns the field as it stands, which is null until some call has assigned it.
        /// </summary>
        public string GetLastError()
        {
            return m_sLastError;
        }

        /// <summary>
        /// Leaves pp null, so SetPPCOM must be called before any operation. This is the only
        /// constructor that sets m_iStrict to 1.
        /// </summary>
        public ProgrammerOperations()
        {
            m_iStrict = 1;
        }

        /// <summary>
        /// Does not set m_iStrict, so it stays 0, and CheckHexAndDeviceCompatibility accepts any
        /// hex file unless SetStrict is called.
        /// </summary>
        public ProgrammerOperations(PSoCProgrammerCOM_ObjectClass pp)
        {
            SetPPCOM(pp);
        }

        public void SetPPCOM(PSoCProgrammerCOM_ObjectClass pp)
        {
            this.pp = pp;
        }

        /// <summary>
        /// The file's existence is checked only once, here. A file removed afterwards is only
        /// noticed when an operation hands the path to pp.ReadHexFile.
        /// </summary>
        public void SetHexFile(string hexFile)
        {
            if (System.IO.File.Exists(hexFile))
            {
                m_sHexFile = hexFile;
            }
            else
            {
                // No error is returned at this point. Later operations pass this marker text to
                // pp.ReadHexFile as if it were the file name.
                m_sHexFile = "%File doesn't exist";
            }
        }

        public void SetFamily(string family)
        {
            m_ActiveDevice.familyName = family;
        }

        /// <summary>
        /// Looks the device up by name and fills the rest of m_ActiveDevice, including familyCode,
        /// which CheckProgrammerCompatibility and IsKryptonFamily test later.
        /// </summary>
        public void SetDevice(string device)
        {
            m_ActiveDevice.deviceName = device;
            object sIDs;
            long hr = pp.GetDeviceInfo(device, out m_ActiveDevice.familyName,
                out m_ActiveDevice.familyCode, out m_ActiveDevice.pins, out m_ActiveDevice.flashSize,
                out m_ActiveDevice.acquireModes, out sIDs, out m_sLastError);
            // The int returned by GetDeviceInfo is widened to long, which is the type SUCCEEDED
            // takes.
            if (SUCCEEDED(hr))
                m_ActiveDevice.sIDs = sIDs as string[];
            else
                m_ActiveDevice.sIDs = new string[0];
        }

        public void SetAcquireMode(string mode)
        {
            m_sAcquireMode = mode;
        }

        public void SetVerification(bool verification)
        {
            m_bVerification = verification;
        }

        public void SetAutoChipDetection(bool state)
        {
            m_bAutoChipDetection = state;
        }

        /// <summary>
        /// Stores the protocol and also passes it on to pp right away. The code returned is dropped
        /// and only its error text is kept. SetProtocolClock, SetProtocolConnector and SetAutoReset
        /// work the same way.
        /// </summary>
        public void SetProtocol(enumInterfaces protocol)
        {
            m_eProtocol = protocol;
            pp.SetProtocol(protocol, out m_sLastError);
        }

        public void SetProtocolClock(enumFrequencies clock)
        {
            m_eClock = clock;
            pp.SetProtocolClock(clock, out m_sLastError);
        }

        public void SetProtocolConnector(int connector)
        {
            m_iConnector = connector;
            pp.SetProtocolConnector(m_iConnector, out m_sLastError);
        }

        public void SetStrict(int strict)
        {
            m_iStrict = strict;
        }

        public void SetAutoReset(int mode)
        {
            m_iAutoReset = mode;
            pp.SetAutoReset(mode, out m_sLastError);
        }

        /// <summary>
        /// Keeps the chain in m_jtagChain and sends a packed copy to pp. Each device's pair becomes
        /// one uint, with the first value in the upper 16 bits and the second in the lower 16 bits.
        /// For example, the pair {0x23, 0x4} used by UpdateJtagChain becomes 0x00230004.
        /// </summary>
        public void SetJtagChainConfig(int selectedDevice, ushort[][] IrDr)
        {
            m_jtagChain.selectedDevice = selectedDevice;
            m_jtagChain.IrDr = IrDr;
            // On a jagged array GetLength(0) is the outer length, so there is one packed entry per
            // device. Each inner array must have at least two elements, or the indexing in the
            // loop throws.
            int deviceCount = IrDr.GetLength(0);
            uint[] packedIrDr = new uint[deviceCount];
            for (int i = 0; i < deviceCount; i++)
            {
                packedIrDr[i] = (((uint)IrDr[i][0]) << 16) + IrDr[i][1];
            }
            // The index is narrowed to a byte, so values above 255 wrap, and values outside the
            // chain are passed on without being checked.
            pp.PSoC3_SetJtagChainConfig((byte)selectedDevice, packedIrDr, out m_sLastError);
        }

        /// <summary>
        /// Any non-negative code counts as success, as with a COM HRESULT. S_OK and E_FAIL fall on
        /// either side of this test.
        /// </summary>
        bool SUCCEEDED(long hr)
        {
            return (hr >= 0);
        }

        /// <summary>
        /// Builds the text logged when an operation ends in its generic catch: the prefix followed
        /// by m_sLastError, or a general hint when that text is empty. A null m_sLastError is not
        /// equal to the empty literal, and joining null adds nothing, so only the prefix remains.
        /// </summary>
        private String FormatErrorMsg()
        {
            String msgError;
            msgError = "FAILED! ";
            try
            {
                String msgAppend;
                msgAppend = GetLastError();
                if( "" == msgAppend )
                {
                    msgAppend = "Please check target device, device connection and parameter setting";
                }
                msgError = msgError + msgAppend;
            }
            catch
            {
                // This catch only guards the text building above. If anything there throws, this
                // fixed wording replaces the detail.
                msgError = msgError + "Operatation Aborted";
            }
            return msgError;
        }

        private String HighlightFailure(String msg)
        {
            return "===> " + msg;
        }

        /// <summary>
        /// Pads on the left with spaces up to totalPositions characters. Numbers that are already
        /// that long or longer come back unchanged. For example, 7 with 4 positions gives three
        /// spaces followed by 7.
        /// </summary>
        private String FormatNumber(int number, int totalPositions)
        {
            String sNumber = number.ToString();
            for( int nSpacesLeft = totalPositions - sNumber.Length; nSpacesLeft > 0; nSpacesLeft--)
            {
                sNumber = " " + sNumber;
            }
            return sNumber;
        }

        // SID text representation
        private string ConvertSidToStr(byte[] sID)
        {
            // Formats only the first four bytes as two-digit upper-case hex joined by single
            // spaces; for example, the bytes 0x01, 0xAB, 0x0C, 0x10 give "01 AB 0C 10". An array
            // shorter than four bytes throws. The shared-ID checks and the database searches
            // compare against this exact text.
            return sID[0].ToString("X2") + " " + sID[1].ToString("X2") + " " + sID[2].ToString("X2") + " " + sID[3].ToString("X2");
        }

        /// <summary>
        /// Acts only when the JTAG enumeration succeeds and reports exactly one device; it then
        /// sets up a one-device chain with device 0 selected. With any other count, or on failure,
        /// the chain last set by SetJtagChainConfig stays in place.
        /// </summary>
        private void UpdateJtagChain()
        {
            object devices;
            string error;
            int hr = pp.JTAG_EnumerateDevices(out devices, out error);
            if (SUCCEEDED(hr))
            {
                // devList is used right away, so a successful enumeration must return a string[].
                string[] devList = devices as string[];
                if (devList.Length == 1)
                {
                    SetJtagChainConfig(0, new ushort[][] { new ushort[] { 0x23, 0x4} });
                }
            }
        }

        // Common Device operations
        private int AcquireDevice()
        {
            // CheckProgrammerCompatibility also calls pp.SetChipType, so the chip type is set
            // before the acquire mode and the acquire call. A failure there returns its code
            // before anything touches the device.
            int result = CheckProgrammerCompatibility();
            if (!SUCCEEDED(result))
                return result;
           
            pp.SetAcquireMode(m_sAcquireMode, out m_sLastError);
            // Only IF_SWD uses the plain acquire call. Every other protocol, IF_MM_16 included,
            // uses the PSoC3 acquire call; JTAG refreshes the chain first.
            if (m_eProtocol == enumInterfaces.IF_SWD)
            {
                result = pp.Acquire(out m_sLastError); // Regular PSoC's
            }
            else 
            {
                if (m_eProtocol == enumInterfaces.IF_JTAG)
                {
                    UpdateJtagChain();
                }
                result = pp.PSoC3_Acquire(out m_sLastError);
            }
            if (!SUCCEEDED(result))
                return result;
            int power;
            // Reading the power is best effort. A failed read only skips the power event, and once
            // the acquire has worked the method returns S_OK whatever this call returns.
            result = pp.GetPower(out power, out m_sLastError);
            if (SUCCEEDED(result))
                UpdatePowerStatus(power);
            return S_OK;
        }

        /// <summary>
        /// Reads the chip ID and decides the flash size from it. A few IDs are shared by several
        /// devices, and for those the size is the one SetDevice stored, but only when the chosen
        /// device or family belongs to that group; otherwise the failure message names the group.
        /// Any other ID is looked up by scanning every family and device in the database. When the
        /// ID read itself fails, the pp code is returned unchanged and m_sLastError keeps that
        /// call's text.
        /// </summary>
        private int GetFlashSize_via_SiID(out int flashSize, out bool bPodFlashSizeTweek)
        {
            String deviceSiID;
            bool flashSizeFound = false;
            bool ambigiousFlashSize = false;
            // Only the CY8C25/26 group and the 22x45/21x45 group set this output to true.
            bPodFlashSizeTweek = false;
            flashSize = 0;

            String Msg = "Succeeded!";

            object outValue;
            int hr;
            // Uses the same protocol split as AcquireDevice: IF_SWD reads the silicon ID and
            // everything else reads the JTAG ID. Both are then turned into the same four-byte
            // text.
            if (m_eProtocol == enumInterfaces.IF_SWD)
            {
                hr = pp.GetSiliconId(out outValue, out m_sLastError); // Regular PSoC's
            }
            else
            {
               hr = pp.PSoC3_GetJtagID(out outValue, out m_sLastError);
            }
            if (!SUCCEEDED(hr))
            {
                Msg = "Can't read device silicon id";
            }
            else
            {
                byte[] sID = outValue as byte[];
                // This text is what the shared-ID checks and the database scan compare against.
                deviceSiID = ConvertSidToStr(sID);

                // redefine Flash size based on SiID silicon 'code' and user chosen device
                if (deviceSiID == "00 08 14 00")
                {
                    // Device names are matched by prefix, so any chosen name that starts with one
                    // of these strings qualifies. The size is then the flashSize stored by
                    // SetDevice, not a value read from the chip.
                    if (m_ActiveDevice.deviceName.StartsWith("CY8C25") || m_ActiveDevice.deviceName.StartsWith("CY8C26"))
                    {
                        flashSize = m_ActiveDevice.flashSize;
                        bPodFlashSizeTweek = true;
                        flashSizeFound = true;
                    }
                    else
                    {
                        ambigiousFlashSize = true;
                        Msg = "CY8C25/26xxx Pod found, set Device/Family to one of these devices to resolve FLASH size ambiquity";
                    }
                }
                else if ((sID[0] == 0x00 && sID[1] == 0xA6 && sID[3] == 0x52) ||
                    (sID[0] == 0x00 && sID[1] == 0xAB && sID[3] == 0x52))
                {
                    // The two ID forms above differ only in byte 1, and byte 2 is never compared,
                    // so any value in byte 2 matches.
                    if (m_ActiveDevice.deviceName.StartsWith("CY7C643") || m_ActiveDevice.deviceName.StartsWith("CY7C604"))
                    {
                        flashSize = m_ActiveDevice.flashSize;
                        flashSizeFound = true;
                    }
                    else
                    {
                        ambigiousFlashSize = true;
                        Msg = "CY8C643xx/CY7C604xx Pod found, set Device/Family to one of these devices to resolve FLASH size ambiquity";
                    }
                }
                else if ((sID[0] == 0x00 && sID[1] == 0x9A && sID[3] == 0x52) ||
                    (sID[0] == 0x00 && sID[1] == 0x9B && sID[3] == 0x52))
                {
                    // This group is matched on familyName, which SetDevice replaced with the
                    // database family name, rather than on the device name.
                    if (m_ActiveDevice.familyName == "20xx6x" || m_ActiveDevice.familyName == "20x96" || m_ActiveDevice.familyName == "20x36")
                    {
                        flashSize = m_ActiveDevice.flashSize;
                        flashSizeFound = true;
                    }
                    else
                    {
                        ambigiousFlashSize = true;
                        Msg = "CY8C20xx6 Pod found, set Device/Family to one of these devices to resolve FLASH size ambiquity";
                    }
                }
                else if (deviceSiID == "00 D0 11 54")
                {
                    // Like the CY8C25/26 group, this group also sets bPodFlashSizeTweek.
                    if (m_ActiveDevice.familyName == "22x45" || m_ActiveDevice.familyName == "21x45")
                    {
                        flashSize = m_ActiveDevice.flashSize;
                         bPodFlashSizeTweek = true;
                        flashSizeFound = true;
                   }
                    else
                    {
                        ambigiousFlashSize = true;
                        Msg = "CY8C22x45/21x45 Pod found, set Device/Family to one of these devices to resolve FLASH size ambiquity";
                    }
                }
                else if (deviceSiID == "00 43 11 30")
                {
                    // The group is recognised by the full four-byte text, while the chosen device
                    // is matched by any of three name prefixes.
                    if (m_ActiveDevice.deviceName.StartsWith("CY7C633") || m_ActiveDevice.deviceName.StartsWith("CY7C638") || m_ActiveDevice.deviceName.StartsWith("CY7C639"))
                    {
                        flashSize = m_ActiveDevice.flashSize;
                        flashSizeFound = true;
                    }
                    else
                    {
                        ambigiousFlashSize = true;
                        Msg = "CY7C638xx Pod found, set Device/Family to one of these devices to resolve FLASH size ambiquity";
                    }
                }
                else
                {
                    // check all known SiID's for device flash size
                    // Get list of families
                    object families;
                    // families is treated as a two-dimensional array with one column per family
                    // and the family name in row 0. The code returned by GetFamilyList is replaced
                    // by the first GetDeviceList result without being tested.
                    int result = pp.GetFamilyList(out families, out m_sLastError);
                    System.Array farray = (families as System.Array);
                    string[] familyName = new string[farray.GetLength(1)];
                    // The loop starts at the lower bound but both writes familyName[i] and stops
                    // at GetLength. It therefore expects the second dimension to start at 0; the
                    // device list below is read the same way.
                    for (int i = farray.GetLowerBound(1); i < farray.GetLength(1); i++)
                    {
                        familyName[i] = farray.GetValue(0, i).ToString();
                    }
                    // Scans families in order and then their devices in order, and stops at the
                    // first device whose ID list holds the chip's ID text. When several devices
                    // list the same ID, the size of the first one found wins.
                    for (int findex = familyName.GetLowerBound(0); findex <= familyName.GetUpperBound(0); findex++)
                    {
                        object devices;
                        result = pp.GetDeviceList(familyName[findex], out devices, out m_sLastError);
                        if (SUCCEEDED(result))
                        {
                            System.Array darray = (devices as System.Array);
                            string[] deviceName = new string[darray.GetLength(1)];
                            for (int i = darray.GetLowerBound(1); i < darray.GetLength(1); i++)
                            {
                                deviceName[i] = darray.GetValue(0, i).ToString();
                            }
                            for (int dindex = deviceName.GetLowerBound(0); dindex <= deviceName.GetUpperBound(0); dindex++)
                            {
                                string sFamilyName;
                                int familyCode, flashSizeDb, pins, acquireModes;
                                object sIDs;
                                // A device whose info lookup fails is skipped. Only successful
                                // lookups have their ID lists compared.
                                result = pp.GetDeviceInfo(deviceName[dindex], out sFamilyName, out familyCode, out pins, out flashSizeDb, out acquireModes, out sIDs, out m_sLastError);
                                if (SUCCEEDED(result))
                                {
                                    string[] deviceSiIDs = sIDs as String[];
                                    // see if this device's SiID matches one found matches
                                    for (int sindex = deviceSiIDs.GetLowerBound(0); sindex <= deviceSiIDs.GetUpperBound(0); sindex++)
                                    {
                                        // The comparison is an exact string match, so the database
                                        // entries must use the same upper-case spaced form that
                                        // ConvertSidToStr produces.
                                        if (deviceSiID == deviceSiIDs[sindex])
                                        {
                                            flashSize = flashSizeDb;
                                            flashSizeFound = true;
                                            break;
                                        }
                                    }
                                    // This break and the one after the device loop carry the match
                                    // out of the device loop and then out of the family loop.
                                    if (flashSizeFound == true)
                                        break;
                                }
                            }
                            if (flashSizeFound == true)
                                break;
                        }
                    }
                }

                // Reached both for a shared-ID group whose chosen device does not fit and for an
                // ID the scan did not find. Only the second case replaces Msg, so the group's own
                // hint is kept in the first.
                if (!flashSizeFound)
                {
                    if (ambigiousFlashSize == false)
                    {
                        Msg = "Device silicon ID \"";
                        Msg += deviceSiID;
                        Msg += "\" is not in database, check Programming Mode";
                    }
                    m_sLastError = Msg;
                    // Forces the output back to 0 and the result to E_FAIL even though the ID read
                    // itself succeeded.
                    flashSize = 0;
                    hr = E_FAIL;
                }
            }

            return hr;
        }

        /// <summary>
        /// Only family codes 0x00 and 0x04 are checked against capability bits in byte 3 (bits 0x01
        /// and 0x02). Other codes pass. A failed check returns E_FAIL with its message in
        /// m_sLastError, before SetChipType.
        /// </summary>
        private int CheckProgrammerCompatibility()
        {
            int result = S_OK;
            // Check programmer compatibility with the device
            object programmerCapabilities;
            // If the capabilities cannot be read, that code is returned before any chip type is
            // set.
            result = pp.GetProgrammerCapabilities(out programmerCapabilities, out m_sLastError);
            if (!SUCCEEDED(result))
                return result;
            // Byte 3 is read without a length check, so the capabilities must be at least four
            // bytes long.
            byte[] iPSCapab = programmerCapabilities as byte[];

            // Example: family code 0x04 with capability byte 3 equal to 0x01 gives 0x01 & 0x02 =
            // 0, so E_FAIL. With byte 3 equal to 0x03 the check passes, and so does code 0x00.
            if (m_ActiveDevice.familyCode == 0x00)
            {
                if ((iPSCapab[3] & 0x01) == 0x00)
                    result = E_FAIL;
            }
            else if (m_ActiveDevice.familyCode == 0x01)
            {
            }
            else if (m_ActiveDevice.familyCode == 0x02)
            {
            }
            else if (m_ActiveDevice.familyCode == 0x03)
            {
            }
            else if (m_ActiveDevice.familyCode == 0x04)
            {
                if ((iPSCapab[3] & 0x02) == 0x00)
                    result = E_FAIL;
            }
            // The failure message names the chosen device, and SetChipType is never called in this
            // case.
            if (!SUCCEEDED(result))
            {
                m_sLastError = "Selected device " + m_ActiveDevice.deviceName + " is not supported by this programmer";
                return result;
            }

            // Set Chip type
            result = pp.SetChipType(m_ActiveDevice.familyCode, out m_sLastError);
            // When the checks pass, the method returns the SetChipType code, so a failing
            // chip-type call also stops AcquireDevice.
            return result;
        }

        // If we have a place to log the results.
        private void AppendTextToLog(String actions, String results, bool showTime)
        {
            if( Event_AppendTextToLog != null )
            {
                Event_AppendTextToLog(actions, results, showTime);
            }
        }

        /// <summary>
        /// Hands the whole set of rows to the handler in one call. The print helpers build each row
        /// as a two-element array with an empty first column.
        /// </summary>
        private void AppendRangeToLog(string[][] rows)
        {
            if( Event_AppendRangeToLog != null)
            {
                Event_AppendRangeToLog(rows);
            }
        }

        // If we have a place to show progress.
        private void UpdateProgressBar(int Value, int Max)
        {
            if( Event_UpdateProgressBar != null )
            {
                Event_UpdateProgressBar(Value, Max);
            }
        }

        /// <summary>
        /// AcquireDevice calls this only after a successful power read.
        /// </summary>
        private void UpdatePowerStatus(int power)
        {
            if (Event_UpdatePowerStatus != null)
            {
                Event_UpdatePowerStatus(power);
            }
        }

        private void UpdateChipName(string familyName, string deviceName)
        {
            if (Event_UpdateChipName != null)
            {
                Event_UpdateChipName(familyName, deviceName);
            }
        }

        // Notify states of iGen programmer operation
        private void UpdateIGenProg(int code, String parameters)
        {
            if (Event_IGenProg != null)
            {
                Event_IGenProg(code, parameters);
            }
        }

        //////////------------ UPGRADE FIRMWARE ... ------------///////////
        public int UpgradeFirmware()
        {
            // Runs the upgrade as stages of pp.UpdateProgrammer1, where the first argument picks
            // the stage. Stage 0 returns the step count in total, stage 1 runs in the "Upgrading"
            // loop, stage 2 in the "Verifying" loop, and stage 3 closes the sequence. Any failing
            // step throws into the catch, which turns m_sLastError into the final log line.
            int result = E_FAIL;
            String actions;
            try
            {
                AppendTextToLog("", "Initializing...", false);
                int total;
                // total sets the length of both loops. A total of 0 runs neither loop and goes
                // straight to the closing stage.
                result = pp.UpdateProgrammer1(0, "", out total, out m_sLastError);
                if (!SUCCEEDED(result))
                    throw new System.Exception();

                AppendTextToLog("", "Upgrading...", false);
                int percentage;
                // Every call in this loop passes stage 1 with an empty string. The step count is
                // the only thing that varies between calls.
                for (int i = 0; i < total; i++)
                {
                    result = pp.UpdateProgrammer1(1, "", out percentage, out m_sLastError);
                    if (!SUCCEEDED(result))
                    {
                        // The closing call after a failure writes into this separate variable.
                        // That keeps the failing step's text in m_sLastError for FormatErrorMsg.
                        string errMsg;
                        // Try to end firmware upgrade process
                        pp.UpdateProgrammer1(3, "", out percentage, out errMsg);
                        throw new System.Exception();
                    }
                    // The bar shows i here, from 0 to total - 1. The verify loop reports i + 1, so
                    // the bar reaches total only at the end of verification.
                    UpdateProgressBar(i, total);
                }

                AppendTextToLog("", "Verifying...", false);
                // verify
                for (int i = 0; i < total; i++)
                {
                    result = pp.UpdateProgrammer1(2, "", out percentage, out m_sLastError);
                    if (!SUCCEEDED(result))
                    {
                        string errMsg;
                        // Try to end firmware upgrade process
                        pp.UpdateProgrammer1(3, "", out percentage, out errMsg);
                        throw new System.Exception();
                    }
                    // Both loops draw on the same bar, so it runs from start to end twice: once
                    // while upgrading and once while verifying.
                    UpdateProgressBar(i + 1, total);
                }

                // The closing stage's code becomes the method's return value.
                result = pp.UpdateProgrammer1(3, "", out percentage, out m_sLastError);

                actions = "Succeeded";
            }
            catch
            {
                // Every failure path above throws without a message of its own, so the last pp
                // error text is what gets logged.
                actions = FormatErrorMsg();
                result = E_FAIL;
            }
            AppendTextToLog("", actions, false);
            return result;
        }

        ///////////////////// CHECK SUM ////// 
        public int CheckSum()
        {
            // result starts at E_FAIL, so IF_DETECT, IF_AUTOFLOW and any protocol without a branch
            // return E_FAIL without touching the device. The same holds for Read, Verify, Program,
            // EraseAll, EraseBlock and Patch.
            int result = E_FAIL;
            switch (m_eProtocol)
            {
            case enumInterfaces.IF_SWD:
                result = PSoC1_CheckSum();
                break;
            case enumInterfaces.IF_MM_16:     //  For PSoC3
                result = PSoC3_CheckSum();
                break;
            case enumInterfaces.IF_JTAG:        //  For PSoC3
                result = PSoC3_CheckSum();
                break;
            case enumInterfaces.IF_DETECT:      //  Auto-detect. For PSoC3 & Standalone Store
                result = E_FAIL;
                break;
            case enumInterfaces.IF_AUTOFLOW:        //  E-Target
                break; 
            }
            return result;
        }
               
        ///////////////////// READ ////////
        public int Read()
        {
            // IF_MM_16 and IF_JTAG share the same PSoC3 reader. Only IF_SWD reaches PSoC1_Read.
            int result = E_FAIL;

            switch (m_eProtocol)
            {
            case enumInterfaces.IF_SWD:
                result = PSoC1_Read();
                break;
            case enumInterfaces.IF_MM_16:     //  For PSoC3
                result = PSoC3_Read();
                break;
            case enumInterfaces.IF_JTAG:        //  For PSoC3
                result = PSoC3_Read();
                break;
            case enumInterfaces.IF_DETECT:      //  Auto-detect. For PSoC3 & Standalone Store
                result = E_FAIL;
                break;
            case enumInterfaces.IF_AUTOFLOW:        //  E-Target
                break; 
            }
            return result;
        }
    
        /// <summary>
        /// Each protection byte holds four blocks at two bits each, with the lowest bits first, and
        /// any nonzero pair counts as protected. Example: block 6 reads byte 1 shifted right by 4
        /// and is protected unless bits 4 and 5 of that byte are both 0. A block index at or beyond
        /// four times the array length throws.
        /// </summary>
        private bool IsBlockProtected(byte[] protectionData, int blockIndex)
        {
            const int PROTECTION_MASK = 0x3;
            int byteNumber = blockIndex / 4;
            int bitNumbers = blockIndex % 4;
            int accessControl = protectionData[byteNumber] >> (bitNumbers*2);
            return ((accessControl & PROTECTION_MASK) == 0) ? false : true;
        }

        ///////////////////// VERIFY ////// 
        public int Verify()
        {
            // The PSoC1 and PSoC3 verify methods each load the hex file themselves. No earlier
            // call is needed beyond SetHexFile.
            int result = E_FAIL;

            switch (m_eProtocol)
            {
            case enumInterfaces.IF_SWD:
                result = PSoC1_Verify();
                break;
            case enumInterfaces.IF_MM_16:     //  For PSoC3
                result = PSoC3_Verify();
                break;
            case enumInterfaces.IF_JTAG:        //  For PSoC3
                result = PSoC3_Verify();
                break;
            case enumInterfaces.IF_DETECT:      //  Auto-detect. For PSoC3 & Standalone Store
                result = E_FAIL;
                break;
            case enumInterfaces.IF_AUTOFLOW:        //  E-Target
                break; 
            }
            return result;
        }

        // Device SiID check and flash size check
        private int CheckSiliconID()
        {
            // Reads the chip ID, builds a readable description of it, and compares the ID's
            // four-byte text with the ID list GetDeviceInfo gives for the chosen device. A match
            // logs the description and returns the GetDeviceInfo code. A mismatch logs the other
            // devices carrying that ID, or a not-in-database line, then the mismatch hints, and
            // returns E_FAIL.
            int result = E_FAIL;

            // check device ID
            // Acquired
            object oSID;
            byte[] sID;
            string sAcquiredSiID;
            string sFamily;
            int familyCode, flashSize, pins, acquireModes;

            // On the IF_SWD branch the description is built from the ID fields. Every other
            // protocol simply shows the JTAG ID as four hex pairs.
            if (m_eProtocol == enumInterfaces.IF_SWD)
            {
                result = pp.GetSiliconId(out oSID, out m_sLastError); // Regular PSoC's
                if (!SUCCEEDED(result))
                    return result;
                sID = oSID as byte[];

                // Convert SiID into String
                // 1st gen silicon doesn't have revision ID implemented
                bool bSiliconRevIDImplemented = false;
                // When byte 3 is 0x00 the low nibble of byte 2 is used as the major revision; any
                // other value of byte 3 uses the high nibble.
                if( sID[3] == 0x00)
                    bSiliconRevIDImplemented = true;
                byte bMajorRev;
                if (bSiliconRevIDImplemented)
                    bMajorRev = (byte)(sID[2] & 0x0F);
                else
                    bMajorRev = (byte)((sID[2] & 0xF0) >> 4);
                // Turns the revision number into a character by adding 64. So 1 gives 'A', 2 gives
                // 'B', and 0 gives '@'; the largest nibble, 15, gives 'O'.
                char cMajorRev = (char)(64 + bMajorRev);

                // Bytes 0 and 1 form a 16-bit number. For example, 0x01 and 0x23 give 0x0123,
                // printed as 0123.
                int SiliconID = (sID[0] << 8) + sID[1];
                sAcquiredSiID = "Silicon: " + SiliconID.ToString("X4") + ", Family/Die: " + sID[3].ToString("X2") + ", Major Rev: " + cMajorRev;
            }
            else
            {
                result = pp.PSoC3_GetJtagID(out oSID, out m_sLastError);
                if (!SUCCEEDED(result))
                    return result;

                sID = oSID as byte[];

                sAcquiredSiID = "JtagID: " + ConvertSidToStr(sID);
            }

            // Selected
            object deviceSiIDs;
            // Only the ID list is used from this lookup. The other outputs are discarded locals,
            // so m_ActiveDevice stays as SetDevice left it.
            result = pp.GetDeviceInfo(m_ActiveDevice.deviceName, out sFamily,
                out familyCode, out pins, out flashSize, out acquireModes, out deviceSiIDs, out m_sLastError);
            if (!SUCCEEDED(result))
                return result;

            bool bMatchedDeviceID = false;
            string[] deviceID = deviceSiIDs as string[];
            // Compares the raw four bytes in text form, not the description built above, so both
            // protocol branches are matched the same way.
            String sDeviceFamilyID = ConvertSidToStr(sID);
            for (int index = deviceID.GetLowerBound( 0 ); index <= deviceID.GetUpperBound( 0 );index++)
            {
                if (deviceID[index] == sDeviceFamilyID)
                {
                    bMatchedDeviceID = true;
                    break;
                }
            }
            // On a match, result still holds the successful GetDeviceInfo code, and that code is
            // what the method returns.
            if (bMatchedDeviceID)
            {
                AppendTextToLog("", sAcquiredSiID, false);
            }
            else
            {
                // Try to match other device families
                Object oDeviceList;
                // Each returned device name is appended to the log first, followed by the heading
                // line.
                result = pp.GetDeviceMatchedList(sID, out oDeviceList, out m_sLastError);
                if (SUCCEEDED(result))
                {
                    String[] deviceList = oDeviceList as String[];
                    // The loop runs from the lower bound up to the length, so it expects the
                    // returned array to start at 0.
                    for (int index = deviceList.GetLowerBound(0); index < deviceList.GetLength(0); index++)
                    {
                        AppendTextToLog("", deviceList[index], false);
                    }
                    AppendTextToLog("", "Matching Devices: ", false);
                }
                else
                {
                    AppendTextToLog("", "Is not in database", false);
                }
                    


                String sMsgFmt = "Acquired Device \"";
                sMsgFmt += sAcquiredSiID + "\" does not match chosen Device";
                AppendTextToLog("", sMsgFmt, false);
                sMsgFmt = "Check Device/Family Setting or Programming Mode";
                AppendTextToLog("", sMsgFmt, false);
                // Replaces any success code from GetDeviceMatchedList, so a mismatch always ends
                // in failure.
                result = E_FAIL;
            }

            return result;
        }

        // Find device's family and device selection to program silicon
        private int AutoChipDetection(out String familyDetected, out String deviceDetected, out int flashSize)
        {
            // Reads the chip ID, gets the devices that match it, and walks that list. It keeps the
            // device with the largest flash seen so far, but stops at once when it reaches the
            // currently chosen device, so a matching choice wins. Example: A at 16K, B at 32K and
            // C at 8K with C chosen: after A and B the pick is B, then C replaces it and the loop
            // stops. An empty list returns success with empty names and size 0.
            object oSID;
            int result = E_FAIL;
            string sFamily;
            int familyCode, deviceFlashSize;
            int pins, acquireModes;

            flashSize = 0;
            familyDetected = "";
            deviceDetected = "";
            // Uses the same protocol split as the other ID readers. Whichever ID is read here is
            // passed unchanged to GetDeviceMatchedList.
            if (m_eProtocol == enumInterfaces.IF_SWD)
            {
                result = pp.GetSiliconId(out oSID, out m_sLastError); // Regular PSoC's
            }
            else
            {
                result = pp.PSoC3_GetJtagID(out oSID, out m_sLastError);
            }
            if (!SUCCEEDED(result))
                return result;
            byte[] sID = oSID as byte[];

            object oDeviceList;
            // If no device matches, the raw ID is logged in text form and that call's failing code
            // is returned, with the outputs still empty.
            result = pp.GetDeviceMatchedList(sID, out oDeviceList, out m_sLastError);
            if (!SUCCEEDED(result))
            {
                AppendTextToLog("", "Detected SiliconID: \"" + ConvertSidToStr(sID) + "\" is not in database", false);
                return result;
            }

            // find device and device id with biggest flash size
            String[] deviceList = oDeviceList as String[];
            // deviceList is cast without a null check, so a successful match must return a
            // string[].
            for (int deviceIndex = deviceList.GetLowerBound(0); deviceIndex <= deviceList.GetUpperBound(0); deviceIndex++)
            {
                object oDeviceInfo;
                result = pp.GetDeviceInfo(deviceList[deviceIndex], out sFamily,
    out familyCode, out pins, out deviceFlashSize, out acquireModes, out oDeviceInfo, out m_sLastError);
                // One failed info lookup ends the whole detection with that code. The outputs keep
                // whatever device had been picked before that point.
                if (!SUCCEEDED(result))
                    return result;

                // The comparison is strictly greater, so when two devices have equal sizes the one
                // listed first stays picked.
                if (deviceFlashSize > flashSize)
                {
                    flashSize = deviceFlashSize;
                    deviceDetected = deviceList[deviceIndex];
                    familyDetected = sFamily;
                }

                // This check runs after the size check, so the chosen device replaces a larger
                // earlier pick. Its own size becomes flashSize even when it is smaller.
                if (deviceList[deviceIndex] == m_ActiveDevice.deviceName)
                {
                    flashSize = deviceFlashSize;
                    deviceDetected = deviceList[deviceIndex];
                    familyDetected = sFamily;
                    break;
                }
            }

            return result;
        }

        ///////////////////// PROGRAM ///////
        public int Program()
        {
            int result = E_FAIL;

            switch (m_eProtocol)
            {
            case enumInterfaces.IF_SWD:
                result = PSoC1_Program();
                break;
            case enumInterfaces.IF_MM_16:     //  For PSoC3
                result = PSoC3_Program();
                break;
            case enumInterfaces.IF_JTAG:        //  For PSoC3
                result = PSoC3_Program();
                break;
            case enumInterfaces.IF_DETECT:      //  Auto-detect. For PSoC3 & Standalone Store
                result = E_FAIL;
                break;
            case enumInterfaces.IF_AUTOFLOW:        //  E-Target
                break; 
            }
            return result;
        }


        //////////////////// ERASEALL ////////
        public int EraseAll()
        {
            int result = E_FAIL;

            switch (m_eProtocol)
            {
            case enumInterfaces.IF_SWD:
                result = PSoC1_EraseAll();
                break;
            case enumInterfaces.IF_MM_16:     //  For PSoC3
                result = PSoC3_EraseAll();
                break;
            case enumInterfaces.IF_JTAG:        //  For PSoC3
                result = PSoC3_EraseAll();
                break;
            case enumInterfaces.IF_DETECT:      //  Auto-detect. For PSoC3 & Standalone Store
                result = E_FAIL;
                break;
            case enumInterfaces.IF_AUTOFLOW:        //  E-Target
                break; 
            }
            return result;
        }

        //////////////////// ERASEBLOCK ////////
        public int EraseBlock(int BlockID, int BankID)
        {
            int result = E_FAIL;

            switch (m_eProtocol)
            {
            case enumInterfaces.IF_SWD:
                result = PSoC1_EraseBlock(BlockID, BankID);
                break;
            case enumInterfaces.IF_MM_16:     //  For PSoC3
                result = PSoC3_EraseRow(BlockID, BankID);
                break;
            case enumInterfaces.IF_JTAG:        //  For PSoC3
                result = PSoC3_EraseRow(BlockID, BankID);
                break;
            case enumInterfaces.IF_DETECT:      //  Auto-detect. For PSoC3 & Standalone Store
                result = E_FAIL;
                break;
            case enumInterfaces.IF_AUTOFLOW:        //  E-Target
                break; 
            }
            return result;
        }

        ////////////////////// PATCH ////////////////
        public int Patch()
        {
            int result = E_FAIL;

            switch (m_eProtocol)
            {
            case enumInterfaces.IF_SWD:
                result = PSoC1_Patch();
                break;
            case enumInterfaces.IF_MM_16:     //  For PSoC3
                result = PSoC3_Patch();
                break;
            case enumInterfaces.IF_JTAG:        //  For PSoC3
                result = PSoC3_Patch();
                break;
            case enumInterfaces.IF_DETECT:      //  Auto-detect. For PSoC3 & Standalone Store
                result = E_FAIL;
                break;
            case enumInterfaces.IF_AUTOFLOW:        //  E-Target
                break; 
            }
            return result;
        }

        //////////////////// GET DETECTED DEVICE ////////
        public int GetSocketChip(out String familyName, out String deviceName, out int flashSize)
        {
            // Acquires the device, detects it, and releases it. The finally calls the release
            // again on every path and ignores any exception from it, so a failed run still ends
            // with a release attempt.
            int result;

            try
            {
                result = AcquireDevice();
                if (!SUCCEEDED(result))
                    throw new System.Exception();

                // Acquiring first matters because AutoChipDetection reads the ID from the device
                // without acquiring it itself.
                result = AutoChipDetection(out familyName, out deviceName, out flashSize);
                if (!SUCCEEDED(result))
                    throw new System.Exception();

                if (m_eProtocol == enumInterfaces.IF_SWD)
                {
                    pp.ReleaseChip(out m_sLastError);
                }
                else
                {
                    pp.PSoC3_ReleaseChip(out m_sLastError);
                }
            }
            catch
            {
                // On any failure the outputs become fixed placeholder values rather than partly
                // detected results.
                familyName = "Not Detected";
                deviceName = "Not Detected";
                flashSize = 0;
                result = E_FAIL;
            }
            finally
            {
                try
                {
                    String msgError;
                    if (m_eProtocol == enumInterfaces.IF_SWD)
                        pp.ReleaseChip(out msgError);
                    else
                        pp.PSoC3_ReleaseChip(out msgError);
                }
                catch {}
            }
            return result;
        }
        //////////////////// GET DETECTED SILICON ID ////////
        public int GetSiliconId(out byte[] siliconID, out int RevisionID)
        {
            // Returns the raw ID bytes. RevisionID is filled only on the non-SWD path, from
            // GetPSoC3_RevisionID.
            siliconID = null;
            RevisionID = 0;
            int result;
            try
            {
                result = AcquireDevice();
                if (!SUCCEEDED(result))
                    throw new System.Exception();

                object oSID;
                if (m_eProtocol == enumInterfaces.IF_SWD)
                {
                    result = pp.GetSiliconId(out oSID, out m_sLastError);
                    // This return sits inside the try, so the finally still runs the release. The
                    // catch is skipped, so siliconID stays null.
                    if (!SUCCEEDED(result))
                        return result;
                    siliconID = oSID as byte[];
                    RevisionID = 0;
                }
                else
                {
                    result = pp.PSoC3_GetJtagID(out oSID, out m_sLastError);
                    if (!SUCCEEDED(result))
                        return result;
                    siliconID = oSID as byte[];
                    // The result of the revision call is ignored. On failure that call leaves
                    // RevisionID at 0.
                    GetPSoC3_RevisionID(out RevisionID);
                }
                // Release chip
                if (m_eProtocol == enumInterfaces.IF_SWD)
                {
                    pp.ReleaseChip(out m_sLastError);
                }
                else
                {
                    pp.PSoC3_ReleaseChip(out m_sLastError);
                }
            }
            catch
            {
                siliconID = null;
                RevisionID = 0;
                result = E_FAIL;
            }
            finally
            {
                try
                {
                    String msgError;
                    if (m_eProtocol == enumInterfaces.IF_SWD)
                        pp.ReleaseChip(out msgError);
                    else
                        pp.PSoC3_ReleaseChip(out msgError);
                }
                catch {}
            }
            return result;
        }

        //////////////////////// CLASSIC PSoC 1 OPERATIONS ///////////

        private bool IsKryptonFamily()
        {
            // Family code 5 is the family for which PSoC1_Program logs program-and-verify wording
            // and skips its separate verify pass.
            return ( m_ActiveDevice.familyCode == 0x5);
        }
        //////////// CHECK SUM /////
        private int PSoC1_CheckSum()
        {
            // Reads the device sum first, releases the chip, then loads the hex file and compares
            // the two sums. If the hex does not load, the device sum is still logged as the last
            // line, and the method returns the failing ReadHexFile code.
            int result;
            String actions = "";
            try
            {
                result = AcquireDevice();
                if (!SUCCEEDED(result))
                    throw new System.Exception();

                // The Calibrate code is not checked. Every PSoC1_ operation calls it right after
                // acquiring.
                pp.Calibrate(0x01, out m_sLastError);
                int flashSize;
                bool bPodFlashSize;
                // The size appears only in the log line here, but a failed size lookup still stops
                // the checksum.
                result = GetFlashSize_via_SiID(out flashSize, out bPodFlashSize);
                if (!SUCCEEDED(result))
                    throw new System.Exception();
                AppendTextToLog("", "Attempt Checksum for " + flashSize + " bytes device", false);

                
                // Perform Checksum operation on device
                ushort sum;
                result = pp.checksum(0, out sum, out m_sLastError);
                if (!SUCCEEDED(result))
                    throw new System.Exception();
                // The stored sum is kept even if loading the hex file or comparing later fails.
                m_usChecksum = sum;

                // Release chip
                pp.ReleaseChip(out m_sLastError);

                // Sum HEX
                int flashSizeDummy;
                // Loading the hex comes after the device is released, so the comparison below
                // involves no device access.
                result = pp.ReadHexFile(m_sHexFile, out flashSizeDummy, out m_sLastError);
                if (SUCCEEDED(result))
                {
                    ushort sHex;
                    // The code returned by ReadHexChecksum is not checked, and sHex is whatever
                    // that call wrote.
                    pp.ReadHexChecksum(out sHex, out m_sLastError);
                    // compare
                    actions = "Checksum of HEX File is 0x" + sHex.ToString("X04");
                    AppendTextToLog("", actions, false);
                    actions = "Checksum of PSoC Flash is 0x" + sum.ToString("X04");
                    AppendTextToLog("", actions, false);

                    // A mismatch sets result to E_FAIL, but the log still shows the mismatch line
                    // rather than a FAILED message.
                    if (sum == sHex)
                    {
                        actions = "Matches HEX file";
                    }
                    else
                    {
                        actions = "Mismatches with HEX file";
                        result = E_FAIL;
                    }
                }
                else
                {
                    actions = "Hex file not loaded!";
                    AppendTextToLog("", actions, false);
                    actions = "Checksum of PSoC Flash is 0x" + sum.ToString("X04");
                }
            }
            catch
            {
                actions = FormatErrorMsg();
                result = E_FAIL;
            }
            finally
            {
                try
                {
                    String msgError;
                    pp.ReleaseChip(out msgError);
                }
                catch {}
            }
            AppendTextToLog("", actions, false);
            return result;
        }


        /// <summary>
        /// Collects protection bytes bank by bank into one buffer of rowNumber * banksNumber / 4
        /// bytes, which is two bits per block. It returns as soon as the buffer is full, even in
        /// the middle of a bank. Example: 2 banks of 64 rows give 32 bytes; if each bank call
        /// returns 32 bytes, the first bank fills the buffer and the second is never read.
        /// </summary>
        private int ReadProtection(out byte[] protData)
        {
            int result = E_FAIL;

            // Get first array protection
            int blockSize, rowNumber, banksNumber;
            // The code from GetFlashCharacteristics is not checked, and the sizes it writes are
            // used as they are.
            pp.GetFlashCharacteristics(out blockSize, out banksNumber, out rowNumber, out m_sLastError);
            int protectionSize = rowNumber * banksNumber / 4;
            int protIndex = 0;
            protData = new byte[protectionSize];
            for (int bankID = 0; bankID < banksNumber; bankID++)
            {
                object oProt;
                int sscResult;
                // A failed bank read returns its code, leaving the buffer partly filled.
                result = pp.ReadProtection(bankID, out oProt, out sscResult, out m_sLastError);
                if (!SUCCEEDED(result))
                    return result;

                byte[] bankProtection = oProt as byte[];
                // Bytes are appended at the running protIndex, so the banks follow one another in
                // the buffer in bank order.
                for (int index = bankProtection.GetLowerBound(0); index <= bankProtection.GetUpperBound(0); index++)
                {
                    protData[protIndex++] = bankProtection[index];
                    if( protIndex >= protectionSize )
                    {
                        return result; // result might be not good
                    }
                }
            }
            return result;
        }

        /// <summary>
        /// Reads whole blocks bank by bank into m_baFlashImage until flashSize / blockSize blocks
        /// have been copied. Each block is appended at the running hexIndex, so the image runs on
        /// without gaps across banks.
        /// </summary>
        private int ReadFlashImage(int flashSize)
        {
            int result = E_FAIL;

            int blockSize, rowNumber, banksNumber;
            pp.GetFlashCharacteristics(out blockSize, out banksNumber, out rowNumber, out m_sLastError);
            // This is integer division, so when flashSize is not a multiple of blockSize the
            // trailing part-block is not counted.
            int flashProgress = flashSize / blockSize;
            int blockCounter = 0;
            int hexIndex = 0;
            bool flashSizeCompleted = false;
            // The buffer is exactly flashSize bytes, so every block returned must be blockSize
            // bytes long for the copy to stay in range.
            m_baFlashImage = new byte[flashSize];

            for (int bankID = 0; bankID < banksNumber; bankID++)
            {
                // SetBank's code is not checked. ReadBlock then takes the row number within the
                // bank just selected.
                pp.SetBank(bankID, out m_sLastError);
                for (int rowID = 0; rowID < rowNumber; rowID++)
                {
                    object oBlock;
                    int sscResult;
                    result = pp.ReadBlock(rowID, out oBlock, out sscResult, out m_sLastError);
                    if (!SUCCEEDED(result))
                        return result;

                    byte[] blockBuf = oBlock as byte[];
                    // get block image
                    for (int index = blockBuf.GetLowerBound(0); index <= blockBuf.GetUpperBound(0); index++)
                    {
                        // get row image
                        m_baFlashImage[hexIndex] = blockBuf[index];
                        hexIndex++;
                    }

                    blockCounter++;
                    UpdateProgressBar(blockCounter, flashProgress);

                    // Stops after the counted blocks, so banks and rows beyond flashSize are never
                    // read.
                    if (blockCounter >= flashProgress)
                    {
                        flashSizeCompleted = true;
                        break;
                    }
                }
                if (flashSizeCompleted)
                    break;
            }
            return result;
        }

        /// <summary>
        /// On success it returns from inside the try after releasing and printing. The finally
        /// still releases again, and no closing status line is logged. Only failures reach the
        /// final log call, with the FAILED message.
        /// </summary>
        private int PSoC1_Read()
        {
            int result = E_FAIL;
            String actions = "";
            try
            {
                result = AcquireDevice();
                if (!SUCCEEDED(result))
                    throw new System.Exception();

                pp.Calibrate(0x01, out m_sLastError);
                int flashSize;
                bool bPodFlashSize;
                result = GetFlashSize_via_SiID(out flashSize, out bPodFlashSize);
                if (!SUCCEEDED(result))
                    throw new System.Exception();
                AppendTextToLog("", "Reading " + flashSize + " bytes of FLASH", false);
               
                result = ReadFlashImage(flashSize);
                if (!SUCCEEDED(result))
                    throw new System.Exception();

                result = ReadProtection(out m_baFlashProtection);
                if (!SUCCEEDED(result))
                    throw new System.Exception();

                // Release chip
                pp.ReleaseChip(out m_sLastError);

                // This must come after ReadFlashImage and ReadProtection, because it prints the
                // two buffers they fill.
                PrintReadFlash();

                return result;
            }
            catch
            {
                actions = FormatErrorMsg();
                result = E_FAIL;
            }
            finally
            {
                try
                {
                    String msgError;
                    pp.ReleaseChip(out msgError);
                }
                catch {}
            }
            AppendTextToLog("", actions, false);
            return result;
        }

        private void PrintProtectionInBuffer(byte[] protectionImage, int BlockSize, out string[][] rows)
        {
            string sAddressProt;
            // This is integer division, so trailing bytes beyond a multiple of four are not
            // printed; a 6-byte buffer prints one line.
            int protRowsNumber = protectionImage.GetLength(0)/4;
            rows = new string[protRowsNumber][];
            for (int protRow = 0; protRow < protRowsNumber; protRow++)
            {
                int protRowIndex = protRow * 4;
                sAddressProt = ((protRowIndex * (4*BlockSize)).ToString("x4") + ":");
                for (int protByte = 0; protByte < 4; protByte++)
                {
                    int protValue = protectionImage[protRowIndex + protByte];
                    // protValue shifts two bits after each block, so the low pair is printed
                    // first, matching the order IsBlockProtected uses.
                    for (int shiftIndex = 0; shiftIndex < 4; shiftIndex++, protValue >>= 2)
                    {
                        int protCode = protValue & 0x03;
                        char protMark;
                        switch (protCode)
                        {
                        case 0x00:    protMark = 'U'; break;
                        case 0x01:    protMark = 'F'; break;
                        case 0x02:    protMark = 'R'; break;
                        case 0x03:    protMark = 'W'; break;
                        default:    protMark = '?'; break;
                        }

                        sAddressProt = (sAddressProt + " " + protMark);
                    }
                }
                rows[protRow] = new string[] { "", sAddressProt };
            }
        }

        /// <summary>
        /// Prints 16 bytes per line with a four-digit hex address. Lines that fall in a protected
        /// block show xx instead of data.
        /// </summary>
        private void PrintFlashInBuffer(byte[] flashImage, byte[] protectionData, int BlockSize, out string[][] rows)
        {
            string sAddress;
            int rowsNumber;
            bool bProtected = false;
            // Bytes after the last full group of 16 are not printed.
            rowsNumber = flashImage.GetLength(0) / 16;
            rows = new string[rowsNumber][];
            for (int rowIndex = 0; rowIndex < rowsNumber; rowIndex++)
            {
                int startIndex = 16 * rowIndex;
                sAddress = (startIndex.ToString("x4") + ":");
                // The block is worked out from the line's first byte only. Example with BlockSize
                // 64: the line at offset 0x50 falls in block 80 / 64 = 1.
                int blockIndex = startIndex / BlockSize;
                bProtected = IsBlockProtected(protectionData, blockIndex);

                for (int byteIndex = 0; byteIndex < 16; byteIndex++)
                {
                    if (bProtected)
                    {
                        sAddress += (" xx");
                    }
                    else
                    {
                        int value = flashImage[startIndex + byteIndex];
                        sAddress += (" " + value.ToString("x2"));
                    }
                }
                rows[rowIndex] = new string[] { "", sAddress };
            }
        }

        /// <summary>
        /// Asks pp for blockSize again rather than keeping it from ReadFlashImage. Then it appends
        /// the protection map, a heading between blank lines, and the flash dump.
        /// </summary>
        private void PrintReadFlash()
        {
            /////// Get protection bytes from buffer!
            int rowNumber, bankNumber, blockSize;
            pp.GetFlashCharacteristics(out blockSize, out bankNumber, out rowNumber, out m_sLastError);
            string[][] rows;
            PrintProtectionInBuffer(m_baFlashProtection, blockSize, out rows);
            AppendRangeToLog(rows);
            AppendTextToLog("", "", false);
            AppendTextToLog("", "       --- Flash Security Data ---", false);
            AppendTextToLog("", "", false);

            PrintFlashInBuffer(m_baFlashImage, m_baFlashProtection, blockSize, out rows);
            AppendRangeToLog(rows);
        }

        /// <summary>
        /// Reads the protection map again, then checks each of flashSize / blockSize blocks in
        /// order. Protected blocks are only counted; the rest go to pp.VerifyBlockFromHex with the
        /// global block index. The device must already be acquired and the hex loaded, as
        /// PSoC1_Verify and PSoC1_Program arrange. firstFailedBlock stays -1 when nothing fails.
        /// </summary>
        int VerifyInternal(out int protectedBlocks, out int verifiedBlocks, out  int failedBlocks, out int firstFailedBlock)
        {
            protectedBlocks = 0;
            verifiedBlocks = 0;
            failedBlocks = 0;
            firstFailedBlock = -1;
            int result;

            int flashSize;
            bool bPodFlashSize;
            // A failed size lookup returns its code, but a failed protection read below throws, so
            // callers have to call this inside a try.
            result = GetFlashSize_via_SiID(out flashSize, out bPodFlashSize);
            if (!SUCCEEDED(result))
                return result;

            // Get first array protection
            result = ReadProtection(out m_baFlashProtection);
            if (!SUCCEEDED(result))
                throw new System.Exception();

            int blockSize, rowNumber, banksNumber;
            pp.GetFlashCharacteristics(out blockSize, out banksNumber, out rowNumber, out m_sLastError);

            // Integer division sets the number of blocks checked. Any part-block at the end of
            // flashSize is not verified.
            int totalBlocks = flashSize / blockSize;
            // In PSoC1 device, each bank has 64 blocks ( or 128 blocks), and shorter
            // last bank has about 4 Kbyte SROM block
            bool bNoErrors = true;

            // Unlike ProgramOnly and PatchInternal, this loop never calls SetBank. The global
            // blockID goes straight to the verify call.
            for (int blockID = 0; blockID < totalBlocks; blockID++)
            {
                if (IsBlockProtected(m_baFlashProtection, blockID))
                {
                    UpdateProgressBar(blockID + 1, totalBlocks);
                    protectedBlocks++;
                }
                else
                {
                    int verified = 0;
                    // A failed call ends the pass with its code, and the counts so far are not
                    // turned into verifiedBlocks.
                    result = pp.VerifyBlockFromHex(blockID, out verified, out m_sLastError);
                    if (!SUCCEEDED(result))
                        return result;

                    // Update statistics
                    if (verified == 0)
                    {
                        // bNoErrors makes sure only the first failure's index is recorded.
                        if (bNoErrors)
                        {
                            firstFailedBlock = blockID;
                        }
                        bNoErrors = false;
                        failedBlocks++;
                    }

                    UpdateProgressBar(blockID + 1, totalBlocks);
                }
            }

            // verifiedBlocks is worked out, not counted. Example: 128 blocks with 8 protected and
            // 2 failed gives 118.
            verifiedBlocks = totalBlocks - protectedBlocks - failedBlocks;

            return result;
        }

        /// <summary>
        /// Loads the hex, acquires the device, and refuses to go on when the hex size and the
        /// device flash size differ. After the block pass, the protection check decides success
        /// together with the failed-block count.
        /// </summary>
        private int PSoC1_Verify()
        {
            int result = E_FAIL;
            string actions = "";
            try
            {
                // read the .hex file
                int hexFileSize;
                // The hex has to be loaded before VerifyInternal, because the per-block verify
                // compares against the loaded hex data.
                result = pp.ReadHexFile(m_sHexFile, out hexFileSize, out m_sLastError);
                if (!SUCCEEDED(result))
                    throw new System.Exception();

                result = AcquireDevice();
                if (!SUCCEEDED(result))
                    throw new System.Exception();

                pp.Calibrate(0x01, out m_sLastError);
                
                // Check flash size
                int flashSize;
                bool bPodFlashSizeTweek = false;
                result = GetFlashSize_via_SiID(out flashSize, out bPodFlashSizeTweek);
                if (!SUCCEEDED(result))
                    throw new System.Exception();

                // Exact equality is required, so a hex with fewer bytes than the flash fails here,
                // and the message gives both sizes.
                if (hexFileSize != flashSize)
                {
                    m_sLastError = "Mismatch of Hex File and Device's Flash. Hex File Size = "
                                + hexFileSize + ", Flash Size = " + flashSize;
                    throw new System.Exception();
                }

                AppendTextToLog("", "Verifying " + flashSize + " bytes of FLASH", false);

                int protectedBlocks, verifiedBlocks, failedBlocks, firstFailedBlock;
                result = VerifyInternal(out protectedBlocks, out verifiedBlocks, out failedBlocks, out firstFailedBlock);
                if (!SUCCEEDED(result))
                    throw new System.Exception();

                int totalChecked = verifiedBlocks + failedBlocks + protectedBlocks;

                // VerifyProtect's code replaces result, so the final status depends on it as well
                // as on failedBlocks.
                result = pp.VerifyProtect(out m_sLastError);
                // The chip is released before the report lines, and the finally calls the release
                // a second time.
                pp.ReleaseChip(out m_sLastError);

                AppendTextToLog("", " Total           : " + FormatNumber(totalChecked, 4), false);
                AppendTextToLog("", " ----------------------", false);
                AppendTextToLog("", " Protected Blocks: " + FormatNumber(protectedBlocks, 4), false);
                String sFailedStr = " Failed Blocks:    " + FormatNumber(failedBlocks, 4);

                if (failedBlocks > 0)
                    sFailedStr += ("     First Failed Block: " + firstFailedBlock);
                AppendTextToLog("", sFailedStr, false);
                AppendTextToLog("", " Verified  Blocks: " + FormatNumber(verifiedBlocks, 4), false);

                if (!SUCCEEDED(result))
                {
                    AppendTextToLog("", "Protection Area is not Verified", false);
                }
                // Success needs both zero failed blocks and a good protection check. Either one
                // failing gives the plain Failed line and E_FAIL.
                if (failedBlocks == 0 && SUCCEEDED(result))
                {
                    actions = "Succeeded";
                }
                else
                {
                    actions = "Failed";
                    result = E_FAIL;
                }
            }
            catch
            {
                actions = FormatErrorMsg();
                result = E_FAIL;
            }
            finally
            {
                try
                {
                    String msgError;
                    pp.ReleaseChip(out msgError);
                }
                catch {}
            }
            AppendTextToLog("", actions, false);
            return result;
        }

        /// <summary>
        /// Writes blocks with a running global block index while the bank selection advances, and
        /// stops after flashSize / blockSize blocks. The last bank can therefore be partly skipped.
        /// </summary>
        private int ProgramOnly(int flashSize)
        {
            int sscResult;
            int rowNumber, bankNumber, blockSize;
            int result = E_FAIL;
            // Outputs arrive as block size, bank count and rows per bank, in that order, in every
            // caller of GetFlashCharacteristics.
            pp.GetFlashCharacteristics(out blockSize, out bankNumber, out rowNumber, out m_sLastError);
            int blockID = 0;

            // progress is both the number of blocks to write and the maximum of the progress bar.
            int progress = flashSize / blockSize;
            // In PSoC1 device, each bank has 64 rows (or 128 rows),
            // last bank has about 4 Kbyte SROM row
            bool flashSizeCompleted = false;
            for (int bankID = 0; bankID < bankNumber; bankID++)
            {
                pp.SetBank(bankID, out m_sLastError);
                for (int block = 0; block < rowNumber; block++)
                {
                    // The global blockID selects the hex data, and the bank-local block is the
                    // target row. With 64 rows per bank, global block 70 goes to row 6 of bank 1.
                    result = pp.WriteBlockFromHex(blockID, block, out sscResult, out m_sLastError);
                    if (!SUCCEEDED(result))
                        return result;

                    blockID++;

                    UpdateProgressBar(blockID, progress);

                    // blockID has already been incremented, so the test stops once exactly
                    // progress blocks have been written.
                    if (blockID >= progress)
                    {
                        flashSizeCompleted = true;
                        break; // could be at the end cause last bank has 4 Kbyte SROM         
                    }
                }
                if (flashSizeCompleted)
                    break;
            }
            return result;
        }

        /// <summary>
        /// Loads the hex, acquires, detects or checks the device, requires equal hex and flash
        /// sizes, erases, writes, optionally verifies, protects, checks the protection, and
        /// compares device and hex sums. ApplicationException marks failures this method has
        /// already logged, and they end as Programming Terminated. Any other exception ends with
        /// the FAILED text from m_sLastError.
        /// </summary>
        private int PSoC1_Program()
        {
            int result = E_FAIL;
            string actions = "";
            try
            {
                // read the .hex file, could have regular data, Supervisory ROM which
                // following 64x256 user flash configuration
                int hexFileSize;
                // The hex size read here is compared with the device size further down, before
                // anything is erased.
                result = pp.ReadHexFile(m_sHexFile, out hexFileSize, out m_sLastError);
                if (!SUCCEEDED(result))
                    throw new System.Exception();

                // Acquire device
                result = AcquireDevice();
                if (!SUCCEEDED(result))
                    throw new System.Exception();

                pp.Calibrate(0x01, out m_sLastError);
                
                int flashSize;
                string familyName, deviceName;
                bool bPodFlashSize;
                // With detection on, the chip's own device replaces the chosen one through
                // SetFamily and SetDevice, and flashSize is the detected size instead of the
                // GetFlashSize_via_SiID result.
                if (m_bAutoChipDetection)
                {
                    result = AutoChipDetection(out familyName, out deviceName, out flashSize);
                    if (!SUCCEEDED(result))
                        throw new System.ApplicationException();
                    AppendTextToLog("", "Automatically Detected Device: " + deviceName, false);
                    SetFamily(familyName);
                    // SetDevice overwrites familyName with the database value, so the name passed
                    // to SetFamily just before lasts only until this line.
                    SetDevice(deviceName);
                    UpdateChipName(familyName, deviceName);
                }
                else
                {
                    // A mismatch is already logged by CheckSiliconID, so it throws
                    // ApplicationException and ends as Programming Terminated.
                    result = CheckSiliconID();
                    if (!SUCCEEDED(result))
                        throw new System.ApplicationException();

                    pp.Calibrate(0x01, out m_sLastError);

                    result = GetFlashSize_via_SiID(out flashSize, out bPodFlashSize);
                    if (!SUCCEEDED(result))
                        throw new System.Exception();
                }                

                // Sizes must match exactly, and the check comes before the erase, so a mismatch
                // leaves the flash untouched.
                if (hexFileSize != flashSize)
                {
                    AppendTextToLog("", "Device flash size does not match HEX file", false);
                    throw new System.ApplicationException();
                }

                // Erase
                result = pp.EraseAll(out m_sLastError);
                if (!SUCCEEDED(result))
                    throw new System.Exception();
                AppendTextToLog("", "Erase Succeeded", false);

                // familyCode here reflects any SetDevice call made by detection above.
                if (IsKryptonFamily())
                {
                    AppendTextToLog("", "Program & Verify Starting", false);
                }
                else
                {
                    AppendTextToLog("", "Programming Starting", false);
                }
                // ProgramOnly uses the flashSize settled above and writes from the hex that
                // ReadHexFile loaded.
                result = ProgramOnly(flashSize);
                if (!SUCCEEDED(result))
                    throw new System.Exception();

                if (IsKryptonFamily())
                {
                    AppendTextToLog("", "Program & Verify Succeeded", false);
                }
                else
                {
                    AppendTextToLog("", "Programming Succeeded", false);
                }

                // The Krypton family skips this pass even when verification is turned on.
                if (m_bVerification && !IsKryptonFamily())
                {
                    AppendTextToLog("", "Verify Starting", false);
                    int protectedBlocks, verifiedBlocks, failedBlocks, firstFailedBlock;
                    result = VerifyInternal(out protectedBlocks, out verifiedBlocks, out failedBlocks, out firstFailedBlock);
                    if (!SUCCEEDED(result))
                        throw new System.Exception();
                    
                    if (failedBlocks == 0)
                    {
                        AppendTextToLog("", "Verify Succeeded", false);
                    }
                    else
                    {
                        AppendTextToLog("", HighlightFailure("Verify Failed"), false);
                        // A verify failure ends as Programming Terminated rather than with the pp
                        // error text.
                        throw new System.ApplicationException();
                    }
                }

                AppendTextToLog("", "Doing Protect", false);
                // Protect device
                result = pp.ProtectAll(out m_sLastError);
                if (!SUCCEEDED(result))
                    throw new System.Exception();

                // Verify Protection
                result = pp.VerifyProtect(out m_sLastError);
                // A failed protection check logs its own line and ends as Programming Terminated,
                // while a failed ProtectAll call goes to FormatErrorMsg.
                if (!SUCCEEDED(result))
                {
                    AppendTextToLog("", HighlightFailure("Protect Failed"), false);
                    throw new System.ApplicationException();
                }

                AppendTextToLog("", "Doing Checksum", false);

                // Perform Checksum operation on device
                ushort sum;
                // The device sum is compared with the sum of the hex already loaded at the start
                // of this method.
                result = pp.checksum(0, out sum, out m_sLastError);
                if (!SUCCEEDED(result))
                    throw new System.Exception();

                // Calculate CheckSum of .hex file
                ushort hexCheckSum;
                result = pp.ReadHexChecksum(out hexCheckSum, out m_sLastError);
                if (!SUCCEEDED(result))
                    throw new System.Exception();

                // Only an exact match of the two sums lets the run release the chip and report
                // success.
                if (sum != hexCheckSum)
                {
                    AppendTextToLog("", HighlightFailure("Checksum Failed"), false);
                    throw new System.ApplicationException();
                }

                // Release chip
                pp.ReleaseChip(out m_sLastError);

                actions = "Programming Succeeded";
            }
            catch (ApplicationException)
            {
                actions = "Programming Terminated";
                result = E_FAIL;
            }
            catch (Exception)
            {
                actions = FormatErrorMsg();
                result = E_FAIL;
            }
            finally
            {
                try
                {
                    String msgError;
                    pp.ReleaseChip(out msgError);
                }
                catch {}
            }
            AppendTextToLog("", actions, false);
            return result;
        }

        /// <summary>
        /// flashType becomes true when byte 3 of the silicon ID is 0x00 or 0x10. It always uses the
        /// plain silicon-ID call, and both of its callers are PSoC1_ methods.
        /// </summary>
        private  int Is1stGenerationFlash(out bool flashType)
        {
            flashType = false;
            int result;
            object oSID;
            result = pp.GetSiliconId(out oSID, out m_sLastError);
            if (!SUCCEEDED(result))
                return result;
            byte[] sid = oSID as byte[];

            // Byte 3 is read without a length check, so the returned ID must be at least four
            // bytes.
            if(sid[3]==0x00 || sid[3]==0x10)  // 1st gen flash
            {
                flashType = true;
            }

            return result; 
        }

        //////// Erase all device based on family type
        private int PSoC1_EraseAll()
        {
            // Refuses devices that Is1stGenerationFlash flags, erases the rest, and accepts the
            // erase only when the device checksum then reads 0.
            int result = E_FAIL;
            string actions = "";
            try
            {
                result = AcquireDevice();
                if (!SUCCEEDED(result))
                    throw new System.Exception();
                pp.Calibrate(0x01, out m_sLastError);

                // Make sure device is 2nd generation or above
                bool bflashType;
                // The generation check comes before the erase, so a refused device is never
                // erased.
                result = Is1stGenerationFlash(out bflashType);
                if (!SUCCEEDED(result))
                    throw new System.Exception();
                if (bflashType)
                {
                    AppendTextToLog("", "Acquired device is not supported by EraseAll operation", false);
                    throw new System.ApplicationException();
                }
                // Erase
                result = pp.EraseAll( out m_sLastError );
                if (!SUCCEEDED(result))
                    throw new System.Exception();

                // Verify EraseAll
                // Perform Checksum operation on device
                ushort sum = 5;
                // The initial value of sum is replaced by the out argument before it is read.
                result = pp.checksum(0, out sum, out m_sLastError);
                if (!SUCCEEDED(result))
                    throw new System.Exception();

                // Any nonzero sum is logged in hex and ends as EraseAll Failed.
                if (sum != 0)
                {
                    AppendTextToLog("", "Checksum test is not 0x0000. It is 0x" + sum.ToString("X04"), false);
                    throw new System.ApplicationException();
                }

                // Release chip
                pp.ReleaseChip(out m_sLastError);
                
                actions = "EraseAll Succeeded";
            }
            catch (System.ApplicationException)
            {
                // Both the generation refusal and a nonzero sum reach this catch, and each has
                // already logged its own reason.
                actions = "EraseAll Failed";
                result = E_FAIL;
            }
            catch (System.Exception)
            {
                actions = FormatErrorMsg();
                result = E_FAIL;
            }
            finally
            {
                try
                {
                    String msgError;
                    pp.ReleaseChip(out msgError);
                }
                catch {}
            }
            AppendTextToLog("", actions, false);
            return result;
        }

        //////// Erase a row based on family type
        private int PSoC1_EraseBlock(int BlockID, int BankID)
        {
            // Erases one block of one bank and checks it. A nonzero value in empty is treated as
            // protection and ends the operation. Otherwise the block is read back and every byte
            // must be 0.
            int result = E_FAIL;
            string actions = "";

            try
            {
                // report running result
                AppendTextToLog("", "Erasing Block: BankID = " + BankID + ", BlockID = " + BlockID, false);

                // Acquire device
                result = AcquireDevice();
                if (!SUCCEEDED(result))
                    throw new System.Exception();

                pp.Calibrate(0x01, out m_sLastError);

                // Make sure device is 2nd generation or above
                bool bflashType;
                result = Is1stGenerationFlash(out bflashType);
                if (!SUCCEEDED(result))
                    throw new System.Exception();
                if (bflashType)
                {
                    AppendTextToLog("", "Acquired device is not supported by EraseBlock operation", false);
                    throw new System.ApplicationException();
                }
                // Check BlockID and BankID in range
                int blockSize, rowNumberInBank, bankNumber;
                // Uses the acquired chip's real bank and row counts rather than anything stored
                // for the chosen device.
                pp.GetFlashCharacteristics(out blockSize, out bankNumber, out rowNumberInBank, out m_sLastError);
                // Only the upper bounds are checked here. The messages report ranges as 0 to count
                // - 1.
                if (BankID >= bankNumber || BlockID >= rowNumberInBank)
                {
                    AppendTextToLog("", "  BlockID range: [0.." + (rowNumberInBank-1) + "]", false);
                    AppendTextToLog("", "  BankID  range: [0.." + (bankNumber-1) + "]", false);
                    AppendTextToLog("", " Flash Characteristics of Acquired device:", false);
                    if (BlockID >= rowNumberInBank)
                    {
                        AppendTextToLog("", " BlockID is out of range", false);
                    }
                    if (BankID >= bankNumber)
                    {
                        AppendTextToLog("", " BankID is out of range", false);
                    }
                    throw new System.ApplicationException();
                }

                // The starting value is overwritten by the out argument, and only the final value
                // is tested.
                int empty = 255;
                // Erase
                result = pp.EraseBlock1(BlockID, BankID, out empty, out m_sLastError);
                if (!SUCCEEDED(result))
                    throw new System.Exception();

                // On this branch m_sLastError is set to the protection message as well as being
                // logged.
                if (empty != 0)
                {
                    m_sLastError = "Block is Write Protected!";
                    AppendTextToLog("", " Block is not Erased. It is Write/Erase Protected", false);
                    AppendTextToLog("", " It must be in UNPROTECTED state to succeed", false);
                    throw new System.ApplicationException();
                }

                // Verify EraseBlock, any byte programmed is an error. Check whole block
                object oBlock;
                int sscResult;

                // ReadBlock1 takes the bank first and the block second, the opposite order to
                // EraseBlock1.
                result = pp.ReadBlock1(BankID, BlockID, out oBlock, out sscResult, out m_sLastError);
                if (!SUCCEEDED(result))
                    throw new System.Exception();

                byte[] blockBuf = oBlock as byte[];

                // Counts every nonzero byte in the block instead of stopping at the first one, so
                // the log line gives the full count.
                int errorCounter = 0;
                for (int index = blockBuf.GetLowerBound( 0 ); index <= blockBuf.GetUpperBound(0); index++)
                {
                    if (blockBuf[index] != 0)
                        errorCounter++;
                }

                if (errorCounter != 0)
                {
                    // The wording depends on the count: 3 gives "3 bytes are not 0x00", and 1
                    // gives "1 byte is not 0x00".
                    actions = " EraseBlock test is failed. " + errorCounter.ToString() + " byte";
                    if (errorCounter > 1)
                    {
                        actions += "s are not 0x00";
                    }
                    else
                    {
                        actions += " is not 0x00";
                    }
                    AppendTextToLog("", actions, false);
                    throw new System.ApplicationException();
                }

                // Release chip
                pp.ReleaseChip(out m_sLastError);

                actions = "EraseBlock Succeeded";
            }
            catch (System.ApplicationException)
            {
                actions = "EraseBlock Failed";
                result = E_FAIL;
            }
            catch (System.Exception)
            {
                actions = FormatErrorMsg();
                result = E_FAIL;
            }
            finally
            {
                try
                {
                    String msgError;
                    pp.ReleaseChip(out msgError);
                }
                catch {}
            }
            AppendTextToLog("", actions, false);

            return result;
        }

        /// <summary>
        /// Compares each unprotected block with the hex data at blockID * rowSize, and erases and
        /// rewrites only the blocks that differ. blockID runs across banks while block is the index
        /// within the current bank. Stops after flashSize / rowSize blocks.
        /// </summary>
        int PatchInternal(out int protectedBlocks, out int matchedBlocks, out int distinctBlocks)
        {
            protectedBlocks = 0;
            matchedBlocks = 0;
            distinctBlocks = 0;
            int result;

            int flashSize;
            bool bPodFlashSize;
            // A failed size lookup returns its code, while a failed protection read below throws,
            // so PSoC1_Patch must call this inside its try.
            result = GetFlashSize_via_SiID(out flashSize,out bPodFlashSize);
            if (!SUCCEEDED(result))
                return result;

            // Get first array protection
            result = ReadProtection(out m_baFlashProtection);
            if (!SUCCEEDED(result))
                throw new System.Exception();

            int rowSize;
            int blockNumber;
            int bank;
            // Outputs arrive as row size, bank count and rows per bank, into rowSize, bank and
            // blockNumber.
            pp.GetFlashCharacteristics(out rowSize, out bank, out blockNumber, out m_sLastError);

            // Integer division, so any part-row at the end of flashSize is not patched.
            int totalBlocks = flashSize / rowSize;
            // In PSoC1 device, each bank has 64 blocks ( or 128 blocks), and shorter
            // last bank has about 4 Kbyte SROM block
            int blockID = 0;
            bool flashSizeCompleted = false;
            for (int bankID = 0; bankID < bank; bankID++)
            {
                pp.SetBank(bankID, out m_sLastError);
                for (int block = 0; block < blockNumber; block++)
                {
                    // Protection is looked up by the global blockID, because ReadProtection lays
                    // the map out across all banks.
                    if (IsBlockProtected(m_baFlashProtection, blockID))
                    {
                        // block 0 in the first bank with flags FF has the protection area.
                        protectedBlocks++;
                    }
                    else
                    {
                        // Read the image of one flash row
                        object oBlock;
                        int sscResult;
                        result = pp.ReadBlock(block, out oBlock, out sscResult, out m_sLastError);
                        if (!SUCCEEDED(result))
                            return result;

                        // The device read uses the bank-local block after SetBank, while the hex
                        // read uses the global address blockID * rowSize. Example: with rowSize
                        // 64, global block 70 reads hex bytes 4480 to 4543.
                        byte[] blockBufFromDevice = oBlock as byte[];

                        // row image from device)
                        int startAddress = blockID * rowSize;
                        // read the corresponding hex row
                        result = pp.ReadHexData(startAddress, rowSize, out oBlock, out m_sLastError);
                        if (!SUCCEEDED(result))
                            return result;

                        // compare the two pieces verifying if they match
                        byte[] blockBufFromHex = oBlock as byte[];
                        bool bRowDiffers = false;
                        // Both buffers are indexed from their own lower bounds, and rowSize bytes
                        // are read from each.
                        int hexStart = blockBufFromHex.GetLowerBound( 0 );
                        int deviceStart = blockBufFromDevice.GetLowerBound( 0 );
                        // Stops at the first differing byte, so only the yes-or-no answer is kept,
                        // not the count of differences.
                        for (int byteIndex = 0; byteIndex < rowSize; byteIndex++)
                        {
                            byte Hb = blockBufFromHex[hexStart + byteIndex];
                            byte Db = blockBufFromDevice[deviceStart + byteIndex];
                            if (Hb != Db)
                            {
                                bRowDiffers = true;
                                break;
                            }
                        }

                        // if they don't match, reprogram that row
                        if (bRowDiffers)
                        {
                            // A row is counted as distinct before it is rewritten, so a row whose
                            // erase or write then fails is still counted.
                            distinctBlocks++;

                            // Erase and write address the bank-local block after SetBank. No
                            // read-back follows here; PSoC1_Patch compares the whole device
                            // checksum afterwards.
                            result = pp.EraseBlock(block, out sscResult, out m_sLastError);
                            if (!SUCCEEDED(result))
                                return result;

                            result = pp.WriteBlock(block, blockBufFromHex, out sscResult, out m_sLastError);
                            if (!SUCCEEDED(result))
                                return result;
                        }
                        else
                        {
                            matchedBlocks++;
                        }
                    }

                    // blockID also advances for protected blocks, which keeps it in step with the
                    // hex addresses.
                    blockID++;

                    UpdateProgressBar(blockID, totalBlocks);

                    if (blockID >= totalBlocks)
                    {
                        flashSizeCompleted = true;
                        break; // could be at the end cause last bank has 4 Kbyte SROM         
                    }
                }
                if (flashSizeCompleted)
                    break; 
            }
            return result;
        }


        ////////////////////////// PSoC1PATCH ///////////////////
        private int PSoC1_Patch()
        {
            // Runs the same hex load, acquire and size checks as PSoC1_Verify. It then rewrites
            // only the blocks that differ and confirms the result by comparing the device and hex
            // checksums.
            int result = E_FAIL;
            string actions = "";
            try
            {
                // read the .hex file, could have regular data, Supervisory ROM which
                // following 64x256 user flash configuration
                int hexFileSize;
                // The hex has to be loaded here because PatchInternal reads rows from it with
                // ReadHexData.
                result = pp.ReadHexFile(m_sHexFile, out hexFileSize, out m_sLastError);
                if (!SUCCEEDED(result))
                    throw new System.Exception();

                result = AcquireDevice();
                if (!SUCCEEDED(result))
                    throw new System.Exception();

                pp.Calibrate(0x01, out m_sLastError);	// Necessary command for PSoC1Prog (not clear for iE3)

                // Check flash size
                int flashSize;
                bool bPodFlashSize;
                result = GetFlashSize_via_SiID(out flashSize, out bPodFlashSize);
                if (!SUCCEEDED(result))
                    throw new System.Exception();

                // As in PSoC1_Verify, the sizes must match exactly before any block is touched.
                if (hexFileSize != flashSize)
                {
                    m_sLastError = "Mismatch of Hex File and Device's Flash. Hex File Size = "
                                + hexFileSize + ", Flash Size = " + flashSize;
                    throw new System.Exception();
                }

                AppendTextToLog("", "Patching Starting...", false);
                int protectedBlocks;
                int matchedBlocks;
                int distinctBlocks;
                result = PatchInternal(out protectedBlocks, out matchedBlocks, out distinctBlocks);
                if (!SUCCEEDED(result))
                    throw new System.Exception();

                AppendTextToLog("", "Patching Succeeded", false);

                // Every block up to the size limit lands in exactly one of the three counts, so
                // the total equals the number of blocks walked.
                int totalChecked = protectedBlocks + matchedBlocks + distinctBlocks;

                AppendTextToLog("", " Total           : " + FormatNumber(totalChecked, 4), false);
                AppendTextToLog("", " ----------------------", false);
                AppendTextToLog("", " Protected Blocks: " + FormatNumber(protectedBlocks, 4), false);
                AppendTextToLog("", " Distinct  Blocks: " + FormatNumber(distinctBlocks, 4), false);
                AppendTextToLog("", " Matched   Blocks: " + FormatNumber(matchedBlocks, 4), false);
                // End of Run Patch Operation
               
                AppendTextToLog("", "Doing Checksum", false);

                // Perform Checksum operation on device
                ushort sum;
                // This sum covers the whole device, so it also catches differences in blocks the
                // patch pass skipped as protected.
                result = pp.checksum(0, out sum, out m_sLastError);
                if (!SUCCEEDED(result))
                    throw new System.Exception();

                // Calculate CheckSum of .hex file
                ushort hexCheckSum;
                result = pp.ReadHexChecksum(out hexCheckSum, out m_sLastError);
                if (!SUCCEEDED(result))
                    throw new System.Exception();

                // A mismatch logs its own line and ends as Patch Failed.
                if (sum != hexCheckSum)
                {
                    AppendTextToLog("", "Checksum Failed", false);
                    throw new System.ApplicationException();
                }

                // Release chip
                pp.ReleaseChip(out m_sLastError);

                actions = "Patch Succeeded";
            }
            catch (System.ApplicationException)
            {
                actions = "Patch Failed";
                result = E_FAIL;
            }
            catch (System.Exception)
            {
                actions = FormatErrorMsg();
                result = E_FAIL;
            }
            finally
            {
                try
                {
                    String msgError;
                    pp.ReleaseChip(out msgError);
                }
                catch {}
            }
            AppendTextToLog("", actions, false);
            return result;
        }


        /////////////////// PSoC3 family ///////////////////////
        int GetGenerationByJtagID(byte[] JtagID)
        {
            // The low nibble of byte 0 becomes the high nibble of the result, and the high nibble
            // of byte 1 becomes the low nibble. For example, 0x2A and 0x5C give 0xA5. The result
            // always lies between 0 and 255.
            return ((JtagID[0] & 0x0F) << 4) | ((JtagID[1] & 0xF0) >> 4);
        }

        bool IsPSoC3ES3(byte[] jtagID)
        {
            // True only when the generation equals LEOPARD_ID and the high nibble of byte 0 is at
            // least 1. For example, 0x1E, 0x0F gives generation 0xE0 with nibble 1, so true; 0x0E,
            // 0x0F gives the same generation with nibble 0, so false.
            if ((GetGenerationByJtagID(jtagID) == LEOPARD_ID) && (((jtagID[0] & 0xF0) >> 4) >= 1)) 
                return true;
            return false;
        }

        /// <summary>
        /// Takes the revision and debug values from the extra hex block according to its length:
        /// offsets 0 and 1 for 2 bytes, offsets 6 and 7 for 12 bytes. Any other length, or no block
        /// at all, gives 0 for both. The code returned by the read is not checked.
        /// </summary>
        private void ReadHex_ExtraInfo(out int revID, out int debugEnable)
        {
            object hexExtra;
            pp.PSoC3_ReadHexExtra(out hexExtra, out m_sLastError);
            byte[] extraBytes = hexExtra as byte[];
            if (extraBytes == null)
            {
                revID = 0;
                debugEnable = 0;
            }
            else
            {
                if (extraBytes.Length == 2)
                {
                    revID = extraBytes[0];
                    debugEnable = extraBytes[1];
                }
                else if (extraBytes.Length == 12)
                {
                    revID = extraBytes[6];
                    debugEnable = extraBytes[7];
                }
                else
                {
                    revID = 0;
                    debugEnable = 0;
                }
            }
        }

        /// <summary>
        /// Reads the revision from a register whose address depends on the generation; the
        /// PANTHER_ID address is the LEOPARD_ID one plus 0x40000000. For PANTHER_ID only the low
        /// byte is kept. Any other generation leaves the value at 0 and returns the ID call's code.
        /// </summary>
        private int GetPSoC3_RevisionID(out int revIDfromChip )
        {
            int result = S_OK;
            revIDfromChip = 0;
            try
            {
                object oJTAG_ID;
                result = pp.PSoC3_GetJtagID(out oJTAG_ID, out m_sLastError);
                if (!SUCCEEDED(result))
                    return result; 
                // A null or short ID array throws inside GetGenerationByJtagID, and the catch
                // below turns that into revision 0.
                int gen = GetGenerationByJtagID(oJTAG_ID as byte[]);
                if (gen == LEOPARD_ID)   // Leopard
                {
                    result = pp.PSoC3_ReadIO(0x46EC, out revIDfromChip, out m_sLastError);
                }
                else if (gen == PANTHER_ID)     // Panther
                {
                    result = pp.PSoC3_ReadIO(0x400046EC, out revIDfromChip, out m_sLastError);
                    revIDfromChip = revIDfromChip & 0x00FF;
                }
            }
            catch
            {
                // On an exception the revision becomes 0 and result keeps its last value, so the
                // method can still report success.
                revIDfromChip = 0;
            }
            return result;
        }

        /// <summary>
        /// Returns S_OK whenever the checks could run and reports the verdict through the bool. The
        /// four JTAG ID bytes of hex and device must be equal, and the two revisions must match
        /// after 3 is mapped to 2 on both sides. A nonzero debug value only adds a warning. Only a
        /// failure to read either JTAG ID returns a failing code.
        /// </summary>
        private int CheckHexAndDeviceCompatibility(out bool result)
        {
            int hr;
            object retData;
            int revIDdev = 0;
            int revIDhex = 0;
            int debugEnable = 0;
            result = false;
            // With strict checking off, every hex is accepted without reading the device or the
            // hex IDs.
            if (m_iStrict == 0)
            {
                result = true;
                return S_OK;
            }

            // Check acquired device
            hr = pp.PSoC3_GetJtagID(out retData, out m_sLastError);
            if (!SUCCEEDED(hr))
                return hr;

            byte[] jtagIDdev;
            byte[] jtagIDhex;

            jtagIDdev = retData as byte[];

            // The hex's JTAG ID is read from the hex data pp already holds, so ReadHexFile must
            // have run before this check.
            hr = pp.PSoC3_ReadHexJtagID(out retData, out m_sLastError);
            if (!SUCCEEDED(hr))
                return hr;
            jtagIDhex = retData as byte[];

            result = true;
            // Exactly four bytes are compared, so both IDs must be at least that long.
            for (byte byteIndex = 0; byteIndex < 4; byteIndex++)
            {
                if (jtagIDhex[byteIndex] != jtagIDdev[byteIndex])
                {
                    result = false;
                    break;
                }
            }
            // On an ID mismatch the revision and debug checks are skipped, and the method still
            // returns S_OK.
            if (!result)
            {
                m_sLastError = "The hex file does not match with the acquired device, please check the device";
                AppendTextToLog("ERROR! -->", m_sLastError, false);
                return S_OK;
            }

            // Neither call's result is checked. If either fails, its revision stays at 0.
            ReadHex_ExtraInfo(out revIDhex, out debugEnable);
            GetPSoC3_RevisionID(out revIDdev );

            // Both sides get the same mapping, so a hex built for revision value 2 accepts a
            // device that reports 3, and the other way round.
            if (revIDdev == 0x03)
            {
                revIDdev = 0x02; // B4 <=> B
            }

            if (revIDhex == 0x03)
            {
                revIDhex = 0x02; // B4 <=> B
            }

            // Check hex&device revisions
            if (revIDhex != revIDdev)
            {
                // This hint is logged before the revision message built below.
                AppendTextToLog("", "Use PSoC Creator to generate a hex file for the proper device.", false);
                string[] rev;

                // Compose error message:
                int deviceGen = GetGenerationByJtagID(jtagIDdev);
                // This mask changes nothing, since GetGenerationByJtagID already returns a value
                // between 0 and 255.
                deviceGen &= 0xFF;
                if (deviceGen == LEOPARD_ID)
                {
                    // The label tables differ only in their first four entries.
                    rev = new string[] { "ES1", "ES2", "ES3", "ES4", "**", "*A", "*B", "*C" };
                }
                else
                {
                    rev = new string[] { "ES0", "ES1", "ES2", "ES3", "**", "*A", "*B", "*C" };
                }
                String sHexRev, sDevRev;
                // Revisions 0 to 7 index the label table, and larger values print as decimal
                // numbers. Example: on a LEOPARD_ID device, hex revision 5 and device revision 6
                // print as *A and *B.
                sHexRev = (revIDhex < 0x08) ? rev[revIDhex] : revIDhex.ToString();
                sDevRev = (revIDdev < 0x08) ? rev[revIDdev] : revIDdev.ToString();

                this.m_sLastError = "The hex file was built for silicon revision " + sHexRev + 
                    ", but the acquired device is revision " + sDevRev+".";
                AppendTextToLog("ERROR!--->", m_sLastError, false);
                // A revision mismatch still goes on to the debug check below and returns S_OK;
                // callers act on the bool.
                result = false;
            }

            // Check Debugger Enabled
            if (debugEnable > 0)
            {
                // This warning never changes the verdict.
                AppendTextToLog("WARNING!--->", "Debug mode enabled, this should be turned off from PSoC Creator " +
                    "before production.", false);
            }

            return S_OK;
        }

        // Get number of rows needs to be erased in flash
        private int GetTotalFlashRowsCount(int flashSize, out int totalRows)
        {
            // Walks the flash arrays only to find a row size. The rows summed in the loop are
            // replaced at the end by flashSize / rowSize, using the last array's row size.
            // Example: flashSize 65536 with 256-byte rows gives 256. A failed info call returns
            // early, and totalRows then holds the partial sum.
            totalRows = 0;
            int result;
            object oSonosArrays;
            result = pp.PSoC3_GetSonosArrays(enumSonosArrays.ARRAY_FLASH, out oSonosArrays, out m_sLastError);
            if (!SUCCEEDED(result))
                return result;
            System.Array sonosArrays = (oSonosArrays as System.Array);
            // This default is used only when the array list is empty.
            int rowSize = 256;
            // The arrays are read as a two-dimensional table with the array ID in row 0; the other
            // flash-array walks also read the array size from row 1.
            for (int findex = sonosArrays.GetLowerBound(1); findex <= sonosArrays.GetUpperBound(1); findex++)
            {
                int arrayID = (int)sonosArrays.GetValue(0, findex);
                int rows, eccPresence;
                result = pp.PSoC3_GetFlashArrayInfo(arrayID, out rowSize, out rows, out eccPresence, out m_sLastError);
                if (!SUCCEEDED(result))
                    return result;
                totalRows += rows;
            }
            totalRows = flashSize / rowSize;
            return S_OK;
        }

        /// <summary>
        /// Returns 1 only when the array has ECC and the ECC status call reports location 0. It
        /// returns 0 otherwise, and returns the status call's code if that call fails.
        /// </summary>
        int GetEccOption(int arrayID)
        {
            int result;
            int rowSize, rowsPerArray, eccPresence;
            result = pp.PSoC3_GetFlashArrayInfo(arrayID, out rowSize, out rowsPerArray, out eccPresence, out m_sLastError);

            int eccLocation;
            result = pp.PSoC3_GetEccStatus(out eccLocation, out m_sLastError);
            if (!SUCCEEDED(result))
                return result;

            int eccOption;
            // A nonzero eccLocation counts as ECC off even when the array has ECC, which matches
            // the bEccInFlow test in PSoC3_EraseRow.
            if (eccPresence == 0 || eccLocation != 0) // ECC is OFF
            {
                eccOption = 0;
            }
            else // ECC is IN-LINE
            {
                eccOption = 1;
            }
            return eccOption;
        }

        // Get flash checksum
        private int PSoC3_CheckSum_Internal(int flashSize, out uint cs)
        {
            // Adds up each flash array's sum, limiting each array's rows to what is left of
            // flashSize / rowSize rows. Example: with 300 rows and arrays of 256, the first array
            // is summed whole and the second only over 44 rows, then the loop stops. The total is
            // a uint that wraps on overflow, and callers mask it to 16 bits.
            int result = S_OK;
            cs = 0;
            object oSonosArrays;
            result = pp.PSoC3_GetSonosArrays(enumSonosArrays.ARRAY_FLASH, out oSonosArrays, out m_sLastError);
            if (!SUCCEEDED(result))
                return result;
            int totalRows;
            // The row count relies on every array sharing the row size GetTotalFlashRowsCount
            // found.
            GetTotalFlashRowsCount(flashSize, out totalRows);

            System.Array sonosArrays = (oSonosArrays as System.Array);
            for (int findex = sonosArrays.GetLowerBound(1); findex <= sonosArrays.GetUpperBound(1); findex++)
            {
                int arrayID = (int)sonosArrays.GetValue(0, findex);
                int arraySize = (int)sonosArrays.GetValue(1, findex);
                int rowSize, rowsPerArray, eccPresence;
                result = pp.PSoC3_GetFlashArrayInfo(arrayID, out rowSize, out rowsPerArray, out eccPresence, out m_sLastError);
                if (!SUCCEEDED(result))
                    return result;
                // Cuts the last array short so that rows beyond the requested size are never
                // included in the sum.
                if (totalRows - rowsPerArray < 0)
                {
                    rowsPerArray = totalRows;
                }
                uint sum = 0;
                // Each array is summed from row 0, so the rows covered are always the first ones
                // in each array.
                result = pp.PSoC3_CheckSum(arrayID, 0, rowsPerArray, out sum, out m_sLastError);
                if (!SUCCEEDED(result))
                    return result;
                // Sums are added in array order, and the loop ends as soon as no rows are left.
                cs += sum;
                totalRows -= rowsPerArray;
                if (totalRows <= 0)
                    break;
            }
            return result;
        }

        /// <summary>
        /// Follows the same steps as PSoC1_CheckSum without the Calibrate call. The device sum is
        /// masked to 16 bits before it is stored and compared.
        /// </summary>
        private int PSoC3_CheckSum()
        {
            int result = E_FAIL;
            string msgError = "";
            try
            {
                // Acquire device
                result = AcquireDevice();
                if (!SUCCEEDED(result))
                    throw new System.Exception();

                // Perform Checksum operation on device
                uint checkSum;
                ushort hexCheckSum;
                int flashSize = 0;
                bool bPodFlashSizeTweek;
                // The size lookup decides how many rows PSoC3_CheckSum_Internal adds up, so the
                // sum covers flashSize bytes.
                result = GetFlashSize_via_SiID(out flashSize, out bPodFlashSizeTweek);
                if (!SUCCEEDED(result))
                    throw new System.Exception();

                AppendTextToLog("", "Attempt Checksum for " + flashSize + " bytes device", false);

                result = PSoC3_CheckSum_Internal(flashSize, out checkSum);
                if (!SUCCEEDED(result))
                    throw new System.Exception();
                // Only the low 16 bits are kept, because the hex sum it is compared with is a
                // ushort.
                checkSum &= 0xFFFF;

                m_usChecksum = (ushort)(checkSum);

                // Release chip
                pp.PSoC3_ReleaseChip(out m_sLastError);

                // Sum HEX
                int flashSizeDummy;
                // The hex is loaded after the release, as on the PSoC1 path, so this comparison
                // needs no device access.
                result = pp.ReadHexFile(m_sHexFile, out flashSizeDummy, out m_sLastError);
                if (SUCCEEDED(result))
                {
                    pp.ReadHexChecksum(out hexCheckSum, out m_sLastError);
                    // compare
                    msgError = "Checksum of HEX File is 0x" + hexCheckSum.ToString("X04");
                    AppendTextToLog("", msgError, false);
                    msgError = "Checksum of PSoC Flash is 0x" + checkSum.ToString("X04");
                    AppendTextToLog("", msgError, false);

                    // A mismatch sets E_FAIL, but the last line logged is the mismatch text, not a
                    // FAILED message.
                    if (checkSum == hexCheckSum)
                    {
                        msgError = "Matches HEX file";
                    }
                    else
                    {
                        msgError = "Mismatches with HEX file";
                        result = E_FAIL;
                    }
                }
                else
                {
                    msgError = "Hex file not loaded!";
                    AppendTextToLog("", msgError, false);
                    msgError = "Checksum of PSoC Flash is 0x" + checkSum.ToString("X04");
                }
            }
            catch
            {
                msgError = FormatErrorMsg();
                result = E_FAIL;
            }
            finally
            {
                try
                {
                    String releaseError;
                    pp.PSoC3_ReleaseChip(out releaseError);
                }
                catch {}
            }
            AppendTextToLog("", msgError, false);
            return result;
        }

        /// <summary>
        /// Writes a fixed sequence of four registers chosen by the generation from the JTAG ID; any
        /// other generation gets no writes. The write codes are not checked, so only a failed ID
        /// read makes this return failure, and every caller ignores the return value anyway.
        /// </summary>
        private int Fix48PinPackage()
        {
            // Allow dl.model = 0b10 (if it is 48-pin package device)
            // Fix Panther Erratum 6
            object oJTAG_ID;
            // The JTAG ID is read here on every call rather than being kept from earlier.
            int result = pp.PSoC3_GetJtagID(out oJTAG_ID, out m_sLastError);
            if (!SUCCEEDED(result))
                return result; 
            byte[] jtagID = oJTAG_ID as byte[];
            int gen = GetGenerationByJtagID(jtagID);
            // The PANTHER_ID branch writes the same register order at addresses offset by
            // 0x40000000. Its second value is shifted into the top byte.
            if (gen == LEOPARD_ID)   // Leopard
            {
                pp.PSoC3_WriteIO(0x5112, 0x00, out m_sLastError);
                pp.PSoC3_WriteIO(0x5113, 0x04, out m_sLastError);
                pp.PSoC3_WriteIO(0x5114, 0x00, out m_sLastError);
                pp.PSoC3_WriteIO(0x5110, 0x04, out m_sLastError);
            }
            else if (gen == PANTHER_ID)     // Panther
            {
                pp.PSoC3_WriteIO(0x40005112, 0x00, out m_sLastError);
                pp.PSoC3_WriteIO(0x40005113, 0x04000000, out m_sLastError);
                pp.PSoC3_WriteIO(0x40005114, 0x00, out m_sLastError);
                pp.PSoC3_WriteIO(0x40005110, 0x04, out m_sLastError);
            }
            return result;
        }

        // read NVL arrays from device (CPU_SCR data and User NVL)
        private int ReadUserNVLs()
        {
            // Reads every user NVL array into m_arraysNVL. A failed read returns early, and the
            // list then holds only the arrays read so far.
            int result = S_OK;
            // The register setup runs before any NVL access, and its result is ignored.
            Fix48PinPackage();
            object oSonosArrays;
            result = pp.PSoC3_GetSonosArrays(enumSonosArrays.ARRAY_NVL_USER, out oSonosArrays, out m_sLastError);
            if (!SUCCEEDED(result))
                return result;
            // Read as a two-dimensional table: row 0 holds the array ID and row 1 the size, one
            // column per array.
            System.Array arrays = (oSonosArrays as System.Array);
            // Clearing happens only after the array list has been read, so a failure of that first
            // call leaves the previous contents in place.
            m_arraysNVL.Clear();
            for (int findex = arrays.GetLowerBound(1); findex <= arrays.GetUpperBound(1); findex++)
            {
                int arrayID = (int)arrays.GetValue(0, findex);
                int size = (int)arrays.GetValue(1, findex);
                object data;
                // The size in row 1 is read but not used. The array length is whatever the device
                // read returns.
                result = pp.PSoC3_ReadNvlArray(arrayID, out data, out m_sLastError);
                if (!SUCCEEDED(result))
                    return result;
                NvlArrayData arrayData = new NvlArrayData();
                arrayData.arrayID = (byte)arrayID;
                arrayData.data = data as byte[];
                m_arraysNVL.Add(arrayData);
            }
            return result;
        }

        // read flash arrays from device (ecc areas, user area)
        private int ReadFlashArrays(int flashSize)
        {
            // For each flash array, reads its protection map, then each row's user bytes and, with
            // the ECC option on, its config bytes. Protected rows are filled with zeros instead of
            // being read. It stops once rowSize per row adds up to flashSize, and a partly read
            // array is still stored.
            int result = S_OK;
            object oSonosArrays;
            result = pp.PSoC3_GetSonosArrays(enumSonosArrays.ARRAY_FLASH, out oSonosArrays, out m_sLastError);
            if (!SUCCEEDED(result))
                return result;
            System.Array farrays = (oSonosArrays as System.Array);
            int totalRows = 0;
            int rowCounter = 0;
            int progress = 0;
            bool bFLashDataComplete = false;
            // The row count is written into totalRows, and it is not used again in this method.
            result = GetTotalFlashRowsCount(flashSize, out totalRows);
            // The list is cleared after GetTotalFlashRowsCount, whose code is overwritten by the
            // array info call without being checked.
            m_arraysFlash.Clear();

            for (int findex = farrays.GetLowerBound(1); findex <= farrays.GetUpperBound(1); findex++)
            {
                int arrayID = (int)farrays.GetValue(0, findex);
                int arraySize = (int)farrays.GetValue(1, findex);
                int rowSize, rowsPerArray, eccPresence;
                result = pp.PSoC3_GetFlashArrayInfo(arrayID, out rowSize, out rowsPerArray, out eccPresence, out m_sLastError);
                if (!SUCCEEDED(result))
                    return result;
                FlashArrayData flashData = new FlashArrayData();
                flashData.arrayID = (byte)arrayID;
                flashData.rowSize = rowSize;
                flashData.rowsPerArray = rowsPerArray;
                flashData.eccPresence = eccPresence;
                object data;
                // Protection is read for each array, and its bit pairs are indexed by the row
                // number within that array.
                result = pp.PSoC3_ReadProtection(arrayID, out data, out m_sLastError);
                if (!SUCCEEDED(result))
                    return result;
                flashData.protectionFlash = data as byte[];

                // Any nonzero value, including a failing code, counts as enabled in the tests
                // below.
                int eccEnabled = GetEccOption(arrayID);
                // The buffer is sized from the array size in the table, so rowSize * rowsPerArray
                // must not exceed it, or the copy below throws.
                byte[] userFlash = new byte[arraySize];
                byte[] configFlash;
                // The config area is one eighth of the user area, one config byte for every eight
                // user bytes.
                if (eccEnabled != 0)
                    configFlash = new byte[arraySize / 8];
                else
                    configFlash = new byte[0];
                // rindex runs within one array and is also the index into that array's protection
                // map.
                for (int rindex = 0; rindex < rowsPerArray; rindex++)
                {
                    if (IsBlockProtected(flashData.protectionFlash, rindex))
                    {
                        // A zero row of rowSize bytes stands in for a protected row, so the buffer
                        // keeps the same layout.
                        data = new byte[flashData.rowSize];
                    }
                    else
                    {
                        result = pp.PSoC3_ReadRow(arrayID, rindex, 0, out data, out m_sLastError);
                        if (!SUCCEEDED(result))
                            return result;
                    }
                    byte[] dataRow = data as byte[];
                    // Example: with rowSize 256, row 3 starts at byte 768 in userFlash and at byte
                    // 32 * 3 = 96 in configFlash.
                    int addrMemory = rowSize * rindex;
                    for (int i = 0; i < dataRow.Length; i++)
                    {
                        userFlash[addrMemory + i] = dataRow[i];
                    }
                    // The config read uses the same row number with the last argument set to 1,
                    // where the user read uses 0.
                    if (eccEnabled != 0)
                    {
                        if (IsBlockProtected(flashData.protectionFlash, rindex))
                        {
                            data = new byte[flashData.rowSize / 8];
                        }
                        else
                        {
                            result = pp.PSoC3_ReadRow(arrayID, rindex, 1, out data, out m_sLastError);
                            if (!SUCCEEDED(result))
                                return result;
                        }
                        dataRow = data as byte[];
                        addrMemory = (rowSize / 8) * rindex;
                        for (int i = 0; i < dataRow.Length; i++)
                        {
                            configFlash[addrMemory + i] = dataRow[i];
                        }
                    }
                    rowCounter++;
                    // Progress is counted in user bytes only; config bytes do not count toward
                    // flashSize.
                    progress += rowSize;
                    UpdateProgressBar(progress, flashSize);
                    // Stops as soon as the bytes read reach flashSize, even partway through an
                    // array.
                    if (progress >= flashSize)
                    {
                        bFLashDataComplete = true;
                        break;
                    }
                }
                flashData.userFlash = userFlash;
                flashData.configFlash = configFlash;
                m_arraysFlash.Add(flashData);
                if (bFLashDataComplete)
                    break;
            }
            return result;
        }
  
        /// <summary>
        /// For each flash array, appends the protection rows, then the config rows when there are
        /// any, then the user rows, each followed by its heading. The NVL data lines come last.
        /// Config bytes are printed with a block size of rowSize / 8, so their protection marks
        /// line up with the matching rows.
        /// </summary>
        private int PrintReadArrays()
        {
            int result = S_OK;
            AppendTextToLog("", "", false);
            for (int flashIndex = 0; flashIndex < m_arraysFlash.Count; flashIndex++)
            {
                FlashArrayData flashArray = m_arraysFlash[flashIndex];
                string[][] rows;
                // The per-array rowSize is passed as the block size, so each protection line's
                // address counts in that array's bytes.
                PrintProtectionInBuffer(flashArray.protectionFlash, flashArray.rowSize, out rows);
                AppendRangeToLog(rows);
                AppendTextToLog("", "    --- Flash Security Data ---", false);
                // A zero-length config buffer means the ECC option was off when the array was
                // read.
                if (flashArray.configFlash.Length != 0)
                {
                    // Example: with rowSize 256 the config block is 32 bytes, so the config line
                    // at offset 0x40 falls in row 2.
                    PrintFlashInBuffer(flashArray.configFlash, flashArray.protectionFlash, flashArray.rowSize / 8, out rows);
                    AppendRangeToLog(rows);
                    AppendTextToLog("", "    --- Config Flash Area ---", false);
                }
                PrintFlashInBuffer(flashArray.userFlash, flashArray.protectionFlash, flashArray.rowSize, out rows);
                AppendRangeToLog(rows);
                AppendTextToLog("", "    --- User's Flash Area ---", false);
                AppendTextToLog("", "ArrayID: " + m_arraysFlash[flashIndex].arrayID.ToString("X2"), false);
            }
            AppendTextToLog("", "------> Flash Arrays <---------------------------", false);
            // Each NVL array prints on one line in full, two hex digits per byte.
            for (int userNvlIndex = 0; userNvlIndex < m_arraysNVL.Count; userNvlIndex++)
            {
                String sData = "   Data: ";
                for (int byteIndex = 0; byteIndex < m_arraysNVL[userNvlIndex].data.Length; byteIndex++)
                {
                    sData += (m_arraysNVL[userNvlIndex].data[byteIndex].ToString("X2") + " ");
                }
                AppendTextToLog("",sData, false);
                AppendTextToLog("", "ArrayID: " + m_arraysNVL[userNvlIndex].arrayID.ToString("X2"), false);
            }
            AppendTextToLog("", "------> User NVL Arrays <------------------------", false);
            return result;
        }

        /// <summary>
        /// Reads the user NVL arrays and then the flash arrays, releases the chip and prints them.
        /// As in PSoC1_Read, success returns from inside the try, so only a failure logs a closing
        /// line.
        /// </summary>
        private int PSoC3_Read()
        {
            int result = E_FAIL;
            string msgError = "";
            try
            {
                result = AcquireDevice();
                if (!SUCCEEDED(result))
                    throw new System.Exception();

                int flashSize;
                bool bPodFlashSize;
                result = GetFlashSize_via_SiID(out flashSize, out bPodFlashSize);
                if (!SUCCEEDED(result))
                    throw new System.Exception();

                AppendTextToLog("", "Reading 'User NVL' arrays...", false);
                // NVL is read before flash, and the register setup happens inside this call.
                result = ReadUserNVLs();
                if (!SUCCEEDED(result))
                    throw new System.Exception();


                AppendTextToLog("", "Reading 'Flash' arrays...", false);
                // flashSize from the ID lookup limits how many bytes ReadFlashArrays reads.
                result = ReadFlashArrays( flashSize );
                if (!SUCCEEDED(result))
                    throw new System.Exception();

                // Release chip
                pp.PSoC3_ReleaseChip(out m_sLastError);
                // Printing happens after the release, from the lists the two reads filled.
                PrintReadArrays();
                return result;
            }
            catch
            {
                msgError = FormatErrorMsg();
                result = E_FAIL;
            }
            finally
            {
                try
                {
                    String releaseError;
                    pp.PSoC3_ReleaseChip(out releaseError);
                }
                catch {}
            }
            AppendTextToLog("", msgError, false);
            return result;
        }

        // verify CPU_SCR & User NVL 
        private int PSoC3_VerifyUserNVL(out int verResult)
        {
            // Compares each user NVL array on the device with its slice of the hex NVL data.
            // Slices follow one another, so array n starts at the sum of the earlier array sizes.
            // verResult drops to 0 at the first array that differs. A length mismatch returns
            // E_FAIL instead.
            int result = S_OK;
            verResult = 1; // True
            Fix48PinPackage();
            object oSonosArrays;
            result = pp.PSoC3_GetSonosArrays(enumSonosArrays.ARRAY_NVL_USER, out oSonosArrays, out m_sLastError);
            if (!SUCCEEDED(result))
                return result;
            System.Array arrays = (oSonosArrays as System.Array);

            // offset moves by the size from the table, whether the array matched or not.
            int offset = 0;
            for (int findex = arrays.GetLowerBound(1); findex <= arrays.GetUpperBound(1); findex++)
            {
                int arrayID = (int)arrays.GetValue(0, findex);
                int arraySize = (int)arrays.GetValue(1, findex);
                object data;
                // Reads the hex slice at the running offset, so the arrays must appear in the hex
                // in the same order as in the table.
                result = pp.PSoC3_ReadHexNvlCustom(offset, arraySize, out data, out m_sLastError);
                if (!SUCCEEDED(result))
                    return result;
                byte[] cpu_scr_hex = data as byte[];
                offset += arraySize;
                result = pp.PSoC3_ReadNvlArray(arrayID, out data, out m_sLastError);
                if (!SUCCEEDED(result))
                    return result;
                byte[] cpu_scr_dev = data as byte[];
                // A length difference is a hard error rather than a verify failure, and its
                // message goes to m_sLastError.
                if (cpu_scr_dev.Length != cpu_scr_hex.Length)
                {
                    m_sLastError = "Hex file's NVL array differs from corresponding device's one!";
                    return E_FAIL;
                }
                bool bCmpMatch = true;
                for (int i = 0; i < arraySize; i++)
                {
                    if (cpu_scr_dev[i] != cpu_scr_hex[i])
                    {
                        bCmpMatch = false;
                        break;
                    }
                }
                // Stops at the first differing array. Later arrays are not compared.
                if (!bCmpMatch)
                {
                    verResult = 0;
                    break;
                }
            }
            return result;
        }

        // verify all arrays (flash user, flash Ecc, sonos)
        int PSoC3_VerifyInternal(out int protectedBlocks, out int verifiedBlocks, out int failedBlocks, out int firstFailedBlock)
        {
            // Checks the unprotected rows of each flash array against the hex with
            // pp.PSoC3_VerifyRowFromHex, passing the ECC option. It counts protected, verified and
            // failed rows and stops once rowSize per row adds up to flashSize. blockID numbers
            // rows across all arrays, and that number is what firstFailedBlock reports.
            int result = S_OK;
            // Unlike VerifyInternal, firstFailedBlock starts at 0 and verifiedBlocks is counted
            // directly.
            protectedBlocks = verifiedBlocks = failedBlocks = firstFailedBlock = 0;
            object oSonosArrays;
            result = pp.PSoC3_GetSonosArrays(enumSonosArrays.ARRAY_FLASH, out oSonosArrays, out m_sLastError);
            if (!SUCCEEDED(result))
                return result;
            int blockID = 0;
            int flashSize;
            int dataCounter = 0;
            bool bSizeComplete = false;
            bool bPodFlashSize;
            // The size lookup's code is overwritten by the next call without being checked.
            // flashSize only bounds the walk.
            result = GetFlashSize_via_SiID(out flashSize, out bPodFlashSize);
            System.Array arrays = (oSonosArrays as System.Array);
            for (int findex = arrays.GetLowerBound(1); findex <= arrays.GetUpperBound(1); findex++)
            {
                int arrayID = (int)arrays.GetValue(0, findex);
                int arraySize = (int)arrays.GetValue(1, findex);
                int rowSize, rowsPerArray, eccPresence;
                result = pp.PSoC3_GetFlashArrayInfo(arrayID, out rowSize, out rowsPerArray, out eccPresence, out m_sLastError);
                if (!SUCCEEDED(result))
                    return result;
                int eccEnabled = GetEccOption(arrayID);
                object data;
                result = pp.PSoC3_ReadProtection(arrayID, out data, out m_sLastError);
                if (!SUCCEEDED(result))
                    return result;
                byte[] protection = data as byte[];
                for (int rindex = 0; rindex < rowsPerArray; rindex++)
                {
                    if (!IsBlockProtected(protection, rindex))
                    {
                        int bRowVerResult = 0;
                        // The ECC option goes with each row, so that rows with ECC on are checked
                        // against their config bytes as well.
                        result = pp.PSoC3_VerifyRowFromHex(arrayID, rindex, eccEnabled, out bRowVerResult, out m_sLastError);
                        if (!SUCCEEDED(result))
                            return result;
                        if (bRowVerResult == 0)
                        {
                            failedBlocks++;
                            // The first failure is recognised by the count reaching 1, so only
                            // that row's number is recorded.
                            if (failedBlocks == 1)
                            {
                                firstFailedBlock = blockID;
                            }
                        }
                        else
                        {
                            verifiedBlocks++;
                        }
                    }
                    else
                    {
                        protectedBlocks++;
                    }
                    // blockID and the byte counter also advance for protected rows.
                    blockID++;
                    dataCounter += rowSize;
                    UpdateProgressBar(dataCounter, flashSize);
                    // Stops partway through an array as soon as the byte count reaches flashSize.
                    if (dataCounter >= flashSize)
                    {
                        bSizeComplete = true;
                        break;
                    }

                }
                if (bSizeComplete)
                    break;
            }
            return result;
        }

        ///////////////////// PSoC3_VERIFY ////// 
        private int PSoC3_Verify()
        {
            // Loads the hex, acquires, and requires a compatible hex before verifying user NVL,
            // flash rows and protection. Success needs all three: NVL matching, no failed rows and
            // a good protection check.
            int result = E_FAIL;
            string msgError = "";
            try
            {
                // read the .hex file
                int hexFileSize;
                result = pp.ReadHexFile(m_sHexFile, out hexFileSize, out m_sLastError);
                if (!SUCCEEDED(result))
                    throw new System.Exception();

                result = AcquireDevice();
                if (!SUCCEEDED(result))
                    throw new System.Exception();

                // Check flash size
                int flashSize;
                bool bPodFlashSize;
                result = GetFlashSize_via_SiID(out flashSize, out bPodFlashSize);
                if (!SUCCEEDED(result))
                    throw new System.Exception();

                bool bCompatible;
                // When strict checking is off this accepts any hex, and the hex and flash sizes
                // are never compared here.
                result = CheckHexAndDeviceCompatibility(out bCompatible);
                if (!SUCCEEDED(result))
                    throw new System.Exception();
                // This method has only one catch, so an incompatible hex also ends with the FAILED
                // message.
                if (!bCompatible)
                    throw new System.ApplicationException();

                int flashBlockVerify = 0;

                // An NVL difference is only logged here. It affects the result at the final
                // success check.
                result = PSoC3_VerifyUserNVL(out flashBlockVerify);
                if (!SUCCEEDED(result))
                    throw new System.Exception();

                if (flashBlockVerify != 0)
                {
                    AppendTextToLog("", "Verifying of 'User NVL' area Succeeded", false);
                }
                else
                {
                    AppendTextToLog("", "'User NVL' area is not Verified!", false);
                }

                AppendTextToLog("", "Verifying " + flashSize + " bytes of FLASH", false);            
                int protectedBlocks, verifiedBlocks, failedBlocks, firstFailedBlock;
                result = PSoC3_VerifyInternal(out protectedBlocks, out verifiedBlocks, out failedBlocks, out firstFailedBlock);
                if (!SUCCEEDED(result))
                    throw new System.Exception();
                
                int totalChecked = verifiedBlocks + failedBlocks + protectedBlocks;
                // The protection check's code replaces result and feeds into the success test
                // below.
                result = pp.PSoC3_VerifyProtect(out m_sLastError);
                pp.PSoC3_ReleaseChip(out m_sLastError);

                AppendTextToLog("", " Total           : " + FormatNumber(totalChecked, 4), false);
                AppendTextToLog("", " ----------------------", false);
                AppendTextToLog("", " Protected Blocks: " + FormatNumber(protectedBlocks, 4), false);
                String sFailedStr = " Failed Blocks:    " + FormatNumber(failedBlocks, 4);
                if (failedBlocks > 0)
                    sFailedStr += ("     First Failed Block: " + firstFailedBlock);
                AppendTextToLog("", sFailedStr, false);
                AppendTextToLog("", " Verified  Blocks: " + FormatNumber(verifiedBlocks, 4), false);

                if (!SUCCEEDED(result))
                {
                    AppendTextToLog("", "Protection Area is not Verified", false);
                }
                // All three conditions must hold for success. Any one failing gives the plain
                // Failed line and E_FAIL.
                if ((flashBlockVerify != 0) && (failedBlocks == 0) && SUCCEEDED(result))
                {
                    msgError = "Succeeded";
                }
                else
                {
                    msgError = "Failed";
                    result = E_FAIL;
                }
            }
            catch
            {
                msgError = FormatErrorMsg();
                result = E_FAIL;
            }
            finally
            {
                try
                {
                    String releaseError;
                    pp.PSoC3_ReleaseChip(out releaseError);
                }
                catch {}
            }
            AppendTextToLog("", msgError, false);
            return result;
        }

        // program debugger 
        public int PSoC3_Program_Debugger()
        {
            // This function only programs debugger parameters to chip
            // to use this function, device is required acquired by user first.
            int result = pp.PSoC3_InitChip(out m_sLastError);
            // When init fails, stage 100 carries the error text to the event.
            if (!SUCCEEDED(result))
            {
                UpdateIGenProg(100, m_sLastError);
                return result;
            }
            // The core runs without acquiring or releasing here, so the caller is responsible for
            // both.
            result = PSoC3_Program_Core();
            return result;
        }

        // compare NVL arraye on chip and hex, returns true is match or key param changed
        int CompareNVLvsHEX(int arrayID, byte[] hexData, out bool fIdentical, out bool eccEnableChanged)
        {
            // fIdentical is true only when every byte matches. At the first differing byte it also
            // reports whether bit 0x08 of byte 3 differs between hex and device, for arrays of at
            // least four bytes. Example: hex byte 3 of 0x0C and device byte 3 of 0x04 XOR to 0x08,
            // so eccEnableChanged is true.
            fIdentical = false;
            eccEnableChanged = false;
            int result = S_OK;
            object oDeviceData;
            result = pp.PSoC3_ReadNvlArray(arrayID, out oDeviceData, out m_sLastError);
            if (!SUCCEEDED(result))
                return result;
            byte[] deviceData = oDeviceData as byte[];
            // A length difference is a hard error, and the message goes to m_sLastError.
            if (deviceData.Length != hexData.Length)
            {
                m_sLastError = "Hex file's NVL array differs from corresponding device's one!";
                return E_FAIL;
            }
            for (int index = 0; index < hexData.Length; index++)
            {
                if (deviceData[index] != hexData[index])
                {
                    fIdentical = false;
                    // Byte 3 is compared only at the first differing byte, so a difference there
                    // is reported even if an earlier byte differed first.
                    if (hexData.Length >= 4)
                        eccEnableChanged = (((hexData[3] ^ deviceData[3]) & 0x08) == 0x08);
                    return result;
                }
            }
            fIdentical = true;
            return result;
        }

        // program either User NVL or WO NVL and evaluate if param changes (main done or eccenable). after this activities, chip updates its parameters from flash.
        int ProgramNvlArrays(enumSonosArrays nvlArrayType, out bool f_NvlProgrammed)
        {
            // For each NVL array of the given type, reads its slice of the hex (user NVL or WO NVL
            // data, at running offsets). It writes the slice only when it differs from the device,
            // then reads it back to confirm. f_NvlProgrammed becomes true once any array needs
            // writing, even if that write then fails.
            f_NvlProgrammed = false;
            // The register setup comes before any NVL access, and its result is ignored.
            Fix48PinPackage();
            int result;
            object oSonosArrays;
            bool eccEnableChanged = false;
            result = pp.PSoC3_GetSonosArrays(nvlArrayType, out oSonosArrays, out m_sLastError);
            if (!SUCCEEDED(result))
                return result;
            System.Array arrays = oSonosArrays as System.Array;
            // offset moves by the array size from the table for every array, including arrays that
            // are skipped.
            int offset = 0;
            for (int findex = arrays.GetLowerBound(1); findex <= arrays.GetUpperBound(1); findex++)
            {
                int arrayID = (int)arrays.GetValue(0, findex);
                int arraySize = (int)arrays.GetValue(1, findex);
                object data;
                // Both hex readers take the same offset and length. Only the source area in the
                // hex differs.
                if (nvlArrayType == enumSonosArrays.ARRAY_NVL_USER)
                    result = pp.PSoC3_ReadHexNvlCustom(offset, arraySize, out data, out m_sLastError);
                else
                    result = pp.PSoC3_ReadHexNvlWo(offset, arraySize, out data, out m_sLastError);
                if (!SUCCEEDED(result))
                    return result;
                byte[] hexData = data as byte[];
                offset += arraySize;
                bool matching;
                // eccEnableChanged comes from this comparison before the write. The one after the
                // write is not used.
                result = CompareNVLvsHEX(arrayID, hexData, out matching, out eccEnableChanged);
                if (!SUCCEEDED(result))
                    return result;
                // A matching array is left untouched, so running this again on a programmed chip
                // writes nothing.
                if (!matching)
                {
                    f_NvlProgrammed = true;
                    result = pp.PSoC3_WriteNvlArray(arrayID, hexData, out m_sLastError);
                    if (!SUCCEEDED(result))
                        return result;
                    bool verRes;
                    bool eccChangedAfterWrite;
                    // Reading back after the write is what turns a silent write failure into a
                    // logged failure.
                    result = CompareNVLvsHEX(arrayID, hexData, out verRes, out eccChangedAfterWrite);
                    if (!SUCCEEDED(result))
                        return result;
                    if (!verRes)
                    {
                        m_sLastError = "Failed to program " + ((nvlArrayType == enumSonosArrays.ARRAY_NVL_USER) ? "User NVLs" : "WO NVLs");
                        result = E_FAIL;
                        // The break leaves the loop with E_FAIL, and the method returns it.
                        break;
                    }
                    // The re-acquire check applies to user NVL only. WO NVL writes never trigger
                    // it.
                    if (nvlArrayType == enumSonosArrays.ARRAY_NVL_USER)
                    {
                        if (eccEnableChanged)
                        {
                            // Re-acquire is required
                            object oJtagID;
                            result = pp.PSoC3_GetJtagID(out oJtagID, out m_sLastError);
                            if (!SUCCEEDED(result))
                                return result;
                            // The re-acquire happens only for devices IsPSoC3ES3 accepts.
                            if (IsPSoC3ES3(oJtagID as byte[]))
                            {
                                // The code from re-acquiring is not checked here. The next array's
                                // calls replace it, and it becomes the return value only if this
                                // is the last array.
                                result = pp.PSoC3_Acquire(out m_sLastError);
                            }
                        }
                    }
                }
            }

            return result;
        }

        // program flash arrays and config flash area
        int ProgramFlashArrays(int flashSize)
        {
            // Programs rows two per call with pp.PSoC3_ProgramRowFast and stops once 2 * rowSize
            // per call adds up to flashSize. A failing call ends both loops and its code is
            // returned. Example: flashSize 65536 with 256-byte rows stops after 128 calls.
            int result;
            object oFarrays;
            result = pp.PSoC3_GetSonosArrays(enumSonosArrays.ARRAY_FLASH, out oFarrays, out m_sLastError);
            if (!SUCCEEDED(result))
                return result;
            int totalRows;
            int blocksProgrammed = 0;
            int currentSize = 0;
            bool bComplete = false;

            // totalRows is used only in the progress text, and this call's code is overwritten
            // below.
            result = GetTotalFlashRowsCount(flashSize, out totalRows);

            System.Array farrays = (oFarrays as System.Array);
            for (int findex = farrays.GetLowerBound(1); findex <= farrays.GetUpperBound(1); findex++)
            {
                int arrayID = (int)farrays.GetValue(0, findex);
                int arraySize = (int)farrays.GetValue(1, findex);
                int rowSize, rowsPerArray, eccPresence;
                result = pp.PSoC3_GetFlashArrayInfo(arrayID, out rowSize, out rowsPerArray, out eccPresence, out m_sLastError);
                if (!SUCCEEDED(result))
                    return result;
                // The ECC option is read for each array and passed with every row of that array.
                int eccEnabled = GetEccOption(arrayID);
                // The debug port configuration is set before each array and reset once with 0x00
                // after the loops.
                pp.PSoC3_DebugPortConfig(0x04, out m_sLastError);
                // rindex steps by 2, and each call is counted as two rows. With an odd
                // rowsPerArray the last call starts at the final row.
                for (int rindex = 0; rindex < rowsPerArray; rindex += 2)
                {
                    result = pp.PSoC3_ProgramRowFast(arrayID, rindex, eccEnabled, out m_sLastError);
                    if (!SUCCEEDED(result))
                    {
                        bComplete = true;
                        break;
                    }
                    // Counts move by two per call whatever the real row count, so the progress
                    // text can pass totalRows on the last call.
                    blocksProgrammed += 2;
                    currentSize += (2 * rowSize);
                    UpdateProgressBar(currentSize, flashSize);
                    // Stage 5 carries the running count against totalRows from
                    // GetTotalFlashRowsCount.
                    UpdateIGenProg(5, " " + blocksProgrammed + " of " + totalRows + " blocks");
                    if (currentSize >= flashSize)
                    {
                        //needed to let last block reach the device
                        Thread.Sleep(1);
                        // Reaching flashSize ends the outer loop as well, with the last success
                        // code.
                        bComplete = true;
                        break;
                    }
                }
                if (bComplete)
                    break;
                // A short pause between arrays. The last array exits through the break above
                // instead.
                Thread.Sleep(1);
            } // for arrays
            String portConfigError;
            // The reset writes into its own variable, so a failing row's text stays in
            // m_sLastError.
            pp.PSoC3_DebugPortConfig(0x00, out portConfigError);
            return result;
        }

        /// <summary>
        /// Expects the device to be acquired already. It checks or detects the device, loads the
        /// hex and checks compatibility, erases, programs any changed user NVL, programs flash up
        /// to the smaller of hex and device size, protects, compares checksums, and finally
        /// programs WO NVL. Stage codes go out through Event_IGenProg at each step. Unlike
        /// PSoC1_Program it never releases the chip.
        /// </summary>
        public int PSoC3_Program_Core()
        {
            int result = S_OK;
            string actions = "";
            try
            {
                UpdateIGenProg(2, "Device ID Check");
                int flashSize;
                string familyName, deviceName;
                bool bPodFlashSize;
                // Detection replaces the chosen device through SetFamily and SetDevice, as in
                // PSoC1_Program.
                if (m_bAutoChipDetection)
                {
                    result = AutoChipDetection(out familyName, out deviceName, out flashSize);
                    if (!SUCCEEDED(result))
                        throw new System.ApplicationException();
                    AppendTextToLog("", "Automatically Detected Device: " + deviceName, false);
                    SetFamily(familyName);
                    SetDevice(deviceName);
                    UpdateChipName(familyName, deviceName);
                }
                else
                {
                    result = CheckSiliconID();
                    if (!SUCCEEDED(result))
                    {
                        UpdateIGenProg(11, "Failed to check the device ID");
                        throw new System.ApplicationException();
                    }

                    result = GetFlashSize_via_SiID(out flashSize, out bPodFlashSize);
                    if (!SUCCEEDED(result))
                        throw new System.Exception();
                }

                int hexFlashSize;
                // The hex is loaded only after the device check, unlike the PSoC1 path, which
                // loads it first.
                result = pp.ReadHexFile(m_sHexFile, out hexFlashSize, out m_sLastError);
                if (!SUCCEEDED(result))
                    throw new System.Exception();

                bool bCompatible;
                // Compatibility is checked before the erase, so an unsuitable hex stops the run
                // before any change to the chip.
                result = CheckHexAndDeviceCompatibility(out bCompatible);
                if (!SUCCEEDED(result))
                    throw new System.Exception();
                if (!bCompatible)
                    throw new System.ApplicationException();

                UpdateIGenProg(3, "Erasing...");
                // The erase comes before any NVL or flash writing, and a failure sends stage 13.
                result = pp.PSoC3_EraseAll(out m_sLastError);
                if (!SUCCEEDED(result))
                {
                    UpdateIGenProg(13, "Failed to erase the flash");
                    throw new System.Exception();
                }

                AppendTextToLog("", "Erase Succeeded", false);

                bool bNvlProgrammed = false;
                // User NVL is programmed after the erase and before the flash. Arrays that already
                // match are skipped.
                result = ProgramNvlArrays(enumSonosArrays.ARRAY_NVL_USER, out bNvlProgrammed);
                if (!SUCCEEDED(result))
                    throw new System.Exception();

                if (bNvlProgrammed)
                {
                    String sStatusNvlP = "Programming of User NVL Succeeded";
                    AppendTextToLog("", sStatusNvlP, false);
                    UpdateIGenProg(4, sStatusNvlP);
                }
                

                AppendTextToLog("", "Programming of Flash Starting...", false);
                // Program
                if (hexFlashSize < flashSize)
                    flashSize = hexFlashSize;

                // Unlike PSoC1_Program, a smaller hex is accepted; the line above has already cut
                // flashSize to the hex size. Example: with device 65536 and hex 32768, both
                // programming and checksum cover 32768 bytes.
                result = ProgramFlashArrays(flashSize);
                if (!SUCCEEDED(result))
                {
                    UpdateIGenProg(14, "Failed to program the chip!");
                    throw new System.Exception();
                }

                AppendTextToLog("", "Programming of Flash Succeeded...", false);
                // A short pause after programming, before protecting the device.
                Thread.Sleep(5);
                // Protect device
                AppendTextToLog("", "Doing Protect", false);
                // Protection is applied before the checksum, so the checksum runs on the protected
                // device.
                result = pp.PSoC3_ProtectAll(out m_sLastError);
                if (!SUCCEEDED(result))
                    throw new System.Exception();

                AppendTextToLog("", "Doing Checksum", false);
                // Perform Checksum operation on device
                uint sum;
                // The sum covers the same reduced flashSize as the programming pass.
                result = PSoC3_CheckSum_Internal(flashSize, out sum);
                if (!SUCCEEDED(result))
                    throw new System.Exception();
                // Calculate CheckSum of .hex file
                ushort hexCheckSum;
                result = pp.ReadHexChecksum(out hexCheckSum, out m_sLastError);
                if (!SUCCEEDED(result))
                    throw new System.Exception();

                // Keeps the low 16 bits so the value can be compared with the ushort hex sum. The
                // stage 16 text shows both values in hex.
                sum &= 0xFFFF;
                if (sum != hexCheckSum)
                {
                    AppendTextToLog("", HighlightFailure("Checksum Failed"), false);
                    UpdateIGenProg(16, "Failed at checksum (Expected: " + hexCheckSum.ToString("X4") +
                        " Actual: " + sum.ToString("X4"));
                    throw new System.ApplicationException();
                }

                // WO NVL is programmed last, only after the checksum has matched.
                bool bWoNvlProgrammed = false;
                // program WO NVL
                result = ProgramNvlArrays(enumSonosArrays.ARRAY_NVL_WO_LATCHES, out bWoNvlProgrammed);
                if (!SUCCEEDED(result))
                    throw new System.Exception();

                if (bWoNvlProgrammed)
                {
                    AppendTextToLog("", "Programming of WO NVL Succeeded", false);
                }

                // Stage 7 is sent only after every step above has succeeded.
                UpdateIGenProg(7, "Succeeded!");
                actions = "Programming Succeeded";
            }
            catch (ApplicationException)
            {
                // ApplicationException paths send the raw m_sLastError as stage 100, while other
                // exceptions send the formatted FAILED text.
                actions = "Programming Terminated";
                UpdateIGenProg(100, m_sLastError);
                result = E_FAIL;
            }
            catch (Exception)
            {
                actions = FormatErrorMsg();
                UpdateIGenProg(100, actions);
                result = E_FAIL;
            }
            AppendTextToLog("", actions, false);
            return result;
        }

        ///////////////////// PSoC3_PROGRAM ////// 
        private int PSoC3_Program()
        {
            // Acquires the device, sends stage 1, and hands the rest to PSoC3_Program_Core, whose
            // own catches log its outcome. The catch here therefore only logs when the acquire or
            // something outside the core throws.
            int result = E_FAIL;
            string actions = "";
            try
            {
                result = AcquireDevice();
                if (!SUCCEEDED(result))
                    throw new System.Exception();
                // Stage 1 is sent only after a successful acquire, so a failed acquire never
                // reaches the core.
                UpdateIGenProg(1, "PSoC3 Device Acquired!");

                // The core returns E_FAIL on failure instead of throwing, so its result goes
                // straight through to the caller.
                result = PSoC3_Program_Core();

                // Released here and once more in the finally.
                pp.PSoC3_ReleaseChip(out m_sLastError);
            }
            catch (Exception)
            {
                actions = FormatErrorMsg();
                AppendTextToLog("", actions, false);
                result = E_FAIL;
            }
            finally
            {
                try
                {
                    String releaseError;
                    pp.PSoC3_ReleaseChip(out releaseError);
                }
                catch { }
            }
            return result;
        }

        ///////////////////// PSoC3_ERASEALL ////// 
        private int PSoC3_EraseAll()
        {
            // Erases the whole device, then accepts the erase only when the flash checksum over
            // the device's size reads 0. There is no generation check here, unlike PSoC1_EraseAll.
            int result = E_FAIL;
            string actions = "";
            try
            {
                result = AcquireDevice();
                if (!SUCCEEDED(result))
                    throw new System.Exception();

                // Erase
                result = pp.PSoC3_EraseAll(out m_sLastError);
                if (!SUCCEEDED(result))
                    throw new System.Exception();

                // Verify Erase Alll
                // Perform Checksum operation on device
                uint sum = 5;
                // The device size decides how many rows the zero checksum covers.
                int flashSize = 0;
                bool bPodFlashSize;
                result = GetFlashSize_via_SiID(out flashSize, out bPodFlashSize);
                if (!SUCCEEDED(result))
                    throw new System.Exception();
                
                // The starting value of sum is replaced by the out argument before it is read.
                result = PSoC3_CheckSum_Internal(flashSize, out sum);
                if (!SUCCEEDED(result))
                    throw new System.Exception();

                // Any nonzero sum is logged in hex and ends as EraseAll Failed.
                if (sum != 0)
                {
                    AppendTextToLog("", "Checksum test is not 0x0000. It is 0x" + sum.ToString("X04"), false);
                    throw new System.ApplicationException();
                }

                // Release chip
                pp.PSoC3_ReleaseChip(out m_sLastError);
                actions = "EraseAll Succeeded";
            }
            catch(ApplicationException)
            {
                actions = "EraseAll Failed";
                result = E_FAIL;
            }
            catch (Exception)
            {
                actions = FormatErrorMsg();
                result = E_FAIL;
            }
            finally
            {
                try
                {
                    String releaseError;
                    pp.PSoC3_ReleaseChip(out releaseError);
                }
                catch { }
            }
            AppendTextToLog("", actions, false);
            return result;
        }

        // check if JtagID returns valid answer. Designed for 2nd generation PSoC3.
        // Returns true if Row erase is supported
        private bool IsEraseRowSupported()
        {
            // Returns false when the JTAG ID cannot be read. Otherwise it returns IsPSoC3ES3's
            // answer for that ID.
            bool bSupported = false;
            int hr;
            object oSID;
            hr = pp.PSoC3_GetJtagID(out oSID, out m_sLastError);
            if (!SUCCEEDED(hr))
                return bSupported;
            // A null cast result reaches IsPSoC3ES3 and throws there, since no catch is present
            // here.
            return IsPSoC3ES3(oSID as byte[]);
        }

        ///////////////////// PSoC3_ERASEROW ////// 
        #region PSoC3_EraseRow
        private int PSoC3_EraseRow(int rowID, int arrayID)
        {
            // arrives as row ID then array ID, which EraseBlock maps from BlockID and BankID. It
            // chooses between a direct row erase and writing a row of zeros, then reads back the
            // data row, plus the ECC row when ECC is in line. Any nonzero byte makes it fail.
            int result = E_FAIL;
            string actions = "";

            try
            {
                // report running result
                AppendTextToLog("", "Erasing Row: ArrayID = " + arrayID + ", rowID = " + rowID, false);

                // Acquire device
                result = AcquireDevice();
                if (!SUCCEEDED(result))
                    throw new System.Exception();

                Fix48PinPackage();

                // Check rowID and arrayID in range
                int rowSize, rows, eccPresence;
                // Uses the acquired chip's array info to check the range and to get the row size
                // for the zero row.
                result = pp.PSoC3_GetFlashArrayInfo(arrayID, out rowSize, out rows, out eccPresence, out m_sLastError);
                // This return sits inside the try, so the finally still releases, but the trailing
                // log line is skipped.
                if (!SUCCEEDED(result))
                    return result;
                // Only the upper bound is checked, and the message gives the range as 0 to rows -
                // 1.
                if (rowID >= rows)
                {
                    AppendTextToLog("", " RowID range for acquired device: [0.." + (rows - 1) + "]", false);
                    AppendTextToLog("", " RowID is out of range", false);
                    throw new System.ApplicationException();
                }

                int eccEnable;
                result = pp.PSoC3_GetEccStatus(out eccEnable, out m_sLastError);
                if (!SUCCEEDED(result))
                    throw new System.Exception();

                bool bEccInFlow = false;
                // ECC counts as in line under the same rule as GetEccOption: the array has ECC and
                // the status reads 0.
                if ((eccPresence != 0) && (eccEnable == 0))
                    bEccInFlow = true;

                // Devices that IsPSoC3ES3 accepts get the direct erase. All others get the
                // zero-row write.
                if (IsEraseRowSupported())
                {   // 2nd generation or above, supports fast EraseRow command.
                    result = pp.PSoC3_EraseRow(arrayID, rowID, out m_sLastError);
                }
                else
                {
                    // 1st generation devices. Erase with performing writing (dirty way) of zero-array
                    // to flash row.
                    int arraySize;
                    if (bEccInFlow)
                    {
                        // Example: with rowSize 256 the zero row is 288 bytes when ECC is in line
                        // and 256 bytes otherwise.
                        arraySize = (rowSize + rowSize / 8);
                    }
                    else
                    {
                        arraySize = rowSize;
                    }
                    byte[] zeroArray = new byte[arraySize];
                    for (int i = 0; i < zeroArray.Length; i++)
                    {
                        zeroArray[i] = 0;
                    }
                    // A failed write throws to the generic catch, while the direct erase's code is
                    // never checked; the read-back decides either way.
                    result = pp.PSoC3_WriteRow(arrayID, rowID, zeroArray, out m_sLastError);
                    if (!SUCCEEDED(result))
                        throw new System.Exception();
                }

                // Verify EraseRow, any byte programmed is an error. Check whole block
                object oBlock;
                // The data row is always read back. The ECC row is read only when ECC is in line.
                result = pp.PSoC3_ReadRow(arrayID, rowID, 0, out oBlock, out m_sLastError);
                if (!SUCCEEDED(result))
                    throw new System.Exception();
                byte[] blockBuf = oBlock as byte[];
                int errorCounter = 0;
                for (int index = blockBuf.GetLowerBound(0); index <= blockBuf.GetUpperBound(0); index++)
                {
                    if (blockBuf[index] != 0)
                        errorCounter++;
                }

                // Verify ECC area if in-line
                if (bEccInFlow)
                {
                    // Nonzero ECC bytes are added to the same counter as the data bytes.
                    result = pp.PSoC3_ReadRow(arrayID, rowID, 1, out oBlock, out m_sLastError);
                    if (!SUCCEEDED(result))
                        throw new System.Exception();
                    blockBuf = oBlock as byte[];
                    for (int index = blockBuf.GetLowerBound(0); index <= blockBuf.GetUpperBound(0); index++)
                    {
                        if (blockBuf[index] != 0)
                            errorCounter++;
                    }
                }
                // The count covers both the data and the ECC bytes, and the wording changes for a
                // count of one.
                if (errorCounter != 0)
                {
                    actions = " EraseRow test is failed. " + errorCounter.ToString() + " byte";
                    if (errorCounter > 1)
                    {
                        actions += "s are not 0x00";
                    }
                    else
                    {
                        actions += " is not 0x00";
                    }
                    AppendTextToLog("", actions, false);
                    throw new System.ApplicationException();
                }

                // Release chip
                pp.PSoC3_ReleaseChip(out m_sLastError);

                actions = "EraseRow Succeeded";
            }
            catch (System.ApplicationException)
            {
                actions = "EraseRow Failed";
                result = E_FAIL;
            }
            catch (System.Exception)
            {
                actions = FormatErrorMsg();
                result = E_FAIL;
            }
            finally
            {
                try
                {
                    String msgError;
                    pp.PSoC3_ReleaseChip(out msgError);
                }
                catch { }
            }
            AppendTextToLog("", actions, false);
            return result;
        }
        #endregion

        /// <summary>
        /// For each unprotected row that fails verification, rebuilds the row from the hex file and
        /// writes it. The user data goes first, followed by its ECC bytes when ECC is on. hexOffset
        /// runs on across the arrays, as they follow each other in the hex image.
        /// </summary>
        int PSoC3_PatchInternal(out int protectedBlocks, out int matchedBlocks, out int distinctBlocks)
        {
            // The first register setup call's result is ignored.
            int result = S_OK;
            Fix48PinPackage();
            protectedBlocks = matchedBlocks = distinctBlocks = 0;
            object oSonosArrays;
            result = pp.PSoC3_GetSonosArrays(enumSonosArrays.ARRAY_FLASH, out oSonosArrays, out m_sLastError);
            if (!SUCCEEDED(result))
                return result;
            int flashSize;
            bool bPodFlashSize;
            // The size lookup's code is overwritten by the next line without being checked.
            // flashSize bounds the walk, and totalRows is not used afterwards.
            result = GetFlashSize_via_SiID(out flashSize, out bPodFlashSize);
            int totalRows = 0;
            result = GetTotalFlashRowsCount(flashSize, out totalRows);

            int dataCounter = 0;
            bool bSizeComplete = false;
            // hexOffset counts user bytes across all arrays. The ECC offset below is derived from
            // it.
            int hexOffset = 0;

            System.Array arrays = (oSonosArrays as System.Array);
            for (int findex = arrays.GetLowerBound(1); findex <= arrays.GetUpperBound(1); findex++)
            {
                int arrayID = (int)arrays.GetValue(0, findex);
                int arraySize = (int)arrays.GetValue(1, findex);
                int rowSize = 0, rowsPerArray = 0, eccPresence = 0;

                result = pp.PSoC3_GetFlashArrayInfo(arrayID, out rowSize, out rowsPerArray, out eccPresence, out m_sLastError);
                if (!SUCCEEDED(result))
                    return result;
                // The same option decides both the row verify and whether ECC bytes are added to a
                // rewritten row.
                int eccEnabled = GetEccOption(arrayID);
                object data;
                result = pp.PSoC3_ReadProtection(arrayID, out data, out m_sLastError);
                if (!SUCCEEDED(result))
                    return result;
                byte[] protection = data as byte[];

                for (int rindex = 0; rindex < rowsPerArray; rindex++)
                {
                    // Protected rows are only counted, and they still move the offsets forward
                    // below.
                    if (IsBlockProtected(protection, rindex))
                    {
                        // block 0 in the first bank with flags FF has the protection area.
                        protectedBlocks++;
                    }
                    else
                    {
                        int bVerRowRes = 0;
                        // Only rows that fail this check are read from the hex and written, so
                        // rows that already match are never touched.
                        result = pp.PSoC3_VerifyRowFromHex(arrayID, rindex, eccEnabled, out bVerRowRes, out m_sLastError);
                        if (!SUCCEEDED(result))
                            return result;

                        if (bVerRowRes == 0)
                        {
                            // reprogram that row
                            distinctBlocks++;
                            // hexOffset is the row's byte offset across all arrays. Example: row 2
                            // of the second array, with 256 rows of 256 bytes per array, starts at
                            // (256 + 2) * 256 = 66048.
                            result = pp.ReadHexData(hexOffset, rowSize, out data, out m_sLastError);
                            if (!SUCCEEDED(result))
                                return result;

                            byte[] fullData;
                            // read .eco config (if eccEnabled != 0)
                            if (eccEnabled != 0)
                            {
                                object dataEco;
                                int hexRowSize, hexArraySize0, hexArraySize1, totalSize, hexEccEnable;
                                pp.PSoC3_ReadHexImageSizes(out hexRowSize, out hexArraySize0, out hexArraySize1, out totalSize, out hexEccEnable, out m_sLastError);
                                // The hex's ECC bytes are used only when hexArraySize0 equals
                                // hexRowSize / 8. Otherwise zeros fill the ECC part.
                                if (hexArraySize0 == hexRowSize / 8)
                                {
                                    // ECC data sits at one eighth of the user offset, so offset
                                    // 66048 maps to 8256.
                                    result = pp.PSoC3_ReadHexConfig(hexOffset / 8, rowSize / 8, out dataEco, out m_sLastError);
                                    if (!SUCCEEDED(result))
                                        return result;
                                }
                                else
                                {
                                    // Zeros stand in for the ECC part, so the written row keeps
                                    // its full length.
                                    dataEco = new byte[rowSize / 8];
                                }
                                byte[] dataEccRow = dataEco as byte[];
                                // The row written is the user bytes followed by rowSize / 8 ECC
                                // bytes, matching the zero-row size in PSoC3_EraseRow.
                                fullData = new byte[rowSize + (rowSize / 8)];
                                // add first the config area
                                for (int i = 0; i < (rowSize / 8); i++)
                                {
                                    fullData[rowSize + i] = dataEccRow[i];
                                }
                            }
                            else
                            {
                                fullData = new byte[rowSize];
                            }
                            byte[] dataRow = data as byte[];
                            // The user data is copied into the front of the buffer after the ECC
                            // part has been placed at the back.
                            for (int i = 0; i < rowSize; i++)
                            {
                                fullData[i] = dataRow[i];
                            }
                            // No read-back follows here. PSoC3_Patch compares the device and hex
                            // checksums afterwards.
                            result = pp.PSoC3_WriteRow(arrayID, rindex, fullData, out m_sLastError);
                            if (!SUCCEEDED(result))
                                return result;
                        }
                        else
                        {
                            matchedBlocks++;
                        }
                    }

                    // hexOffset advances for protected and matching rows too, so it stays in step
                    // with rindex.
                    hexOffset += rowSize;
                    dataCounter += rowSize;
                    UpdateProgressBar(dataCounter, flashSize);
                    if (dataCounter >= flashSize)
                    {
                        bSizeComplete = true;
                        break;
                    }
                }
                if (bSizeComplete)
                    break;
            }
            return result;
        }

        ////////////////////// PSoC3PATCH ////////
        private int PSoC3_Patch()
        {
            // Loads the hex, acquires, checks compatibility, rewrites only the rows that differ,
            // then confirms by comparing the device and hex checksums.
            int result = E_FAIL;
            string actions = "";
            try
            {
                // read the .hex file
                int flashSize;
                bool bPodFlashSize;
                // flashSize first receives the hex size here. The ID lookup below replaces it with
                // the device size, which then limits the checksum.
                result = pp.ReadHexFile(m_sHexFile, out flashSize, out m_sLastError);
                if (!SUCCEEDED(result))
                    throw new System.Exception();

                result = AcquireDevice();
                if (!SUCCEEDED(result))
                    throw new System.Exception();

                result = GetFlashSize_via_SiID(out flashSize, out bPodFlashSize);
                if (!SUCCEEDED(result))
                    throw new System.Exception();

                bool bCompatible;
                // The hex has to be loaded before this call, because the hex JTAG ID and revision
                // are read from it.
                result = CheckHexAndDeviceCompatibility(out bCompatible);
                if (!SUCCEEDED(result))
                    throw new System.Exception();
                // An incompatible hex throws ApplicationException and ends as Patch Failed.
                if (!bCompatible)
                    throw new System.ApplicationException();

                AppendTextToLog("", "Patching Starting...", false);

                int protectedBlocks;
                int matchedBlocks;
                int distinctBlocks;
                result = PSoC3_PatchInternal(out protectedBlocks, out matchedBlocks, out distinctBlocks);
                if (!SUCCEEDED(result))
                    throw new System.Exception();
                AppendTextToLog("", "Patching Succeeded", false);

                // Every row up to the size limit lands in exactly one of the three counts.
                int totalChecked = protectedBlocks + matchedBlocks + distinctBlocks;
                AppendTextToLog("", " Total           : " + FormatNumber(totalChecked, 4), false);
                AppendTextToLog("", " ----------------------", false);
                AppendTextToLog("", " Protected Blocks: " + FormatNumber(protectedBlocks, 4), false);
                AppendTextToLog("", " Distinct  Blocks: " + FormatNumber(distinctBlocks, 4), false);
                AppendTextToLog("", " Matched   Blocks: " + FormatNumber(matchedBlocks, 4), false);

                AppendTextToLog("", "Doing Checksum", false);
                // Perform Checksum operation on device
                uint checkSum;
                // Masking happens before the result test, but the mask only affects the value
                // compared below.
                result = PSoC3_CheckSum_Internal(flashSize, out checkSum);
                checkSum &= 0xFFFF;
                if (!SUCCEEDED(result))
                    throw new System.Exception();
                // Calculate CheckSum of .hex file
                ushort hexCheckSum;
                result = pp.ReadHexChecksum(out hexCheckSum, out m_sLastError);
                if (!SUCCEEDED(result))
                    throw new System.Exception();
                // A mismatch logs its own line and ends as Patch Failed. The finally still
                // releases the chip.
                if (checkSum != hexCheckSum)
                {
                    AppendTextToLog("", "Checksum Failed", false);
                    throw new System.ApplicationException();
                }

                // Release chip
                pp.PSoC3_ReleaseChip(out m_sLastError);

                actions = "Patch Succeeded";
            }
            catch (System.ApplicationException)
            {
                actions = "Patch Failed";
                result = E_FAIL;
            }
            catch (System.Exception)
            {
                actions = FormatErrorMsg();
                result = E_FAIL;
            }
            finally { 
                try
                {
                    String msgError;
                    pp.PSoC3_ReleaseChip(out msgError);
                }
                catch { }
            }
            AppendTextToLog("", actions, false);
            return result;
        }
    }
}
