// Stands in for the USB-I2C bridge and the bootloading target on its I2C bus, the device the I2C Bootloader
// drives over a serial port: a plain program on one end of a pseudo-terminal pair made by socat.
using System;
using System.IO;

namespace I2CBridge
{
    internal static class Program
    {
        private const byte I2CWrite = 0x83;
        private const byte I2CRead = 0x84;

        /// <summary>
        /// I2CBridge.exe device [slave address in hex, 38 when left out]. Answers each bridge frame
        /// FF 01 length command data checksum (length counts the command and the data, the checksum is
        /// the low byte of the sum after FF) until the other end closes.
        /// </summary>
        private static int Main(string[] args)
        {
            var target = new Target();
            byte address = args.Length > 1 ? Convert.ToByte(args[1], 16) : (byte)0x38;
            // Reading and writing go through streams of their own: a FileStream's one buffer would send
            // back the bytes it has read.
            using (var port = new FileStream(args[0], FileMode.Open, FileAccess.Read, FileShare.ReadWrite, 1))
            using (var answers = new FileStream(args[0], FileMode.Open, FileAccess.Write, FileShare.ReadWrite, 1))
            {
                try
                {
                    while (true)
                    {
                        if (Next(port) != 0xFF || Next(port) != 0x01)
                        {
                            continue;
                        }
                        var frame = new byte[Next(port) + 2];
                        frame[0] = 0x01;
                        frame[1] = (byte)(frame.Length - 2);
                        for (int i = 2; i < frame.Length; i++)
                        {
                            frame[i] = Next(port);
                        }
                        // A damaged frame gets no answer, a slave address with no target behind it status FF.
                        // Data: slave address, byte count, the bytes written.
                        byte checksum = Next(port);
                        if (frame.Length < 5 || Sum(frame, 0, frame.Length) != checksum)
                        {
                            continue;
                        }
                        if (frame[3] != address)
                        {
                            Answer(answers, frame[2], 0xFF);
                            continue;
                        }
                        if (frame[2] == I2CWrite)
                        {
                            var record = new byte[frame.Length - 5];
                            Array.Copy(frame, 5, record, 0, record.Length);
                            target.Write(record);
                            Answer(answers, I2CWrite, 0x00);
                        }
                        else if (frame[2] == I2CRead)
                        {
                            var reply = new byte[frame[4] + 2];
                            reply[0] = address;
                            reply[1] = frame[4];
                            for (int i = 2; i < reply.Length; i++)
                            {
                                reply[i] = target.Status;
                            }
                            Answer(answers, I2CRead, reply);
                        }
                    }
                }
                catch (IOException)
                {
                }
            }
            return 0;
        }

        /// <summary>The next byte; EndOfStreamException (an IOException) when the other end closed.</summary>
        private static byte Next(Stream port)
        {
            int value = port.ReadByte();
            if (value < 0)
            {
                throw new EndOfStreamException();
            }
            return (byte)value;
        }

        private static byte Sum(byte[] bytes, int start, int count)
        {
            int sum = 0;
            for (int i = start; i < start + count; i++)
            {
                sum += bytes[i];
            }
            return (byte)sum;
        }

        private static void Answer(Stream port, byte command, params byte[] data)
        {
            var frame = new byte[data.Length + 5];
            frame[0] = 0xFF;
            frame[1] = 0x01;
            frame[2] = (byte)(data.Length + 1);
            frame[3] = command;
            data.CopyTo(frame, 4);
            frame[frame.Length - 1] = Sum(frame, 1, frame.Length - 2);
            port.Write(frame, 0, frame.Length);
            port.Flush();
        }
    }

    /// <summary>
    /// The bootloading target: a 32K flash of 512 blocks of 64 bytes, whose last two bytes hold the
    /// 16-bit sum of all the blocks below the last, and a status byte that an I2C read returns.
    /// </summary>
    internal sealed class Target
    {
        private const int Blocks = 512;
        private const int BlockSize = 64;
        private static readonly byte[] Key = { 0, 1, 2, 3, 4, 5, 6, 7 };

        private readonly byte[] flash = new byte[Blocks * BlockSize];
        private bool bootloading;

        /// <summary>
        /// 20 in bootload mode; after the exit record 01 when the flash sums to its checksum (every block
        /// of the image arrived), else 02; error bits 80 invalid command, 40 invalid key, 10 record
        /// checksum, 08 block outside the flash.
        /// </summary>
        public byte Status { get; private set; }

        /// <summary>
        /// Records: FF, command (38 enter, 39 block, 3B exit), the 8-byte key; a block record then holds
        /// the block number (2 bytes), 64 data bytes and their 16-bit sum (2 bytes), 78 bytes in all.
        /// </summary>
        public void Write(byte[] record)
        {
            byte mode = bootloading ? (byte)0x20 : (byte)0x00;
            if (record.Length < 10 || record[0] != 0xFF)
            {
                Status = (byte)(mode | 0x80);
                return;
            }
            for (int i = 0; i < Key.Length; i++)
            {
                if (record[i + 2] != Key[i])
                {
                    Status = (byte)(mode | 0x40);
                    return;
                }
            }
            if (record[1] == 0x38 && record.Length == 10)
            {
                bootloading = true;
                Status = 0x20;
            }
            else if (bootloading && record[1] == 0x3B && record.Length == 10)
            {
                bootloading = false;
                Status = Sum16(flash, 0, (Blocks - 1) * BlockSize) == (flash[flash.Length - 2] << 8 | flash[flash.Length - 1]) ? (byte)0x01 : (byte)0x02;
            }
            else if (!bootloading || record[1] != 0x39 || record.Length != 78)
            {
                Status = (byte)(mode | 0x80);
            }
            else if (Sum16(record, 12, BlockSize) != (record[76] << 8 | record[77]))
            {
                Status = 0x30;
            }
            else if ((record[10] << 8 | record[11]) >= Blocks)
            {
                Status = 0x28;
            }
            else
            {
                Array.Copy(record, 12, flash, (record[10] << 8 | record[11]) * BlockSize, BlockSize);
                Status = 0x20;
            }
        }

        private static int Sum16(byte[] bytes, int start, int count)
        {
            int sum = 0;
            for (int i = start; i < start + count; i++)
            {
                sum += bytes[i];
            }
            return sum & 0xFFFF;
        }
    }
}
