// Stand-in for the clock-programmer board on the far side of the device programmer's I2C bus (part of the
// PP_COM_Wrapper stand-in). The board answers at address 0 and works on a simulated clock chip's memory.
using System;

namespace PP_COM_Wrapper
{
    public partial class PSoCProgrammerCOM_ObjectClass
    {
        /// <summary>The programmer with the clock-programmer board at I2C address 0.</summary>
        public PSoCProgrammerCOM_ObjectClass()
        {
            I2CDevices[0] = new ClockBoard();
        }
    }

    /// <summary>
    /// Register 0 holds the last command byte (family &lt;&lt; 4 | command), 1 its status (0 busy, F_OK, F_FAIL),
    /// 2 the master's handshake, 3..6 the daughter-board block and the chip data from 7 on, packed in the order
    /// of the family's address table. A write of register 0 runs the command; a write command waits until the
    /// master writes MASTER_WRITE_DONE into register 2. Every read starts at the register last written.
    /// </summary>
    public class ClockBoard : I2CSlave
    {
        public const byte F_OK = 0x0F;
        public const byte F_FAIL = 0xF0;
        const int DataStart = 7;
        const byte MASTER_WRITE_DONE = 4;

        /// <summary>(start address, byte count) pairs of each family's chip memory, by family code.</summary>
        static readonly byte[][] AddressTables = {
            null,
            new byte[] { 0x20, 0x10, 0x30, 0x10, 0x40, 0x0D, 0x50, 0x0D, 0x60, 0x0D, 0x70, 0x0D, 0x80, 0x06, 0x88, 0x06,
                         0x90, 0x06, 0x98, 0x06, 0xA0, 0x06, 0xA8, 0x06, 0xB0, 0x06, 0xB8, 0x06, 0xC0, 0x10, 0xD0, 0x04 },
            new byte[] { 0x08, 0x06, 0x40, 0x06, 0x48, 0x06, 0x80, 0x10, 0x90, 0x10, 0xA0, 0x10, 0xB0, 0x10, 0xC0, 0x10,
                         0xD0, 0x10, 0xE0, 0x10, 0xF0, 0x10 },
            new byte[] { 0x40, 0x0C },
            new byte[] { 0x10, 0x10, 0x20, 0x08, 0x40, 0x09, 0x4A, 0x01 },
            new byte[] { 0x10, 0x18, 0x40, 0x09 }
        };

        /// <summary>The clock chip's memory; a blank chip holds zeros.</summary>
        public byte[] Chip = new byte[256];
        /// <summary>The daughter board's id; -1: the family code of the command.</summary>
        public int DaughterBoardId = -1;
        public bool UsbLed, ErrorLed, ProgLed, CheckLed;

        int offset;
        bool writePending;
        byte[] latch;

        public override void Write(byte[] data)
        {
            base.Write(data);
            if (data.Length == 0) return;
            offset = data[0];
            if (data.Length < 2) return;
            if (offset == 0)
                Run(data[1]);
            else if (writePending && Registers[2] == MASTER_WRITE_DONE)
                Latch();
        }

        public override byte[] Read(int count)
        {
            Pointer = offset;
            return base.Read(count);
        }

        byte[] Table()
        {
            int family = Registers[0] >> 4;
            return family < AddressTables.Length ? AddressTables[family] : null;
        }

        void Run(byte command)
        {
            Registers[1] = 0;
            writePending = false;
            byte[] table = Table();
            switch (command & 0x0F)
            {
                case 1: // reset
                    latch = null;
                    Finish(true);
                    break;
                case 3: // read
                    if (table != null) ForEachByte(table, (address, index) => Registers[DataStart + index] = Chip[address]);
                    Finish(table != null);
                    break;
                case 4: // write: the data follows from register 7 on
                    writePending = table != null;
                    if (!writePending) Finish(false);
                    break;
                case 5: // blank check
                    bool blank = table != null;
                    if (blank) ForEachByte(table, (address, index) => blank &= Chip[address] == 0);
                    Finish(blank);
                    break;
                case 6: // program pulse: the latched data goes into the chip
                    if (latch != null) ForEachByte(table, (address, index) => Chip[address] = latch[index]);
                    Finish(latch != null);
                    break;
                case 7: // margin load: the chip must hold the latched data
                    bool same = latch != null;
                    if (same) ForEachByte(table, (address, index) => same &= Chip[address] == latch[index]);
                    Finish(same);
                    break;
                case 8: // daughter-board detect
                    Registers[3] = (byte)(DaughterBoardId < 0 ? command >> 4 : DaughterBoardId);
                    Registers[4] = Registers[5] = Registers[6] = 0;
                    Finish(true);
                    break;
                case 9: ErrorLed = true; CheckLed = false; Finish(true); break;
                case 10: ProgLed = true; Finish(true); break;
                case 11: UsbLed = true; Finish(true); break;
                case 12: UsbLed = false; Finish(true); break;
                case 13: CheckLed = true; ErrorLed = false; Finish(true); break;
                default: Finish(false); break;
            }
        }

        /// <summary>Ends a write command: its staged data goes into the chip's latch.</summary>
        void Latch()
        {
            writePending = false;
            byte[] table = Table();
            int size = 0;
            for (int i = 1; i < table.Length; i += 2) size += table[i];
            latch = new byte[size];
            Array.Copy(Registers, DataStart, latch, 0, size);
            Finish(true);
        }

        void Finish(bool ok)
        {
            Registers[1] = ok ? F_OK : F_FAIL;
        }

        static void ForEachByte(byte[] table, Action<int, int> action)
        {
            int index = 0;
            for (int i = 0; i < table.Length; i += 2)
                for (int j = 0; j < table[i + 1]; j++) action(table[i] + j, index++);
        }
    }
}
