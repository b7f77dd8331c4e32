/*
 * Checks the JTAG chain control from the outside: saving to and loading from an XML file, the
 * per-slot device data, how the device count sets the width and keeps the selection in range,
 * clicks and double-clicks, painting, and memory use across repaints. The UI tests place the
 * control in a shown form and call its mouse handlers directly through the Bus subclass. Box(i)
 * gives a point inside device box i at height 100. A double-click opens a modal settings dialog,
 * so WithDialog uses a timer to reach that dialog while the double-click call is still waiting for
 * it to close.
 */
using System;
using System.Drawing;
using System.IO;
using System.Windows.Forms;
using JTAG_BUS_CONTROL;
using Xunit;

namespace JTAGBUSCONTROL.Tests
{
    public class JtagBusTests
    {
        // Raises the mouse events the way the window does, so the control's own handlers run.
        class Bus : JTAG_BUS
        {
            /// <summary>
            /// Calls the control's own OnMouseDown with a left-button, single-click event at p, so
            /// no real mouse input or window focus is needed.
            /// </summary>
            public void ClickAt(Point p) => OnMouseDown(new MouseEventArgs(MouseButtons.Left, 1, p.X, p.Y, 0));
            public void DoubleClickAt(Point p) => OnMouseDoubleClick(new MouseEventArgs(MouseButtons.Left, 2, p.X, p.Y, 0));
        }

        // Height 100: box i spans x 40+90i..100+90i, y 50..90.
        static Point Box(int i) => new Point(40 + 90 * i + 55, 85);

        /// <summary>
        /// Height is set before DeviceCount, so the box geometry matches the one Box assumes. The
        /// form is shown and the control refreshed so that it has a window handle and has painted
        /// before any click.
        /// </summary>
        static Bus ShownBus(Form form, int count)
        {
            var bus = new Bus { Height = 100, DeviceCount = count };
            form.Controls.Add(bus);
            form.Show();
            bus.Refresh();
            return bus;
        }

        // Double-clicks box i; while the modal dialog is open, act(dialog) runs; then any dialog still open is
        // cancelled. Returns whether act left the dialog open.
        static bool WithDialog(Bus bus, int i, Action<Form> act)
        {
            // The tick handler sets this local and the method returns it.
            bool open = false;
            // This is the Windows Forms timer, so Tick runs on the UI thread through the message
            // loop that the modal dialog keeps pumping. It checks every 50 ms.
            var timer = new Timer { Interval = 50 };
            timer.Tick += (s, e) =>
            {
                // Finds the dialog by its form name. Ticks that fire before the dialog is shown
                // return here and wait for the next tick.
                Form dlg = Application.OpenForms["FormDeviceSettings"];
                if (dlg == null) return;
                // The timer is stopped before act runs, so act runs only once even if it pumps
                // messages itself.
                timer.Stop();
                try { act(dlg); }
                finally
                {
                    // The dialog may still be open here, for example when OK refused the values.
                    // It is cancelled so that the blocked DoubleClickAt can return.
                    open = Application.OpenForms["FormDeviceSettings"] != null;
                    if (open) Press(dlg, "buttonCancel");
                }
            };
            timer.Start();
            // This call returns only when the dialog closes. If no dialog opens, it returns at
            // once, act never runs and the result is false.
            bus.DoubleClickAt(Box(i));
            // Disposing the timer stops it in case it never found a dialog.
            timer.Dispose();
            return open;
        }

        /// <summary>
        /// Searches nested controls as well and takes the first match. A missing name throws
        /// IndexOutOfRangeException, which fails the test.
        /// </summary>
        static Control Find(Form dlg, string name) => dlg.Controls.Find(name, true)[0];
        /// <summary>
        /// PerformClick raises the button's Click event as a user press would, including a dialog's
        /// OK or Cancel handling.
        /// </summary>
        static void Press(Form dlg, string name) => ((Button)Find(dlg, name)).PerformClick();

        static void Fill(Form dlg, string name, string ir, string dr)
        {
            Find(dlg, "textBoxName").Text = name;
            Find(dlg, "maskedTextBoxIR").Text = ir;
            Find(dlg, "maskedTextBoxDR").Text = dr;
        }

        /// <summary>
        /// Widens the ushort IR and DR values to int, so the tuple compares equal to tuples written
        /// with int literals.
        /// </summary>
        static (string, int, int) Data(JTAG_BUS bus, int i)
        {
            bus.GetDeviceData(i, out string name, out ushort ir, out ushort dr);
            return (name, ir, dr);
        }

        [Fact]
        public void ChainSavedToFileLoadsBackIntoFreshControl()
        {
            // GetTempFileName creates an empty file, which the save then overwrites.
            string path = Path.GetTempFileName();
            var saved = new JTAG_BUS { DeviceCount = 3 };
            saved.DeviceSelected = 2;
            saved.SetDeviceData(1, "CPU", 4, 32);
            Assert.True(saved.SaveJTAGSettingsToFile(path));

            var loaded = new JTAG_BUS();
            // A return value of 0 means the load succeeded. The fresh control then takes on the
            // saved count, selection and slot data.
            Assert.Equal(0, loaded.LoadJTAGSettingsFromFile(path));
            Assert.Equal(3, loaded.DeviceCount);
            Assert.Equal(2, loaded.DeviceSelected);
            loaded.GetDeviceData(1, out string name, out ushort ir, out ushort dr);
            Assert.Equal(("CPU", 4, 32), (name, (int)ir, (int)dr));
            File.Delete(path);
        }

        [Fact]
        public void LoadAndSaveReportTheirErrors()
        {
            var bus = new JTAG_BUS();
            string dir = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString());
            Directory.CreateDirectory(dir);
            string file = Path.Combine(dir, "chain.xml");
            // Saving into a folder that doesn't exist returns false rather than throwing.
            Assert.False(bus.SaveJTAGSettingsToFile(Path.Combine(dir, "missing", "chain.xml")));
            Assert.Equal(-1, bus.LoadJTAGSettingsFromFile(Path.Combine(dir, "none.xml")));

            // A readable chain whose one device has only an ADDRESS and a NAME is refused with -2.
            // This is a different code from the -1 for a missing file.
            File.WriteAllText(file, "<JTAG_CHAIN DEVICES=\"1\" SELECTED=\"0\"><DEVICE ADDRESS=\"40\"><NAME>X</NAME></DEVICE></JTAG_CHAIN>");
            Assert.Equal(-2, bus.LoadJTAGSettingsFromFile(file));
            // A non-numeric DEVICES attribute gives -3.
            File.WriteAllText(file, "<JTAG_CHAIN DEVICES=\"two\" SELECTED=\"0\"/>");
            Assert.Equal(-3, bus.LoadJTAGSettingsFromFile(file));
            // After these failed loads, the count is still 0.
            Assert.Equal(0, bus.DeviceCount);
            Directory.Delete(dir, true);
        }

        [Fact]
        public void DevicesHaveNumberedDefaultNamesAndDataOnlyInTheir32Slots()
        {
            var bus = new JTAG_BUS();
            // A new control names each of its 32 slots "DEVICE n", where n is the slot index plus
            // 1, and gives each IR 0 and DR 0.
            Assert.Equal(("DEVICE 1", 0, 0), Data(bus, 0));
            Assert.Equal(("DEVICE 32", 0, 0), Data(bus, 31));
            Assert.True(bus.SetDeviceData(31, "LAST", 8, 1));
            Assert.Equal(("LAST", 8, 1), Data(bus, 31));
            // Valid indexes run from 0 to 31. Index 32 and index -1 are both refused with false.
            Assert.False(bus.SetDeviceData(32, "X", 1, 1));
            Assert.False(bus.GetDeviceData(-1, out string name, out ushort ir, out ushort dr));
            // A refused read still sets the outs, to an empty name and zeros.
            Assert.Equal(("", 0, 0), (name, (int)ir, (int)dr));
        }

        [Fact]
        public void DeviceCountIsClampedSetsWidthAndKeepsTheSelectionInRange()
        {
            var bus = new JTAG_BUS { Height = 100, DeviceCount = 3 };
            // The width is 90 pixels per device plus 20. For example, 3 devices give 290 and 32
            // devices give 2900.
            Assert.Equal(290, bus.Width);
            Assert.Equal(0, bus.DeviceSelected);
            bus.DeviceSelected = 2;
            // Index 3 equals the count and is out of range, so the selection becomes -1 instead of
            // staying at 2.
            bus.DeviceSelected = 3;
            Assert.Equal(-1, bus.DeviceSelected);

            bus.DeviceCount = 40;
            // A count of 40 is clamped to 32, and the selection, which was -1, becomes 0.
            Assert.Equal((32, 2900, 0), (bus.DeviceCount, bus.Width, bus.DeviceSelected));
            bus.DeviceSelected = 31;
            // Shrinking the count to 2 moves the selection from 31 down to the last index, 1.
            bus.DeviceCount = 2;
            Assert.Equal(1, bus.DeviceSelected);
            bus.DeviceCount = -1;
            // A negative count is clamped to 0, and with no devices the selection is -1.
            Assert.Equal((0, -1), (bus.DeviceCount, bus.DeviceSelected));
        }

        [Fact]
        public void ClickOnABoxSelectsItAndAClickBesideThemKeepsTheSelection()
        {
            using (var form = new Form())
            {
                Bus bus = ShownBus(form, 3);
                bus.ClickAt(Box(2));
                Assert.Equal(2, bus.DeviceSelected);
                // Point (5, 5) lies left of and above every box, so the click changes nothing.
                bus.ClickAt(new Point(5, 5));
                Assert.Equal(2, bus.DeviceSelected);
            }
        }

        [Fact]
        public void DoubleClickEditsTheDeviceAndCancelLeavesIt()
        {
            using (var form = new Form())
            {
                Bus bus = ShownBus(form, 3);
                string shownName = null;
                bool open = WithDialog(bus, 1, dlg =>
                {
                    shownName = Find(dlg, "textBoxName").Text;
                    Fill(dlg, "CPU", "128", "1");
                    Press(dlg, "buttonOk");
                });
                Assert.False(open);
                // The dialog opens with the slot's current name, which is the default "DEVICE 2"
                // for index 1.
                Assert.Equal("DEVICE 2", shownName);
                Assert.Equal(("CPU", 128, 1), Data(bus, 1));

                // Cancel discards the typed values, and the device keeps the earlier saved values.
                Assert.False(WithDialog(bus, 1, dlg => { Fill(dlg, "GPU", "5", "5"); Press(dlg, "buttonCancel"); }));
                Assert.Equal(("CPU", 128, 1), Data(bus, 1));
            }
        }

        [Theory]
        [InlineData("0", "8")]
        [InlineData("200", "8")]
        [InlineData("8", "0")]
        [InlineData("", "8")]
        public void OkWithAValueOutside1To128KeepsTheDialogOpenAndTheDevice(string ir, string dr)
        {
            using (var form = new Form())
            {
                Bus bus = ShownBus(form, 2);
                // Each case has an IR or DR value of 0, 200 or empty. OK leaves the dialog open,
                // so WithDialog returns true after cancelling it, and the slot keeps its defaults.
                Assert.True(WithDialog(bus, 0, dlg => { Fill(dlg, "CPU", ir, dr); Press(dlg, "buttonOk"); }));
                Assert.Equal(("DEVICE 1", 0, 0), Data(bus, 0));
            }
        }

        [Fact]
        public void PaintingMarksTheSelectedBoxAndGraysADisabledChain()
        {
            var bus = new JTAG_BUS { Height = 100, DeviceCount = 2 };
            // Renders the whole control into a new bitmap on every call and reads one pixel, so a
            // change such as disabling the control shows in the next call.
            Color At(Point p)
            {
                using (var bmp = new Bitmap(bus.Width, bus.Height))
                {
                    bus.DrawToBitmap(bmp, new Rectangle(0, 0, bmp.Width, bmp.Height));
                    return bmp.GetPixel(p.X, p.Y);
                }
            }
            // Box 1 is not selected and is filled AliceBlue. Box 0 holds the default selection and
            // is drawn reddish, with red more than 40 above green.
            Assert.Equal(Color.AliceBlue.ToArgb(), At(Box(1)).ToArgb());
            Color selected = At(Box(0));
            Assert.True(selected.R > selected.G + 40, selected.ToString());

            bus.Enabled = false;
            Color disabled = At(Box(1));
            // When the control is disabled, the same unselected box has a red channel more than 40
            // below AliceBlue's.
            Assert.True(disabled.R < Color.AliceBlue.R - 40, disabled.ToString());
        }

        // Each paint's fonts, brushes and paths are freed: a thousand paints of eight devices leave the
        // process's memory where it was.
        [Fact]
        public void RepaintingFreesItsFontsAndBrushes()
        {
            var bus = new JTAG_BUS { Height = 120, DeviceCount = 8 };
            using (var bmp = new Bitmap(bus.Width, bus.Height))
            {
                long Paint(int times)
                {
                    for (int k = 0; k < times; k++)
                    {
                        bus.DrawToBitmap(bmp, new Rectangle(0, 0, bmp.Width, bmp.Height));
                    }
                    // Collecting garbage and waiting for finalizers leaves only memory that is
                    // still held. Shifting right by 20 turns bytes into whole megabytes.
                    GC.Collect();
                    GC.WaitForPendingFinalizers();
                    return System.Diagnostics.Process.GetCurrentProcess().PrivateMemorySize64 >> 20;
                }
                long first = Paint(100);
                // The first 100 paints warm up caches. The next 1000 paints may then add less than
                // 8 MB.
                long last = Paint(1000);
                Assert.True(last - first < 8, first + " MB, then " + last + " MB");
            }
        }
    }
}
