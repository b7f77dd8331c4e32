/*
 * Runs each ClockProgrammerOperations job on a programmer with its first port open and the clock
 * board at I2C device 0. Each test then checks return codes, board state and log lines. xUnit
 * builds a fresh instance per test, so each test gets its own board, log and temp folder, and
 * Dispose deletes that folder. A device is selected with SetDevice, SetFamily and SetDBId before
 * any job. JEDEC input goes through SetLoadJedFile and Load, and Read, Program and Verify act on
 * the board's Chip bytes from 0x40.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using ClockProgrammerLibrary;
using PP_COM_Wrapper;
using Xunit;
using static ClockProgrammerLibrary.ClockProgrammerOperations;

namespace ClockProgrammerLibrary.Tests
{
    // Each job runs against the programmer stand-in, whose clock board sits at I2C address 0.
    public class ClockProgrammerOperationsTests : IDisposable
    {
        /// <summary>
        /// The bytes 1 to 12, sized to fill 0x40 to 0x4B.
        /// </summary>
        static readonly byte[] Data12 = Enumerable.Range(1, 12).Select(i => (byte)i).ToArray();

        readonly PSoCProgrammerCOM_ObjectClass pp = new PSoCProgrammerCOM_ObjectClass();
        readonly ClockBoard board;
        readonly ClockProgrammerOperations ops;
        readonly List<string> log = new List<string>();
        readonly string dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName;

        public ClockProgrammerOperationsTests()
        {
            pp.OpenPort(pp.Ports[0], out string error);
            board = (ClockBoard)pp.I2CDevices[0];
            ops = new ClockProgrammerOperations(pp);
            // Each log entry is stored as actions|results, so an assertion can target either
            // column by where it puts the bar.
            ops.Event_AppendTextToLog += (actions, results, showTime) => log.Add(actions + "|" + results);
            Select("CY5077", devicefamilyInfo.CY5077, deviceTypeInfo.OTP);
        }

        public void Dispose() => Directory.Delete(dir, true);

        void Select(string device, devicefamilyInfo family, deviceTypeInfo type)
        {
            ops.SetDevice(device);
            ops.SetFamily((int)family, (int)type);
            ops.SetDBId((int)family);
        }

        /// <summary>
        /// BitConverter gives 01-02-…; dropping the dashes matches the JedecData format, for
        /// example 0102.
        /// </summary>
        static string Hex(byte[] data) => BitConverter.ToString(data).Replace("-", "");

        // A JEDEC file of the device holding the data, assembled by the library's own Jedec class.
        string WriteJedec(string device, byte[] data)
        {
            var jedec = new Jedec();
            // Converts the bytes to a fuse bit string, which both the L field and the checksum are
            // built from.
            string bits = jedec.BitsToString(jedec.BytesToBits(data));
            var hash = new Hashtable { { "Config", "" }, { "QP", "" }, { "QF", "" }, { "G", "" },
                { "Comments", "# < Checksum: \r\n# s " + device + " \r\n# f 27 MHz\r\n" },
                { "LConfig", "L00512\r\n" + bits + "*\r\n" } };
            string text = null;
            // AssembleJedecInHash fills text through ref from the bits and the fields in hash.
            Jedec.AssembleJedecInHash(bits, ref text, hash);
            string path = Path.Combine(dir, device + ".jed");
            File.WriteAllText(path, text);
            return path;
        }

        int Load(string path)
        {
            ops.SetLoadJedFile(path);
            return ops.Load();
        }

        [Fact]
        public void Connect_checks_the_daughter_board()
        {
            Assert.Equal(S_OK, ops.Connect());
            Assert.Contains("Successfully connected to CY5077|", log);
            Assert.True(board.UsbLed && board.CheckLed);

            // A board reporting another family's id makes Connect fail and lights the error LED.
            board.DaughterBoardId = (int)devicefamilyInfo.CY5057;
            Assert.Equal(E_FAIL, ops.Connect());
            Assert.Contains("|Fail: Wrong Daughter Board is connected", log);
            Assert.True(board.ErrorLed);
        }

        [Fact]
        public void Disconnect_turns_the_usb_led_off()
        {
            ops.Connect();
            Assert.Equal(S_OK, ops.Disconnect());
            Assert.Contains("CY5077 successfully disconnected|", log);
            Assert.False(board.UsbLed);
        }

        [Fact]
        public void CheckSum_logs_the_fuse_checksum_of_the_chip()
        {
            board.Chip[0x40] = 0x01;
            board.Chip[0x4B] = 0x80;
            // The checksum is the byte sum, 0x01 + 0x80 = 0x81, printed as 0081.
            Assert.Equal(S_OK, ops.CheckSum());
            Assert.Contains("|Checksum of CY5077 : 0081", log);
        }

        [Fact]
        public void Load_takes_a_valid_jedec_file_and_keeps_it_when_the_next_is_tampered()
        {
            string path = WriteJedec("CY5077", Data12);
            Assert.Equal(S_OK, Load(path));
            Assert.Equal("CY5077", ops.m_ActiveJedec.deviceName);
            Assert.Equal(Hex(Data12), ops.m_ActiveJedec.JedecData);
            Assert.Contains("Frequency Information|27 MHz", log);
            Assert.Contains("Active JEDEC file set|" + path, log);

            // Changing only the device name in the text makes Load reject the file, and the
            // earlier JEDEC stays active.
            File.WriteAllText(path, File.ReadAllText(path).Replace("CY5077", "CY5057"));
            Assert.Equal(E_FAIL, Load(path));
            Assert.Contains("JEDEC file is Not Valid|" + path, log);
            Assert.Equal("CY5077", ops.m_ActiveJedec.deviceName);
        }

        [Fact]
        public void Load_takes_a_jedec_file_whose_fuse_bytes_sum_past_16_bits()
        {
            byte[] data = Enumerable.Repeat((byte)0xFF, 300).ToArray();
            string path = WriteJedec("CY5077", data);
            // 300 × 0xFF = 76500 = 0x12AD4. The C field holds its low 16 bits, 2AD4, and Load must
            // accept that.
            Assert.Contains("\r\nC2AD4*\r\n", File.ReadAllText(path));
            Assert.Equal(S_OK, Load(path));
            Assert.Equal(Hex(data), ops.m_ActiveJedec.JedecData);
        }

        [Fact]
        public void Read_prints_the_chip_map_and_reports_a_non_blank_otp_part()
        {
            Data12.CopyTo(board.Chip, 0x40);
            Assert.Equal(S_OK, ops.Read());
            Assert.Contains("|40 | 01 02 03 04 05 06 07 08 09 0A 0B 0C 00 00 00 00 ", log);
            // An OTP part that already holds data is reported as not blank.
            Assert.Contains("|The selected device is not blank!", log);
        }

        [Fact]
        public void Save_after_Read_loads_back_with_the_same_data()
        {
            Data12.CopyTo(board.Chip, 0x40);
            ops.Read();
            string path = Path.Combine(dir, "saved.jed");
            ops.SetSaveJedFile(path);
            Assert.Equal(S_OK, ops.Save());
            Assert.Contains("JEDEC file is saved|" + path, log);
            Assert.Equal(S_OK, Load(path));
            Assert.Equal(Hex(Data12), ops.m_ActiveJedec.JedecData);
        }

        [Fact]
        public void Program_burns_a_blank_otp_part_once()
        {
            Load(WriteJedec("CY5077", Data12));
            Assert.Equal(S_OK, ops.Program());
            // The 12 bytes land at 0x40 to 0x4B on the board.
            Assert.Equal(Data12, board.Chip.Skip(0x40).Take(12));
            Assert.Contains("|Pass: Verification", log);

            // A second Program fails the blank check, since the OTP part now holds data.
            Assert.Equal(E_FAIL, ops.Program());
            Assert.Contains("|Fail: Blank Check (014)", log);
        }

        [Fact]
        public void Verify_compares_the_chip_with_the_jedec_of_the_selected_device()
        {
            Load(WriteJedec("CY5077", Data12));
            Data12.CopyTo(board.Chip, 0x40);
            Assert.Equal(S_OK, ops.Verify());
            Assert.Contains("|Pass Verification", log);

            // Flipping bit 0 of 0x41 (0x02 to 0x03) is enough to cause a mismatch.
            board.Chip[0x41] ^= 1;
            Assert.Equal(E_FAIL, ops.Verify());
            Assert.Contains("|Fail: Data mismatch", log);

            // With CY5057 selected, the loaded CY5077 file no longer matches the device.
            Select("CY5057", devicefamilyInfo.CY5057, deviceTypeInfo.OTP);
            Assert.Equal(E_FAIL, ops.Verify());
            Assert.Contains("|Fail: Wrong Jedec File", log);
        }

        [Fact]
        public void Verify_passes_after_Program_of_the_outside_flexo_layout()
        {
            Select("FLEXO", devicefamilyInfo.CYFLEXO_OUTSIDE, deviceTypeInfo.MTP);
            // 0x18 + 0x09 = 33 bytes, valued 1 to 33, for the FLEXO layout on an MTP part.
            Load(WriteJedec("FLEXO", Enumerable.Range(1, 0x18 + 0x09).Select(i => (byte)i).ToArray()));
            Assert.Equal(S_OK, ops.Program());
            Assert.Equal(S_OK, ops.Verify());
        }
    }
}
