// Stand-in for the device programmer's hex file reader (part of the PP_COM_Wrapper stand-in). It reads real
// Intel HEX files (records 00 data, 01 end of file, 02 extended segment and 04 extended linear address; the
// start address records are skipped) and splits the image into regions by address:
//   0x00000000  flash (user) data; its length is the image size, its 16-bit byte sum the hex checksum
//   0x80000000  ECC/config bytes, one eighth of the flash: byte N / 8 belongs to the row of flash byte N
//   0x90000000  user NVL arrays, one after the other in the order PSoC3_GetSonosArrays lists them
//   0x90100000  write-once NVL arrays, likewise
//   0x90200000  protection, 2 bits a block or row (4 a byte, lowest bits first), the flash arrays one after the other
//   0x90300000  metadata: the 4-byte JTAG ID of the chip the file was built for, then the extra bytes
//               (silicon revision, debug enable)
// A region's data runs from its base to its highest address written; gaps read 0x00.
using System;
using System.Collections.Generic;
using System.IO;

namespace PP_COM_Wrapper
{
    public partial class PSoCProgrammerCOM_ObjectClass
    {
        /// <summary>The file ReadHexFile loaded last, or null.</summary>
        public HexFile Hex;

        public virtual int ReadHexFile(string filename, out int imageSize, out string strError)
        {
            imageSize = 0;
            try
            {
                Hex = new HexFile(filename);
            }
            catch (Exception e)
            {
                Hex = null;
                return Fail("Cannot read hex file " + filename + ": " + e.Message, out strError);
            }
            imageSize = Hex.Flash.Length;
            return Ok(out strError);
        }

        int HexSlice(byte[] region, int addr, int size, out object data, out string strError)
        {
            data = new byte[0];
            if (Hex == null) return Fail("No hex file is loaded", out strError);
            data = HexFile.Slice(region == null ? Hex.Flash : region, addr, size);
            return Ok(out strError);
        }

        public virtual int ReadHexData(int addr, int size, out object data, out string strError)
        {
            return HexSlice(null, addr, size, out data, out strError);
        }

        public virtual int ReadHexChecksum(out ushort checksum, out string strError)
        {
            checksum = 0;
            if (Hex == null) return Fail("No hex file is loaded", out strError);
            checksum = (ushort)HexFile.Sum(Hex.Flash, 0, Hex.Flash.Length);
            return Ok(out strError);
        }

        public virtual int PSoC3_ReadHexConfig(int addr, int size, out object data, out string strError)
        {
            return HexSlice(Hex == null ? null : Hex.Config, addr, size, out data, out strError);
        }

        public virtual int PSoC3_ReadHexNvlCustom(int addr, int size, out object data, out string strError)
        {
            return HexSlice(Hex == null ? null : Hex.NvlUser, addr, size, out data, out strError);
        }

        public virtual int PSoC3_ReadHexNvlWo(int address, int size, out object data, out string strError)
        {
            return HexSlice(Hex == null ? null : Hex.NvlWo, address, size, out data, out strError);
        }

        /// <summary>The lengths of the regions; the file has no EEPROM region.</summary>
        public virtual int PSoC3_ReadHexImageSizes(out int flashSize, out int configSize, out int eepromSize, out int nvlUserSize, out int nvlWoSize, out string strError)
        {
            flashSize = configSize = eepromSize = nvlUserSize = nvlWoSize = 0;
            if (Hex == null) return Fail("No hex file is loaded", out strError);
            flashSize = Hex.Flash.Length;
            configSize = Hex.Config.Length;
            nvlUserSize = Hex.NvlUser.Length;
            nvlWoSize = Hex.NvlWo.Length;
            return Ok(out strError);
        }

        public virtual int PSoC3_ReadHexJtagID(out object jtagID, out string strError)
        {
            jtagID = new byte[0];
            if (Hex == null || Hex.Meta.Length < 4) return Fail("The hex file holds no JTAG ID", out strError);
            jtagID = HexFile.Slice(Hex.Meta, 0, 4);
            return Ok(out strError);
        }

        /// <summary>extra: the metadata bytes after the JTAG ID (none when the file holds none).</summary>
        public virtual int PSoC3_ReadHexExtra(out object extra, out string strError)
        {
            extra = new byte[0];
            if (Hex == null) return Fail("No hex file is loaded", out strError);
            extra = HexFile.Slice(Hex.Meta, 4, Math.Max(Hex.Meta.Length - 4, 0));
            return Ok(out strError);
        }
    }

    /// <summary>An Intel HEX file split into the regions listed at the top of this file.</summary>
    public class HexFile
    {
        public const uint ConfigBase = 0x80000000, NvlUserBase = 0x90000000, NvlWoBase = 0x90100000,
            ProtectionBase = 0x90200000, MetaBase = 0x90300000;
        static readonly uint[] Bases = { 0, ConfigBase, NvlUserBase, NvlWoBase, ProtectionBase, MetaBase };

        public byte[] Flash, Config, NvlUser, NvlWo, Protection, Meta;

        public HexFile(string path)
        {
            var data = new Dictionary<uint, byte>();
            uint upper = 0;
            int lineNo = 0;
            foreach (string text in File.ReadAllLines(path))
            {
                lineNo++;
                string line = text.Trim();
                if (line.Length == 0) continue;
                if (line[0] != ':' || line.Length < 11 || line.Length % 2 == 0)
                    throw new FormatException("line " + lineNo + " is not a hex record");
                byte[] record = new byte[line.Length / 2];
                byte sum = 0;
                for (int i = 0; i < record.Length; i++) sum += record[i] = Convert.ToByte(line.Substring(1 + 2 * i, 2), 16);
                if (record.Length != record[0] + 5 || sum != 0)
                    throw new FormatException("bad length or checksum in line " + lineNo);
                uint address = (uint)(record[1] << 8 | record[2]);
                if (record[3] == 0x00)
                    for (int i = 0; i < record[0]; i++) data[upper + address + (uint)i] = record[4 + i];
                else if (record[3] == 0x01)
                    break;
                else if (record[3] == 0x02)
                    upper = (uint)(record[4] << 8 | record[5]) << 4;
                else if (record[3] == 0x04)
                    upper = (uint)(record[4] << 8 | record[5]) << 16;
            }

            var regions = new byte[Bases.Length][];
            var sizes = new long[Bases.Length];
            foreach (uint address in data.Keys)
            {
                int r = Region(address);
                sizes[r] = Math.Max(sizes[r], address - Bases[r] + 1L);
            }
            for (int r = 0; r < Bases.Length; r++) regions[r] = new byte[sizes[r]];
            foreach (KeyValuePair<uint, byte> pair in data)
            {
                int r = Region(pair.Key);
                regions[r][pair.Key - Bases[r]] = pair.Value;
            }
            Flash = regions[0];
            Config = regions[1];
            NvlUser = regions[2];
            NvlWo = regions[3];
            Protection = regions[4];
            Meta = regions[5];
        }

        static int Region(uint address)
        {
            int r = Bases.Length - 1;
            while (address < Bases[r]) r--;
            return r;
        }

        /// <summary>size bytes of data from start; those past its end read 0x00.</summary>
        public static byte[] Slice(byte[] data, int start, int size)
        {
            byte[] part = new byte[size];
            if (start < data.Length) Array.Copy(data, start, part, 0, Math.Min(size, data.Length - start));
            return part;
        }

        public static uint Sum(byte[] data, int start, int size)
        {
            uint sum = 0;
            for (int i = start; i < start + size; i++) sum += data[i];
            return sum;
        }
    }
}
