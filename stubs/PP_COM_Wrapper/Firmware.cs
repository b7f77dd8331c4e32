// Stand-in for the device programmer's firmware upgrade (part of the PP_COM_Wrapper stand-in): the programmer's
// own flash takes the firmware image the stand-in carries, block by block.
using System;

namespace PP_COM_Wrapper
{
    public partial class PSoCProgrammerCOM_ObjectClass
    {
        const int FirmwareBlockSize = 64;

        /// <summary>The firmware image an upgrade writes, and the programmer's own flash.</summary>
        public byte[] Firmware = new byte[16 * FirmwareBlockSize], ProgrammerFlash = new byte[16 * FirmwareBlockSize];
        int firmwareWritten = -1, firmwareVerified;

        /// <summary>
        /// cmd 0 starts the upgrade (blockNo: the number of blocks), 1 writes the next block and 2 verifies the
        /// next (blockNo: the percentage done), 3 ends it; it fails unless every block was written and verified.
        /// </summary>
        public virtual int UpdateProgrammer1(int cmd, string arguments, out int blockNo, out string strError)
        {
            int total = Firmware.Length / FirmwareBlockSize;
            blockNo = 0;
            if (OpenedPort == null) return NotOpen(out strError);
            if (cmd != 0 && firmwareWritten < 0) return Fail("No firmware upgrade is running", out strError);
            switch (cmd)
            {
            case 0:
                firmwareWritten = firmwareVerified = 0;
                blockNo = total;
                break;
            case 1:
                if (firmwareWritten == total) return Fail("Every block is written", out strError);
                Array.Copy(Firmware, firmwareWritten * FirmwareBlockSize, ProgrammerFlash, firmwareWritten * FirmwareBlockSize, FirmwareBlockSize);
                blockNo = ++firmwareWritten * 100 / total;
                break;
            case 2:
                if (firmwareVerified == firmwareWritten) return Fail("Block " + firmwareVerified + " is not written", out strError);
                for (int i = firmwareVerified * FirmwareBlockSize; i < (firmwareVerified + 1) * FirmwareBlockSize; i++)
                    if (ProgrammerFlash[i] != Firmware[i]) return Fail("Block " + firmwareVerified + " does not verify", out strError);
                blockNo = ++firmwareVerified * 100 / total;
                break;
            case 3:
                bool done = firmwareVerified == total;
                firmwareWritten = -1;
                if (!done) return Fail("The firmware upgrade is not complete", out strError);
                break;
            default:
                return Fail("Unknown command " + cmd, out strError);
            }
            return Ok(out strError);
        }
    }
}
