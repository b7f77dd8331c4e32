// Stand-in for the device programmer's device database (part of the PP_COM_Wrapper stand-in): a few made-up
// devices, each with its family, silicon or JTAG IDs and the geometry of the chip the socket then simulates.
// The family and device lists come back as 2-D arrays with the names in row 0.
using System;
using System.Collections.Generic;

namespace PP_COM_Wrapper
{
    public partial class PSoCProgrammerCOM_ObjectClass
    {
        public virtual int GetFamilyList(out object familyList, out string strError)
        {
            var families = new List<string>();
            foreach (DeviceEntry device in DeviceEntry.Devices)
                if (!families.Contains(device.Family)) families.Add(device.Family);
            familyList = Row(families);
            return Ok(out strError);
        }

        public virtual int GetDeviceList(string family, out object deviceList, out string strError)
        {
            var devices = new List<string>();
            foreach (DeviceEntry device in DeviceEntry.Devices)
                if (device.Family == family) devices.Add(device.Name);
            deviceList = Row(devices);
            if (devices.Count == 0) return Fail("Family " + family + " is not in the database", out strError);
            return Ok(out strError);
        }

        /// <summary>siliconIDs: string[] of the IDs written "XX XX XX XX".</summary>
        public virtual int GetDeviceInfo(string devNameDisp, out string family, out int familyCode, out int pins, out int flashSize, out int acquireModes, out object siliconIDs, out string strError)
        {
            DeviceEntry device = DeviceEntry.Find(devNameDisp);
            family = device == null ? "" : device.Family;
            familyCode = device == null ? 0 : device.FamilyCode;
            pins = device == null ? 0 : device.Pins;
            flashSize = device == null ? 0 : device.FlashSize;
            acquireModes = device == null ? 0 : device.AcquireModes;
            siliconIDs = device == null ? new string[0] : device.SiliconIDs.Clone();
            if (device == null) return Fail("Device " + devNameDisp + " is not in the database", out strError);
            return Ok(out strError);
        }

        /// <summary>The devices (string[]) that list the 4-byte ID siliconID; fails when none does.</summary>
        public virtual int GetDeviceMatchedList(object siliconID, out object deviceList, out string strError)
        {
            string id = DeviceEntry.IdText((byte[])siliconID);
            var devices = new List<string>();
            foreach (DeviceEntry device in DeviceEntry.Devices)
                if (Array.IndexOf(device.SiliconIDs, id) >= 0) devices.Add(device.Name);
            deviceList = devices.ToArray();
            if (devices.Count == 0) return Fail("Silicon ID " + id + " is not in the database", out strError);
            return Ok(out strError);
        }

        static string[,] Row(List<string> names)
        {
            var row = new string[1, names.Count];
            for (int i = 0; i < names.Count; i++) row[0, i] = names[i];
            return row;
        }

        int Fail(string text, out string strError)
        {
            strError = text;
            return E_FAIL;
        }
    }

    /// <summary>
    /// A device of the database. A first-generation device (reached through the plain Acquire) has Banks banks of
    /// RowsPerBank blocks of RowSize bytes and a silicon ID; a JTAG device (FamilyCode 4, reached through
    /// PSoC3_Acquire) has Banks flash arrays of RowsPerBank rows, each row with RowSize / 8 ECC/config bytes, and a
    /// JTAG ID. The first ID is the one the simulated chip answers with.
    /// </summary>
    public class DeviceEntry
    {
        public string Name, Family;
        public int FamilyCode, Pins, FlashSize, AcquireModes = 3;
        public string[] SiliconIDs;
        public int RowSize, Banks, RowsPerBank;

        public bool Jtag { get { return FamilyCode == 4; } }

        public static readonly DeviceEntry[] Devices =
        {
            new DeviceEntry { Name = "A0-16K", Family = "A0", FamilyCode = 0, Pins = 28, FlashSize = 16384,
                SiliconIDs = new[] { "00 0A 11 00" }, RowSize = 64, Banks = 2, RowsPerBank = 128 },
            new DeviceEntry { Name = "A1-8K", Family = "A1", FamilyCode = 1, Pins = 20, FlashSize = 8192,
                SiliconIDs = new[] { "00 3A 21 51" }, RowSize = 64, Banks = 1, RowsPerBank = 128 },
            new DeviceEntry { Name = "B3-16K", Family = "B3", FamilyCode = 4, Pins = 48, FlashSize = 16384,
                SiliconIDs = new[] { "1E 02 80 69" }, RowSize = 256, Banks = 1, RowsPerBank = 64 },
        };

        public static DeviceEntry Find(string name)
        {
            foreach (DeviceEntry device in Devices)
                if (device.Name == name) return device;
            return null;
        }

        public static string IdText(byte[] id)
        {
            return id[0].ToString("X2") + " " + id[1].ToString("X2") + " " + id[2].ToString("X2") + " " + id[3].ToString("X2");
        }
    }
}
