using System.IO;
using JTAG_BUS_CONTROL;
using Xunit;

namespace JTAGBUSCONTROL.Tests
{
    public class JtagBusTests
    {
        [Fact]
        public void ChainSavedToFileLoadsBackIntoFreshControl()
        {
            string path = Path.GetTempFileName();
            var saved = new JTAG_BUS { DeviceCount = 3 };
            saved.DeviceSelected = 2;
            saved.SetDeviceData(1, "CPU", 4, 32);
            Assert.True(saved.SaveJTAGSettingsToFile(path));

            var loaded = new JTAG_BUS();
            Assert.Equal(0, loaded.LoadJTAGSettingsFromFile(path));
            Assert.Equal(3, loaded.DeviceCount);
            Assert.Equal(2, loaded.DeviceSelected);
            loaded.GetDeviceData(1, out string name, out ushort ir, out ushort dr);
            Assert.Equal(("CPU", 4, 32), (name, (int)ir, (int)dr));
            File.Delete(path);
        }
    }
}
