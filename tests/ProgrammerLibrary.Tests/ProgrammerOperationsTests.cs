/*
 * Tests ProgrammerOperations end to end against a PSoCProgrammerCOM_ObjectClass whose Socket holds
 * a TargetChip. Each test seeds the chip's flash, protection or config bytes, runs one operation,
 * then inspects those bytes again. Setup must run first: it opens the first port, builds the
 * operations object, routes every event into the shared lists and selects interface, acquire mode,
 * device and verification. WriteImage then builds an Intel HEX file and hands its path to the same
 * operations object. Results are judged by the 0 or -1 return code, by logged lines and by the
 * chip's memory.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using PP_COM_Wrapper;
using ProgrammerLibrary;
using Xunit;

public class ProgrammerOperationsTests : IDisposable
{
    /// <summary>
    /// Swd and Jtag are socket chips whose Jtag flag decides the interface in Setup. Gen1 is the
    /// socket chip in the refusal test; elsewhere it is a chosen device that differs from the
    /// socket's chip.
    /// </summary>
    const string Gen1 = "A0-16K", Swd = "A1-8K", Jtag = "B3-16K";
    /// <summary>
    /// xUnit builds a new instance for each test, so the GUID gives every test its own folder, and
    /// Dispose removes it with all hex files.
    /// </summary>
    readonly string dir = Path.Combine(Path.GetTempPath(), "ProgrammerLibraryTests" + Guid.NewGuid().ToString("N"));
    readonly PSoCProgrammerCOM_ObjectClass pp = new PSoCProgrammerCOM_ObjectClass();
    ProgrammerOperations ops;
    /// <summary>
    /// Each entry is the action text joined directly to the result text, so assertions compare
    /// against strings such as "EraseAll Succeeded".
    /// </summary>
    readonly List<string> log = new List<string>();
    /// <summary>
    /// Only the second column of each row is kept; for Read these are the protection map and flash
    /// dump lines.
    /// </summary>
    readonly List<string> logRange = new List<string>();
    /// <summary>
    /// These lists are cleared only where a test clears them. A second Setup in the same test
    /// subscribes a new object to the same lists, so the entries accumulate.
    /// </summary>
    readonly List<int> progress = new List<int>(), power = new List<int>(), igenCodes = new List<int>();
    string chipName;

    public ProgrammerOperationsTests()
    {
        Directory.CreateDirectory(dir);
    }

    public void Dispose()
    {
        Directory.Delete(dir, true);
    }

    /// <summary>The programmer with a blank chip of socketDevice, driven by ProgrammerOperations set up for device.</summary>
    ProgrammerOperations Setup(string socketDevice, string device = null, bool strict = true)
    {
        // The socket chip is replaced before anything is opened, so each Setup starts from a blank
        // chip of that device.
        pp.Socket = new TargetChip(socketDevice);
        string error;
        pp.OpenPort(pp.Ports[0], out error);
        // The parameterless constructor keeps the hex-file check that
        // StrictCheckRefusesAHexFileOfAnotherChipOrRevision relies on. Passing pp leaves the check
        // off, and SetPPCOM is still called in both cases.
        ops = strict ? new ProgrammerOperations() : new ProgrammerOperations(pp);
        ops.SetPPCOM(pp);
        ops.Event_AppendTextToLog += (actions, results, showTime) => log.Add(actions + results);
        ops.Event_AppendRangeToLog += rows => logRange.AddRange(rows.Select(r => r[1]));
        // Stored as a percentage with integer division, for example value 32 of max 64 gives 50.
        // Tests expect the final report to be 100.
        ops.Event_UpdateProgressBar += (value, max) => progress.Add(value * 100 / max);
        ops.Event_UpdatePowerStatus += p => power.Add(p);
        ops.Event_UpdateChipName += (family, name) => chipName = family + "/" + name;
        ops.Event_IGenProg += (code, parameters) => igenCodes.Add(code);
        // The interface follows the socket's chip even when a different device name is chosen
        // below.
        ops.SetProtocol(pp.Socket.Device.Jtag ? enumInterfaces.IF_JTAG : enumInterfaces.IF_SWD);
        ops.SetAcquireMode("Power");
        // A device that differs from socketDevice lets tests provoke the "does not match chosen
        // Device" path.
        ops.SetDevice(device ?? socketDevice);
        ops.SetVerification(true);
        return ops;
    }

    static byte[] Pattern(int size, int seed)
    {
        // With seed 2 the first bytes are 0x02, 0x09, 0x10, 0x17, matching the dump Read logs. The
        // i / 256 term shifts each 256-byte run by one, because i * 7 alone repeats its low byte
        // every 256 bytes.
        return Enumerable.Range(0, size).Select(i => (byte)(i * 7 + seed + i / 256)).ToArray();
    }

    /// <summary>An Intel HEX file of (base address, bytes) regions; set as the operations' hex file.</summary>
    string WriteHex(params object[] regions)
    {
        var text = new StringBuilder();
        for (int r = 0; r < regions.Length; r += 2)
        {
            // Addresses are unboxed as uint, so callers must pass 0u or uint constants; a boxed
            // int 0 would throw InvalidCastException here.
            uint address = (uint)regions[r];
            byte[] data = (byte[])regions[r + 1];
            for (int i = 0; i < data.Length; i += 16, address += 16)
            {
                // A type 4 record carries the upper 16 address bits. It is written at the start of
                // each region and again whenever a data line starts on a 64 KB boundary, for
                // example at 0x10000. An empty region writes no records at all.
                if (i == 0 || (address & 0xFFFF) == 0)
                    Record(text, 4, 0, new[] { (byte)(address >> 24), (byte)(address >> 16) });
                // Data records hold at most 16 bytes, and the last one of a region is shorter when
                // its length is not a multiple of 16.
                Record(text, 0, (int)(address & 0xFFFF), data.Skip(i).Take(16).ToArray());
            }
        }
        Record(text, 1, 0, new byte[0]);
        // The name depends only on the number of arguments, so a second image with the same region
        // count overwrites the first file.
        string path = Path.Combine(dir, "image" + regions.Length + ".hex");
        File.WriteAllText(path, text.ToString());
        ops.SetHexFile(path);
        return path;
    }

    static void Record(StringBuilder text, int type, int address, byte[] data)
    {
        // The record is count, address high, address low, type, then the data. The checksum is the
        // two's complement of the low byte of their sum, so the end record 00 00 00 01 sums to 1
        // and gets FF, giving ":00000001FF".
        byte[] record = new byte[] { (byte)data.Length, (byte)(address >> 8), (byte)address, (byte)type }.Concat(data).ToArray();
        text.Append(':').Append(BitConverter.ToString(record).Replace("-", ""))
            .AppendLine(((byte)-record.Sum(b => b)).ToString("X2"));
    }

    /// <summary>
    /// The user NVL bytes end in 0x00, which appears in the " Data: 11 22 33 00 " line that Read
    /// logs.
    /// </summary>
    static readonly byte[] NvlUser = { 0x11, 0x22, 0x33, 0x00 }, NvlWo = { 0xAA, 0xBB, 0xCC, 0xDD };

    /// <summary>A full image for the chip: flash, and for a JTAG chip its config bytes, NVL arrays and JTAG ID.</summary>
    void WriteImage(byte[] flash, byte[] protection = null, byte[] meta = null)
    {
        // An SWD chip only needs flash and protection regions. A null protection becomes an empty
        // region, which writes no records.
        if (!pp.Socket.Device.Jtag)
            WriteHex(0u, flash, HexFile.ProtectionBase, protection ?? new byte[0]);
        else
            WriteHex(0u, flash, HexFile.ConfigBase, Pattern(flash.Length / 8, 3), HexFile.NvlUserBase, NvlUser,
                HexFile.NvlWoBase, NvlWo, HexFile.ProtectionBase, protection ?? new byte[0],
                HexFile.MetaBase, meta ?? pp.Socket.Id.Concat(new byte[] { 0, 0 }).ToArray());
    }

    [Fact]
    public void UpgradeFirmwareWritesAndVerifiesEveryBlock()
    {
        Setup(Swd);
        // Seed 1 makes the new firmware differ from what the programmer holds, so the flash
        // comparison shows every block was written.
        pp.Firmware = Pattern(pp.Firmware.Length, 1);
        Assert.Equal(0, ops.UpgradeFirmware());
        Assert.Equal(pp.Firmware, pp.ProgrammerFlash);
        Assert.Equal(100, progress.Last());
        Assert.Equal("Succeeded", log.Last());
    }

    [Theory]
    [InlineData(Swd)]
    [InlineData(Jtag)]
    public void CheckSumMatchesTheHexFile(string device)
    {
        Setup(device);
        byte[] flash = Pattern(pp.Socket.Flash.Length, 5);
        flash.CopyTo(pp.Socket.Flash, 0);
        WriteImage(flash);
        Assert.Equal(0, ops.CheckSum());
        // The checksum is the byte sum truncated to 16 bits, which is why the expected value is
        // cast to ushort.
        Assert.Equal((ushort)flash.Sum(b => b), ops.m_usChecksum);
        Assert.Equal("Matches HEX file", log.Last());

        // Changing one flash byte is enough for the same hex file to give -1.
        pp.Socket.Flash[10]++;
        Assert.Equal(-1, ops.CheckSum());
        Assert.Equal("Mismatches with HEX file", log.Last());
    }

    [Fact]
    public void ReadGetsTheFlashAndItsProtection()
    {
        Setup(Swd);
        Pattern(pp.Socket.Flash.Length, 2).CopyTo(pp.Socket.Flash, 0);
        // Protection uses two bits per block, four blocks per byte. 0x0C sets bits 2 and 3 of byte
        // 0, and the map shows that block as W.
        pp.Socket.Protection[0] = 0x0C;     // block 1: code 3
        Assert.Equal(0, ops.Read());
        Assert.Equal(pp.Socket.Flash, ops.m_baFlashImage);
        Assert.Contains("0000: U W U U U U U U U U U U U U U U", logRange);
        Assert.Contains("0040: xx xx xx xx xx xx xx xx xx xx xx xx xx xx xx xx", logRange);
        Assert.Contains("0000: 02 09 10 17 1e 25 2c 33 3a 41 48 4f 56 5d 64 6b", logRange);
        // Every power status reported during Read was 1.
        Assert.Equal(new[] { 1 }, power.Distinct());
    }

    [Fact]
    public void ReadGetsTheFlashArraysAndUserNvl()
    {
        Setup(Jtag);
        Pattern(pp.Socket.Flash.Length, 2).CopyTo(pp.Socket.Flash, 0);
        Pattern(pp.Socket.Config.Length, 4).CopyTo(pp.Socket.Config, 0);
        NvlUser.CopyTo(pp.Socket.NvlUser, 0);
        Assert.Equal(0, ops.Read());
        // Single() also asserts that this one-bank chip yields exactly one flash array and one NVL
        // array.
        Assert.Equal(pp.Socket.Flash, ops.m_arraysFlash.Single().userFlash);
        Assert.Equal(pp.Socket.Config, ops.m_arraysFlash.Single().configFlash);
        Assert.Equal(NvlUser, ops.m_arraysNVL.Single().data);
        Assert.Contains("   Data: 11 22 33 00 ", log);
    }

    [Theory]
    [InlineData(Swd)]
    [InlineData(Jtag)]
    public void ProgramThenVerify(string device)
    {
        Setup(device);
        byte[] flash = Pattern(pp.Socket.Flash.Length, 9);
        // 0x30 puts code 3 in bits 4 and 5 of the first protection byte, which is block 2, as
        // ProtectionOf(2) confirms.
        WriteImage(flash, new byte[] { 0x30 });     // block (row) 2 write-protected
        Assert.Equal(0, ops.Program());
        Assert.Equal("Programming Succeeded", log.Last());
        Assert.Equal(flash, pp.Socket.Flash);
        Assert.Equal(3, pp.Socket.ProtectionOf(2));
        if (pp.Socket.Device.Jtag)
        {
            Assert.Equal(Pattern(flash.Length / 8, 3), pp.Socket.Config);
            Assert.Equal(NvlUser, pp.Socket.NvlUser);
            Assert.Equal(NvlWo, pp.Socket.NvlWo);
            // Only the set of distinct event codes is compared, so their order and repeats are not
            // checked.
            Assert.Equal(new[] { 1, 2, 3, 4, 5, 7 }, igenCodes.Distinct());
        }

        // The log is cleared so Verify's summary lines are not confused with Program's.
        log.Clear();
        Assert.Equal(0, ops.Verify());
        Assert.Equal("Succeeded", log.Last());
        Assert.Contains(" Protected Blocks:    1", log);

        // Offset RowSize * 5 + 1 lies in row 5, so Verify must report block 5 as the first
        // failure.
        pp.Socket.Flash[pp.Socket.Device.RowSize * 5 + 1] ^= 0xFF;
        Assert.Equal(-1, ops.Verify());
        Assert.Contains(" Failed Blocks:       1     First Failed Block: 5", log);
        Assert.Equal("Failed", log.Last());
    }

    [Fact]
    public void ProgramWithAutomaticChipDetectionTakesTheSocketsDevice()
    {
        // The socket holds A1-8K while A0-16K is chosen, so plain Program must fail on the ID
        // check.
        Setup(Swd, Gen1);
        WriteImage(Pattern(pp.Socket.Flash.Length, 1));
        Assert.Equal(-1, ops.Program());
        Assert.Contains("Acquired Device \"Silicon: 003A, Family/Die: 51, Major Rev: B\" does not match chosen Device", log);

        ops.SetAutoChipDetection(true);
        Assert.Equal(0, ops.Program());
        // The chip name event reports family and name, and the test joins them with a slash.
        Assert.Equal("A1/A1-8K", chipName);
        Assert.Contains("Automatically Detected Device: A1-8K", log);
    }

    [Theory]
    [InlineData(Swd)]
    [InlineData(Jtag)]
    public void EraseAllLeavesABlankChip(string device)
    {
        Setup(device);
        Pattern(pp.Socket.Flash.Length, 1).CopyTo(pp.Socket.Flash, 0);
        Assert.Equal(0, ops.EraseAll());
        Assert.Equal("EraseAll Succeeded", log.Last());
        Assert.All(pp.Socket.Flash, b => Assert.Equal(0, b));
    }

    [Theory]
    [InlineData(Swd, 64)]
    [InlineData(Jtag, 256)]
    public void EraseBlockErasesThatBlockOnly(string device, int rowSize)
    {
        Setup(device);
        byte[] flash = Pattern(pp.Socket.Flash.Length, 1);
        flash.CopyTo(pp.Socket.Flash, 0);
        // Block 3 of bank 0. The expected image is the seeded pattern with that one row zeroed: 64
        // bytes at offset 192 for SWD, 256 bytes at 768 for JTAG.
        Assert.Equal(0, ops.EraseBlock(3, 0));
        Assert.Contains(log.Last(), new[] { "EraseBlock Succeeded", "EraseRow Succeeded" });
        Array.Clear(flash, 3 * rowSize, rowSize);
        Assert.Equal(flash, pp.Socket.Flash);
    }

    [Theory]
    [InlineData(Swd)]
    [InlineData(Jtag)]
    public void PatchRewritesTheDistinctBlocks(string device)
    {
        Setup(device);
        byte[] flash = Pattern(pp.Socket.Flash.Length, 1);
        WriteImage(flash);
        flash.CopyTo(pp.Socket.Flash, 0);
        // One flipped byte in row 4 is the only difference. For JTAG the config bytes are
        // preloaded to match the image, so Patch must find exactly one distinct block.
        pp.Socket.Flash[pp.Socket.Device.RowSize * 4] ^= 0x55;
        if (pp.Socket.Device.Jtag) Pattern(flash.Length / 8, 3).CopyTo(pp.Socket.Config, 0);
        Assert.Equal(0, ops.Patch());
        Assert.Equal("Patch Succeeded", log.Last());
        Assert.Contains(" Distinct  Blocks:    1", log);
        Assert.Equal(flash, pp.Socket.Flash);
    }

    [Fact]
    public void PatchRewritesADistinctRowOfTheSecondArray()
    {
        Setup(Jtag);
        DeviceEntry b3 = pp.Socket.Device;      // the same chip as two arrays of 32 rows
        // The same flash size is split into two banks of 32 rows. Flipping row 32 + 4 puts the
        // change in row 4 of the second array.
        pp.Socket.Device = new DeviceEntry { Name = b3.Name, Family = b3.Family, FamilyCode = b3.FamilyCode, Pins = b3.Pins,
            FlashSize = b3.FlashSize, SiliconIDs = b3.SiliconIDs, RowSize = b3.RowSize, Banks = 2, RowsPerBank = 32 };
        byte[] flash = Pattern(pp.Socket.Flash.Length, 1);
        WriteImage(flash);
        flash.CopyTo(pp.Socket.Flash, 0);
        Pattern(flash.Length / 8, 3).CopyTo(pp.Socket.Config, 0);
        pp.Socket.Flash[b3.RowSize * (32 + 4)] ^= 0x55;
        Assert.Equal(0, ops.Patch());
        Assert.Contains(" Distinct  Blocks:    1", log);
        Assert.Equal(flash, pp.Socket.Flash);
    }

    [Theory]
    [InlineData(Swd, "A1", 8192)]
    [InlineData(Jtag, "B3", 16384)]
    public void GetSocketChipFindsTheDevice(string device, string family, int flashSize)
    {
        // Gen1 is chosen on purpose: the reported family, name and size must come from the
        // socket's chip, not from the chosen device.
        Setup(device, Gen1);
        string familyName, deviceName;
        int size;
        Assert.Equal(0, ops.GetSocketChip(out familyName, out deviceName, out size));
        Assert.Equal(new object[] { family, device, flashSize }, new object[] { familyName, deviceName, size });

        // With no chip in the socket the call returns -1 and reports "Not Detected" as the name.
        pp.Socket = null;
        Assert.Equal(-1, ops.GetSocketChip(out familyName, out deviceName, out size));
        Assert.Equal("Not Detected", deviceName);
    }

    [Theory]
    [InlineData(Swd, 0)]
    [InlineData(Jtag, 2)]
    public void GetSiliconIdReadsTheIdAndRevision(string device, int revision)
    {
        Setup(device);
        // The JTAG chip's revision is expected to follow the value stored at this IO address,
        // while the SWD chip reports 0.
        pp.Socket.IO[0x46EC] = 2;
        byte[] id;
        int revisionID;
        Assert.Equal(0, ops.GetSiliconId(out id, out revisionID));
        Assert.Equal(pp.Socket.Id, id);
        Assert.Equal(revision, revisionID);
    }

    [Fact]
    public void ProgramDebuggerNeedsAnAcquiredChip()
    {
        Setup(Jtag);
        WriteImage(Pattern(pp.Socket.Flash.Length, 1));
        // Without power and acquire the call fails and raises only code 100.
        Assert.Equal(-1, ops.PSoC3_Program_Debugger());
        Assert.Equal(new[] { 100 }, igenCodes);

        string error;
        pp.PowerOn(out error);
        pp.PSoC3_Acquire(out error);
        Assert.Equal(0, ops.PSoC3_Program_Debugger());
        Assert.Equal(7, igenCodes.Last());
    }

    [Fact]
    public void ProgramCoreProgramsAnAcquiredChip()
    {
        Setup(Jtag);
        byte[] flash = Pattern(pp.Socket.Flash.Length, 1);
        WriteImage(flash);
        string error;
        pp.PowerOn(out error);
        pp.PSoC3_Acquire(out error);
        Assert.Equal(0, ops.PSoC3_Program_Core());
        Assert.Equal(flash, pp.Socket.Flash);
        // Unlike Program, this run raises no code 1; codes 2 to 7 are expected, without 6.
        Assert.Equal(new[] { 2, 3, 4, 5, 7 }, igenCodes.Distinct());
    }

    [Fact]
    public void HexImageMustMatchTheDeviceFlashSize()
    {
        Setup(Swd);
        // A 4096-byte image against the 8192-byte flash of A1-8K; Program, Verify and Patch must
        // each refuse, and the chip must stay blank.
        WriteImage(Pattern(4096, 1));
        Assert.Equal(-1, ops.Program());
        Assert.Contains("Device flash size does not match HEX file", log);
        Assert.Equal(-1, ops.Verify());
        Assert.Equal("FAILED! Mismatch of Hex File and Device's Flash. Hex File Size = 4096, Flash Size = 8192", log.Last());
        Assert.Equal(-1, ops.Patch());
        Assert.All(pp.Socket.Flash, b => Assert.Equal(0, b));
    }

    [Fact]
    public void FirstGenerationChipsRefuseEraseAllAndEraseBlock()
    {
        Setup(Gen1);
        Assert.Equal(-1, ops.EraseAll());
        Assert.Contains("Acquired device is not supported by EraseAll operation", log);
        Assert.Equal(-1, ops.EraseBlock(0, 0));
        Assert.Contains("Acquired device is not supported by EraseBlock operation", log);
    }

    [Fact]
    public void ProgrammerWithoutTheFamilysCapabilityRefusesTheDevice()
    {
        Setup(Jtag);
        // The capability byte is overwritten before Program, so the refusal happens before any
        // flash write.
        pp.Capabilities[3] = 0x01;      // first-generation chips only
        WriteImage(Pattern(pp.Socket.Flash.Length, 1));
        Assert.Equal(-1, ops.Program());
        Assert.Equal("FAILED! Selected device B3-16K is not supported by this programmer", log.Last());
        Assert.All(pp.Socket.Flash, b => Assert.Equal(0, b));
    }

    [Fact]
    public void EraseBlockOutOfRangeFails()
    {
        Setup(Swd);
        // SWD has 8192 / 64 = 128 blocks, numbered 0 to 127, so block 128 and bank 1 are both
        // rejected in a single call.
        Assert.Equal(-1, ops.EraseBlock(128, 1));
        Assert.Contains(" BlockID is out of range", log);
        Assert.Contains(" BankID is out of range", log);
        Assert.Equal("EraseBlock Failed", log.Last());

        // JTAG has 16384 / 256 = 64 rows, so row 64 is out of range. The log still holds the SWD
        // lines from the first Setup.
        Setup(Jtag);
        Assert.Equal(-1, ops.EraseBlock(64, 0));
        Assert.Contains(" RowID is out of range", log);
    }

    [Fact]
    public void EraseBlockLeavesAWriteProtectedBlock()
    {
        Setup(Swd);
        Pattern(pp.Socket.Flash.Length, 1).CopyTo(pp.Socket.Flash, 0);
        // Byte 1 of the protection map covers blocks 4 to 7, and 0x02 gives block 4 code 2.
        pp.Socket.Protection[1] = 0x02;     // block 4: code 2
        byte[] flash = (byte[])pp.Socket.Flash.Clone();
        Assert.Equal(-1, ops.EraseBlock(4, 0));
        Assert.Contains(" Block is not Erased. It is Write/Erase Protected", log);
        Assert.Equal(flash, pp.Socket.Flash);
    }

    [Fact]
    public void StrictCheckRefusesAHexFileOfAnotherChipOrRevision()
    {
        Setup(Jtag);
        byte[] flash = Pattern(pp.Socket.Flash.Length, 1);
        // Meta bytes that are not this chip's ID make the strict check refuse the image before the
        // chip is written.
        WriteImage(flash, null, new byte[] { 0x0E, 0x13, 0x40, 0x69 });
        Assert.Equal(-1, ops.Program());
        Assert.Contains("ERROR! -->The hex file does not match with the acquired device, please check the device", log);
        Assert.All(pp.Socket.Flash, b => Assert.Equal(0, b));

        // The matching ID with different trailing bytes passes the ID check but fails the revision
        // check, and a debug-mode warning is also logged.
        WriteImage(flash, null, pp.Socket.Id.Concat(new byte[] { 5, 1 }).ToArray());
        Assert.Equal(-1, ops.Program());
        Assert.Contains("ERROR!--->The hex file was built for silicon revision *A, but the acquired device is revision ES1.", log);
        Assert.Contains(log, line => line.StartsWith("WARNING!--->Debug mode enabled"));

        Setup(Jtag, null, false);     // the constructor with the COM object leaves the check off
        WriteImage(flash, null, new byte[] { 0x0E, 0x13, 0x40, 0x69 });
        Assert.Equal(0, ops.Program());
    }
}
