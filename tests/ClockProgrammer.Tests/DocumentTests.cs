/*
 * Drives the clock programmer's document layer end to end: FormMain hosting a document and its
 * view, Initialize with no programmer attached, and a full connect, open, program, verify, read
 * and save run with its log. Document calls go in the order Initialize, SetDevice, Connect, then
 * the jobs, ending in Finalize. The last test first builds its input JEDEC file with
 * ClockProgrammerOperations on a separate programmer object.
 */
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Clock_Programmer;
using ClockProgrammerLibrary;
using PP_COM_Wrapper;
using Xunit;
using static ClockProgrammerLibrary.ClockProgrammerOperations;

namespace ClockProgrammer.Tests
{
    // The program on the programmer stand-in, whose clock board sits at I2C address 0.
    public class DocumentTests
    {
        [Fact]
        public void FormMain_loads_the_document_and_its_view_and_closes_the_port()
        {
            using (var form = new FormMain())
            {
                bool loaded = false;
                // Subscribed before Show, because the event must have fired by the time Show
                // returns.
                form.Event_FormLoaded += () => loaded = true;
                form.Show();
                IDocument doc = form.GetDocument();
                Assert.True(loaded);
                Assert.NotNull(doc);
                // Exactly one classic view is hosted as a child control.
                Assert.Single(form.Controls.OfType<FormClassic>());
                doc.SetDevice(devicefamilyInfo.CY5077, deviceTypeInfo.OTP);
                Assert.Equal(S_OK, doc.Connect());

                // Closing the form closes the port, so a later Connect fails.
                form.Close();
                Assert.Equal(E_FAIL, doc.Connect());
            }
        }

        [Fact]
        public void Initialize_fails_with_a_text_when_no_programmer_is_attached()
        {
            string[] attached = PSoCProgrammerCOM_ObjectClass.Attached;
            // Attached is static, so it is emptied for this test only and restored in finally.
            PSoCProgrammerCOM_ObjectClass.Attached = new string[0];
            try
            {
                // Initialize reports failure as a negative return, with a text in error.
                Assert.True(new Document().Initialize(out string error) < 0);
                Assert.NotEmpty(error);
            }
            finally
            {
                PSoCProgrammerCOM_ObjectClass.Attached = attached;
            }
        }

        [Fact]
        public void The_document_programs_verifies_reads_and_saves()
        {
            // A random temp folder, deleted with its contents in finally.
            string dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName;
            try
            {
                // A JEDEC file of a CY5077 holding 0x40..0x4B: read from another board's chip and saved.
                string jedec = Path.Combine(dir, "in.jed");
                var pp = new PSoCProgrammerCOM_ObjectClass();
                pp.OpenPort(pp.Ports[0], out string error);
                // Fills the 12 bytes 0x40 to 0x4B with 0xA0 to 0xAB, so the saved file carries
                // known data.
                for (int i = 0; i < 12; i++) ((ClockBoard)pp.I2CDevices[0]).Chip[0x40 + i] = (byte)(0xA0 + i);
                var ops = new ClockProgrammerOperations(pp);
                ops.SetDevice("CY5077");
                ops.SetFamily((int)devicefamilyInfo.CY5077, (int)deviceTypeInfo.OTP);
                ops.SetDBId((int)devicefamilyInfo.CY5077);
                ops.Read();
                ops.SetSaveJedFile(jedec);
                ops.Save();

                var doc = new Document();
                // 0 means success here.
                Assert.Equal(0, doc.Initialize(out error));
                doc.SetDevice(devicefamilyInfo.CY5077, deviceTypeInfo.OTP);
                Assert.Equal(S_OK, doc.Connect());
                Assert.Equal(S_OK, doc.OpenJedec(jedec));
                Assert.Equal(S_OK, doc.Program());
                Assert.Equal(S_OK, doc.Verify());
                Assert.Equal(S_OK, doc.Read());
                string saved = Path.Combine(dir, "out.jed");
                Assert.Equal(S_OK, doc.SaveJedec(saved));
                // Reading back the programmed chip and saving it must reproduce the input file
                // text exactly.
                Assert.Equal(File.ReadAllText(jedec), File.ReadAllText(saved));
                string log = Path.Combine(dir, "log.txt");
                Assert.Equal(S_OK, doc.SaveLog(log));
                string[] lines = File.ReadAllLines(log);
                // Log lines are tab-separated columns, so the expected lines include their leading
                // tabs.
                Assert.Contains("\tSuccessfully connected to CY5077\t", lines);
                Assert.Contains("\t\tPass Verification", lines);
                // The read map prints rows of 16 bytes starting at 0x40, and the bytes past 0x4B
                // read 00.
                Assert.Contains("\t\t40 | A0 A1 A2 A3 A4 A5 A6 A7 A8 A9 AA AB 00 00 00 00 ", lines);
                doc.Finalize();
            }
            finally
            {
                Directory.Delete(dir, true);
            }
        }
    }
}
