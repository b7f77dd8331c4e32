// Stand-in for the device programmer's chip programming (part of the PP_COM_Wrapper stand-in): it simulates
// the chip in the programmer's socket, a blank TargetChip of a database device (see DeviceDatabase.cs), and
// programs it from the hex file ReadHexFile loaded (see HexFile.cs). First-generation chips are worked on in
// blocks of banks after Acquire, JTAG chips (PSoC3_*) in rows of flash arrays after PSoC3_Acquire.
using System;
using System.Collections.Generic;

namespace PP_COM_Wrapper
{
    public partial class PSoCProgrammerCOM_ObjectClass
    {
        /// <summary>The chip in the socket (null: an empty socket).</summary>
        public TargetChip Socket = new TargetChip("A1-8K");
        /// <summary>"Power" powers the target when acquiring; "Reset" and "Power Detect" need it powered.</summary>
        public string AcquireMode = "Reset";
        public bool Acquired;
        public int Bank;
        public int ChipType;
        public int AutoReset;
        public int DebugPortMode;
        public uint[] JtagChain;
        public int JtagSelectedDevice;

        /// <summary>Checks that the socket's chip of the given kind is acquired.</summary>
        int Ready(bool jtag, out string strError)
        {
            if (OpenedPort == null) return NotOpen(out strError);
            if (!Acquired || Socket.Device.Jtag != jtag) return Fail("The chip is not acquired", out strError);
            return Ok(out strError);
        }

        int AcquireChip(bool jtag, out string strError)
        {
            Acquired = false;
            if (OpenedPort == null) return NotOpen(out strError);
            if (AcquireMode == "Power") Powered = true;
            if (!Powered) return Fail("The target is not powered", out strError);
            if (Socket == null || Socket.Device.Jtag != jtag) return Fail("No device acquired", out strError);
            Acquired = true;
            Bank = 0;
            return Ok(out strError);
        }

        public virtual int SetAcquireMode(string mode, out string strError)
        {
            if (OpenedPort == null) return NotOpen(out strError);
            if (mode != "Reset" && mode != "Power" && mode != "Power Detect") return Fail("Unknown acquire mode " + mode, out strError);
            AcquireMode = mode;
            return Ok(out strError);
        }

        public virtual int SetChipType(int familyID, out string strError)
        {
            if (OpenedPort == null) return NotOpen(out strError);
            ChipType = familyID;
            return Ok(out strError);
        }

        public virtual int SetAutoReset(int mode, out string strError)
        {
            if (OpenedPort == null) return NotOpen(out strError);
            AutoReset = mode;
            return Ok(out strError);
        }

        public virtual int Acquire(out string strError)
        {
            return AcquireChip(false, out strError);
        }

        public virtual int PSoC3_Acquire(out string strError)
        {
            return AcquireChip(true, out strError);
        }

        public virtual int ReleaseChip(out string strError)
        {
            Acquired = false;
            return Ok(out strError);
        }

        public virtual int PSoC3_ReleaseChip(out string strError)
        {
            return ReleaseChip(out strError);
        }

        // ---- First-generation chips: Banks banks of RowsPerBank blocks ----

        public virtual int GetSiliconId(out object siliconID, out string strError)
        {
            siliconID = new byte[0];
            if (Ready(false, out strError) < 0) return E_FAIL;
            siliconID = Socket.Id.Clone();
            return S_OK;
        }

        public virtual int Calibrate(int calibrateIndex, out string strError)
        {
            return Ready(false, out strError);
        }

        /// <summary>The geometry of the socket's chip; also for JTAG chips (arrays as banks, rows as blocks).</summary>
        public virtual int GetFlashCharacteristics(out int blockSize, out int banks, out int blocksPerBank, out string strError)
        {
            blockSize = banks = blocksPerBank = 0;
            if (Socket == null) return Fail("The socket is empty", out strError);
            blockSize = Socket.Device.RowSize;
            banks = Socket.Device.Banks;
            blocksPerBank = Socket.Device.RowsPerBank;
            return Ok(out strError);
        }

        public virtual int SetBank(int bank, out string strError)
        {
            if (Ready(false, out strError) < 0) return E_FAIL;
            if (bank < 0 || bank >= Socket.Device.Banks) return Fail("Bank " + bank + " does not exist", out strError);
            Bank = bank;
            return S_OK;
        }

        /// <summary>The index of a block over all banks (or a row over all arrays), or -1 when out of range.</summary>
        int BlockIndex(bool jtag, int bank, int block, out string strError)
        {
            if (Ready(jtag, out strError) < 0) return -1;
            if (bank < 0 || bank >= Socket.Device.Banks || block < 0 || block >= Socket.Device.RowsPerBank)
            {
                Fail((jtag ? "Array " : "Bank ") + bank + (jtag ? ", row " : ", block ") + block + " does not exist", out strError);
                return -1;
            }
            return bank * Socket.Device.RowsPerBank + block;
        }

        int ProtectedBlock(int index, out string strError)
        {
            if (Socket.ProtectionOf(index) != 0) return Fail("Block " + index + " is protected", out strError);
            return Ok(out strError);
        }

        public virtual int ReadBlock(int blockID, out object data, out int sscResult, out string strError)
        {
            return ReadBlock1(Bank, blockID, out data, out sscResult, out strError);
        }

        public virtual int ReadBlock1(int bank, int blockID, out object data, out int sscResult, out string strError)
        {
            data = new byte[0];
            sscResult = 0;
            int index = BlockIndex(false, bank, blockID, out strError);
            if (index < 0) return E_FAIL;
            data = HexFile.Slice(Socket.Flash, index * Socket.Device.RowSize, Socket.Device.RowSize);
            return S_OK;
        }

        public virtual int WriteBlock(int blockID, object block, out int sscResult, out string strError)
        {
            sscResult = 0;
            int index = BlockIndex(false, Bank, blockID, out strError);
            if (index < 0 || ProtectedBlock(index, out strError) < 0) return E_FAIL;
            Socket.Write(index, ToBytes(block));
            return S_OK;
        }

        /// <summary>Writes block hexBlockID of the hex file's flash into block flashBlockID of the bank set.</summary>
        public virtual int WriteBlockFromHex(int hexBlockID, int flashBlockID, out int sscResult, out string strError)
        {
            sscResult = 0;
            int index = BlockIndex(false, Bank, flashBlockID, out strError);
            if (index < 0 || ProtectedBlock(index, out strError) < 0) return E_FAIL;
            if (Hex == null) return Fail("No hex file is loaded", out strError);
            Socket.Write(index, HexRow(hexBlockID, false));
            return S_OK;
        }

        /// <summary>Row (block) index of the hex file: its user bytes, with config also its ECC/config bytes.</summary>
        byte[] HexRow(int index, bool config)
        {
            int rowSize = Socket.Device.RowSize;
            byte[] row = HexFile.Slice(Hex.Flash, index * rowSize, rowSize);
            if (!config) return row;
            Array.Resize(ref row, rowSize * 9 / 8);
            HexFile.Slice(Hex.Config, index * rowSize / 8, rowSize / 8).CopyTo(row, rowSize);
            return row;
        }

        bool RowMatchesHex(int index, bool config)
        {
            byte[] row = Socket.Row(index, config), hexRow = HexRow(index, config);
            for (int i = 0; i < row.Length; i++)
                if (row[i] != hexRow[i]) return false;
            return true;
        }

        public virtual int EraseBlock(int blockID, out int sscResult, out string strError)
        {
            int index = BlockIndex(false, Bank, blockID, out strError);
            sscResult = 0;
            if (index < 0 || ProtectedBlock(index, out strError) < 0) return E_FAIL;
            Socket.Write(index, new byte[Socket.Device.RowSize]);
            return S_OK;
        }

        /// <summary>sscResult: 1 when the block is protected and so left as it is, else 0.</summary>
        public virtual int EraseBlock1(int blockID, int bank, out int sscResult, out string strError)
        {
            int index = BlockIndex(false, bank, blockID, out strError);
            sscResult = 0;
            if (index < 0) return E_FAIL;
            if (Socket.ProtectionOf(index) != 0)
                sscResult = 1;
            else
                Socket.Write(index, new byte[Socket.Device.RowSize]);
            return S_OK;
        }

        /// <summary>verResult: 1 when the flash block hexBlockID (counted over all banks) equals the hex file's.</summary>
        public virtual int VerifyBlockFromHex(int hexBlockID, out int verResult, out string strError)
        {
            verResult = 0;
            if (Ready(false, out strError) < 0) return E_FAIL;
            int index = BlockIndex(false, hexBlockID / Socket.Device.RowsPerBank, hexBlockID % Socket.Device.RowsPerBank, out strError);
            if (index < 0) return E_FAIL;
            if (Hex == null) return Fail("No hex file is loaded", out strError);
            verResult = RowMatchesHex(index, false) ? 1 : 0;
            return S_OK;
        }

        /// <summary>Erases the flash and its protection.</summary>
        public virtual int EraseAll(out string strError)
        {
            if (Ready(false, out strError) < 0) return E_FAIL;
            Socket.Erase();
            return S_OK;
        }

        public virtual int ReadProtection(int bank, out object block, out int sscResult, out string strError)
        {
            block = new byte[0];
            sscResult = 0;
            int index = BlockIndex(false, bank, 0, out strError);
            if (index < 0) return E_FAIL;
            block = HexFile.Slice(Socket.Protection, index / 4, Socket.Device.RowsPerBank / 4);
            return S_OK;
        }

        /// <summary>Sets the protection from the hex file's protection region.</summary>
        public virtual int ProtectAll(out string strError)
        {
            return Protect(false, out strError);
        }

        public virtual int VerifyProtect(out string strError)
        {
            return VerifyProtection(false, out strError);
        }

        int Protect(bool jtag, out string strError)
        {
            if (Ready(jtag, out strError) < 0) return E_FAIL;
            if (Hex == null) return Fail("No hex file is loaded", out strError);
            Socket.Protection = HexFile.Slice(Hex.Protection, 0, Socket.Protection.Length);
            return S_OK;
        }

        int VerifyProtection(bool jtag, out string strError)
        {
            if (Ready(jtag, out strError) < 0) return E_FAIL;
            if (Hex == null) return Fail("No hex file is loaded", out strError);
            byte[] expected = HexFile.Slice(Hex.Protection, 0, Socket.Protection.Length);
            for (int i = 0; i < expected.Length; i++)
                if (expected[i] != Socket.Protection[i]) return Fail("The protection differs from the hex file's", out strError);
            return S_OK;
        }

        /// <summary>The 16-bit sum of the first blockID blocks; blockID 0 sums the whole flash.</summary>
        public virtual int checksum(int blockID, out ushort checksum, out string strError)
        {
            checksum = 0;
            if (Ready(false, out strError) < 0) return E_FAIL;
            checksum = (ushort)HexFile.Sum(Socket.Flash, 0, blockID == 0 ? Socket.Flash.Length : blockID * Socket.Device.RowSize);
            return S_OK;
        }

        // ---- JTAG chips: Banks flash arrays (IDs 0..) of RowsPerBank rows, NVL arrays, IO registers ----

        public const int NvlUserArray = 0x80, NvlWoArray = 0xF8;

        public virtual int JTAG_EnumerateDevices(out object devices, out string strError)
        {
            devices = new string[0];
            if (OpenedPort == null) return NotOpen(out strError);
            if (Socket != null && Socket.Device.Jtag) devices = new[] { DeviceEntry.IdText(Socket.Id) };
            return Ok(out strError);
        }

        /// <summary>IrDr: uint[], a device's IR length in the high 16 bits and DR length in the low ones.</summary>
        public virtual int PSoC3_SetJtagChainConfig(byte selectedDevice, object IrDr, out string strError)
        {
            if (OpenedPort == null) return NotOpen(out strError);
            uint[] chain = (uint[])IrDr;
            if (selectedDevice >= chain.Length) return Fail("Device " + selectedDevice + " is not on the chain", out strError);
            JtagChain = chain;
            JtagSelectedDevice = selectedDevice;
            return Ok(out strError);
        }

        public virtual int PSoC3_GetJtagID(out object jtagID, out string strError)
        {
            jtagID = new byte[0];
            if (Ready(true, out strError) < 0) return E_FAIL;
            jtagID = Socket.Id.Clone();
            return S_OK;
        }

        public virtual int PSoC3_InitChip(out string strError)
        {
            return Ready(true, out strError);
        }

        public virtual int PSoC3_DebugPortConfig(int transferMode, out string strError)
        {
            if (Ready(true, out strError) < 0) return E_FAIL;
            DebugPortMode = transferMode;
            return S_OK;
        }

        public virtual int PSoC3_ReadIO(int baseAddr, out int data, out string strError)
        {
            data = 0;
            if (Ready(true, out strError) < 0) return E_FAIL;
            Socket.IO.TryGetValue(baseAddr, out data);
            return S_OK;
        }

        public virtual int PSoC3_WriteIO(int baseAddr, int data, out string strError)
        {
            if (Ready(true, out strError) < 0) return E_FAIL;
            Socket.IO[baseAddr] = data;
            return S_OK;
        }

        /// <summary>arrays: int[2, K], row 0 the array IDs, row 1 their sizes in bytes (a flash array's without ECC).</summary>
        public virtual int PSoC3_GetSonosArrays(enumSonosArrays arrayGroup, out object arrays, out string strError)
        {
            arrays = new int[2, 0];
            if (Ready(true, out strError) < 0) return E_FAIL;
            var list = new List<int[]>();
            if ((arrayGroup & enumSonosArrays.ARRAY_FLASH) != 0)
                for (int i = 0; i < Socket.Device.Banks; i++) list.Add(new[] { i, Socket.Device.RowsPerBank * Socket.Device.RowSize });
            if ((arrayGroup & enumSonosArrays.ARRAY_NVL_USER) != 0) list.Add(new[] { NvlUserArray, Socket.NvlUser.Length });
            if ((arrayGroup & enumSonosArrays.ARRAY_NVL_WO_LATCHES) != 0) list.Add(new[] { NvlWoArray, Socket.NvlWo.Length });
            var table = new int[2, list.Count];
            for (int i = 0; i < list.Count; i++)
            {
                table[0, i] = list[i][0];
                table[1, i] = list[i][1];
            }
            arrays = table;
            return S_OK;
        }

        public virtual int PSoC3_GetFlashArrayInfo(int arrayID, out int rowSize, out int rowsPerArray, out int eccPresence, out string strError)
        {
            rowSize = rowsPerArray = eccPresence = 0;
            if (BlockIndex(true, arrayID, 0, out strError) < 0) return E_FAIL;
            rowSize = Socket.Device.RowSize;
            rowsPerArray = Socket.Device.RowsPerBank;
            eccPresence = 1;
            return S_OK;
        }

        /// <summary>status: 1 when ECC is on (bit 3 of user NVL byte 3), 0 when the ECC bytes hold config data.</summary>
        public virtual int PSoC3_GetEccStatus(out int status, out string strError)
        {
            status = 0;
            if (Ready(true, out strError) < 0) return E_FAIL;
            status = (Socket.NvlUser[3] & 0x08) != 0 ? 1 : 0;
            return S_OK;
        }

        public virtual int PSoC3_ReadProtection(int arrayID, out object data, out string strError)
        {
            data = new byte[0];
            int index = BlockIndex(true, arrayID, 0, out strError);
            if (index < 0) return E_FAIL;
            data = HexFile.Slice(Socket.Protection, index / 4, Socket.Device.RowsPerBank / 4);
            return S_OK;
        }

        /// <summary>eccSpace 0 reads the row's user bytes, 1 its RowSize / 8 ECC/config bytes.</summary>
        public virtual int PSoC3_ReadRow(int arrayID, int rowID, int eccSpace, out object data, out string strError)
        {
            data = new byte[0];
            int index = BlockIndex(true, arrayID, rowID, out strError);
            if (index < 0) return E_FAIL;
            byte[] row = Socket.Row(index, eccSpace != 0);
            data = eccSpace == 0 ? row : HexFile.Slice(row, Socket.Device.RowSize, Socket.Device.RowSize / 8);
            return S_OK;
        }

        /// <summary>data: the row's user bytes, optionally followed by its ECC/config bytes.</summary>
        public virtual int PSoC3_WriteRow(int arrayID, int rowID, object data, out string strError)
        {
            int index = BlockIndex(true, arrayID, rowID, out strError);
            if (index < 0 || ProtectedBlock(index, out strError) < 0) return E_FAIL;
            Socket.Write(index, ToBytes(data));
            return S_OK;
        }

        public virtual int PSoC3_EraseRow(int arrayID, int rowID, out string strError)
        {
            int index = BlockIndex(true, arrayID, rowID, out strError);
            if (index < 0 || ProtectedBlock(index, out strError) < 0) return E_FAIL;
            Socket.Write(index, new byte[Socket.Device.RowSize * 9 / 8]);
            return S_OK;
        }

        public virtual int PSoC3_EraseAll(out string strError)
        {
            if (Ready(true, out strError) < 0) return E_FAIL;
            Socket.Erase();
            return S_OK;
        }

        /// <summary>Programs row rowID and the next from the hex file; with eccOption 1 also their ECC/config bytes.</summary>
        public virtual int PSoC3_ProgramRowFast(int arrayID, int rowID, int eccOption, out string strError)
        {
            for (int row = rowID; row < Math.Min(rowID + 2, Socket.Device.RowsPerBank); row++)
            {
                int index = BlockIndex(true, arrayID, row, out strError);
                if (index < 0 || ProtectedBlock(index, out strError) < 0) return E_FAIL;
                if (Hex == null) return Fail("No hex file is loaded", out strError);
                Socket.Write(index, HexRow(index, eccOption != 0));
            }
            return Ok(out strError);
        }

        /// <summary>verResult: 1 when the row (and with eccOption 1 its ECC/config bytes) equals the hex file's.</summary>
        public virtual int PSoC3_VerifyRowFromHex(int arrayID, int rowID, int eccOption, out int verResult, out string strError)
        {
            verResult = 0;
            int index = BlockIndex(true, arrayID, rowID, out strError);
            if (index < 0) return E_FAIL;
            if (Hex == null) return Fail("No hex file is loaded", out strError);
            verResult = RowMatchesHex(index, eccOption != 0) ? 1 : 0;
            return S_OK;
        }

        /// <summary>checksum: the sum of the user bytes of noOfRows rows from startRowID on.</summary>
        public virtual int PSoC3_CheckSum(int arrayID, int startRowID, int noOfRows, out uint checksum, out string strError)
        {
            checksum = 0;
            int index = BlockIndex(true, arrayID, startRowID, out strError);
            if (index < 0) return E_FAIL;
            if (noOfRows < 0 || startRowID + noOfRows > Socket.Device.RowsPerBank) return Fail("Too many rows: " + noOfRows, out strError);
            checksum = HexFile.Sum(Socket.Flash, index * Socket.Device.RowSize, noOfRows * Socket.Device.RowSize);
            return S_OK;
        }

        public virtual int PSoC3_ProtectAll(out string strError)
        {
            return Protect(true, out strError);
        }

        public virtual int PSoC3_VerifyProtect(out string strError)
        {
            return VerifyProtection(true, out strError);
        }

        byte[] NvlArray(int arrayID)
        {
            return arrayID == NvlUserArray ? Socket.NvlUser : arrayID == NvlWoArray ? Socket.NvlWo : null;
        }

        public virtual int PSoC3_ReadNvlArray(int arrayID, out object data, out string strError)
        {
            data = new byte[0];
            if (Ready(true, out strError) < 0) return E_FAIL;
            if (NvlArray(arrayID) == null) return Fail("NVL array " + arrayID + " does not exist", out strError);
            data = NvlArray(arrayID).Clone();
            return S_OK;
        }

        public virtual int PSoC3_WriteNvlArray(int arrayID, object data, out string strError)
        {
            if (Ready(true, out strError) < 0) return E_FAIL;
            byte[] nvl = NvlArray(arrayID), bytes = ToBytes(data);
            if (nvl == null || bytes.Length != nvl.Length) return Fail("NVL array " + arrayID + " does not take " + bytes.Length + " bytes", out strError);
            bytes.CopyTo(nvl, 0);
            return S_OK;
        }
    }

    /// <summary>
    /// A chip for the socket, blank when made (every byte 0x00): its ID, flash, ECC/config bytes (a JTAG chip's,
    /// one eighth of the flash), protection (2 bits a block or row, 4 a byte, lowest bits first), the user and
    /// write-once NVL arrays and the IO registers (a JTAG chip's silicon revision is at 0x46EC).
    /// </summary>
    public class TargetChip
    {
        public DeviceEntry Device;
        public byte[] Id, Flash, Config, Protection;
        public byte[] NvlUser = new byte[4], NvlWo = new byte[4];
        public Dictionary<int, int> IO = new Dictionary<int, int>();

        public TargetChip(string deviceName)
        {
            Device = DeviceEntry.Find(deviceName);
            Id = new byte[4];
            string[] id = Device.SiliconIDs[0].Split(' ');
            for (int i = 0; i < 4; i++) Id[i] = Convert.ToByte(id[i], 16);
            Flash = new byte[Device.FlashSize];
            Config = new byte[Device.Jtag ? Device.FlashSize / 8 : 0];
            Protection = new byte[Device.FlashSize / Device.RowSize / 4];
        }

        /// <summary>The 2-bit protection code of a block (row) counted over all banks (arrays).</summary>
        public int ProtectionOf(int index)
        {
            return (Protection[index / 4] >> (index % 4 * 2)) & 3;
        }

        /// <summary>Block (row) index: its user bytes, with config also its ECC/config bytes.</summary>
        public byte[] Row(int index, bool config)
        {
            int rowSize = Device.RowSize;
            byte[] row = new byte[config ? rowSize * 9 / 8 : rowSize];
            Array.Copy(Flash, index * rowSize, row, 0, rowSize);
            if (config) Array.Copy(Config, index * rowSize / 8, row, rowSize, rowSize / 8);
            return row;
        }

        /// <summary>Writes block (row) index: data holds its user bytes, optionally followed by its ECC/config bytes.</summary>
        public void Write(int index, byte[] data)
        {
            int rowSize = Device.RowSize;
            Array.Copy(data, 0, Flash, index * rowSize, rowSize);
            if (data.Length > rowSize) Array.Copy(data, rowSize, Config, index * rowSize / 8, rowSize / 8);
        }

        public void Erase()
        {
            Array.Clear(Flash, 0, Flash.Length);
            Array.Clear(Config, 0, Config.Length);
            Array.Clear(Protection, 0, Protection.Length);
        }
    }
}
