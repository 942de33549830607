/*
 * Runs the main window's jobs against two Instrument objects that each answer on a loopback TCP
 * port. FTD2XX_DEVICES maps the device ids 2101 and 2102 to those ports. xUnit builds a new
 * instance for each test, so every test gets fresh instruments and a fresh form, and Dispose tears
 * them down. Private handlers are called by reflection. Any modal dialog a handler opens is
 * answered by DialogDriver, which must be queued before the call.
 */
using System;
using System.IO;
using System.Reflection;
using System.Text;
using System.Windows.Forms;
using Instruments;
using Xunit;

namespace Hygrolink.Tests
{
    // The program's jobs against two HP23 stand-ins reached through the USB driver replacement.
    public class JobTests : IDisposable
    {
        private readonly Instrument first = new Instrument("hp23", "23000101");
        private readonly Instrument second = new Instrument("hp23", "23000102");
        private readonly Form1 form = new Form1();

        public JobTests()
        {
            // Listen(0) lets the system pick a free port and returns it, giving for example
            // "2101=51234,2102=51235". The variable is process-wide, so a test that changes it
            // relies on the next constructor setting it again.
            Environment.SetEnvironmentVariable("FTD2XX_DEVICES", "2101=" + first.Listen(0) + ",2102=" + second.Listen(0));
        }

        public void Dispose()
        {
            form.Dispose();
            first.Stop();
            second.Stop();
        }

        private object Call(object owner, string name, params object[] args)
        {
            // Exceptions thrown inside the invoked method reach the test wrapped in
            // TargetInvocationException.
            return owner.GetType().GetMethod(name, BindingFlags.NonPublic | BindingFlags.Instance).Invoke(owner, args);
        }

        private string Status { get { return FormTests.Field<ToolStripStatusLabel>(form, "LbStatusbar").Text; } }

        // Connects to the second device the way the Connect dialog hands it on.
        private void Connect()
        {
            Tellavan.HP23.HP23 device = FormTests.Field<Tellavan.HP23.HP23>(form, "mDevice");
            // "2102" selects the second instrument through the FTD2XX_DEVICES mapping.
            device.PortAddress = "2102";
            // Marks the form connected without the Connect dialog. GetDevInfo must succeed before
            // UpdateDlg refreshes the controls that later asserts read.
            form.GetType().GetField("mIsConnected", BindingFlags.NonPublic | BindingFlags.Instance).SetValue(form, true);
            Assert.True((bool)Call(form, "GetDevInfo"));
            Call(form, "UpdateDlg");
        }

        [Fact]
        public void ConnectListsAndRenamesEveryDevice()
        {
            using (CConnectDlg dialog = new CConnectDlg())
            {
                Assert.True(dialog.InitDlg());
                ComboBox list = FormTests.Field<ComboBox>(dialog, "CbDevSelect");
                Assert.Equal(new object[] { "Hygropin, Ser. no.: 23000101", "Hygropin, Ser. no.: 23000102" }, System.Linq.Enumerable.Cast<object>(list.Items));
                Assert.Equal(1, list.SelectedIndex);
                // RecordHp23 stored 0.5f at this offset, so reading 0.2f shows that InitDlg wrote
                // a new value to the first device over HWR.
                Assert.Equal(0.2f, BitConverter.ToSingle(first.Ram, 0x40 + 0xD4));
            }
            Connect();
            // The three lines give the name, the serial number of the second instrument and the
            // version.
            Assert.Equal("Hygropin\n23000102\nV2.1", FormTests.Field<Label>(form, "LbDeviceInfo").Text);
            Assert.Equal("English", FormTests.Field<LinkLabel>(form, "LlbLanguage").Text);
            Assert.Equal("Connected", Status);
        }

        [Fact]
        public void ConnectWithNoDeviceFindsNone()
        {
            // An empty mapping lists no devices, and InitDlg then returns false.
            Environment.SetEnvironmentVariable("FTD2XX_DEVICES", "");
            using (CConnectDlg dialog = new CConnectDlg())
                Assert.False(dialog.InitDlg());
        }

        [Fact]
        public void DisconnectClearsTheFields()
        {
            Connect();
            Call(form, "BnDisconnect_Click", null, EventArgs.Empty);
            Assert.Equal("Disconnected", Status);
            // Two newlines mean that all three lines of the label are now empty.
            Assert.Equal("\n\n", FormTests.Field<Label>(form, "LbDeviceInfo").Text);
            Assert.False(FormTests.Field<ToolStripButton>(form, "BnDownload").Enabled);
        }

        private string[] Download()
        {
            // Format "N" yields 32 hex digits with no dashes, so parallel or repeated runs do not
            // collide on a file name.
            string name = Path.Combine(Path.GetTempPath(), "hygrolink" + Guid.NewGuid().ToString("N") + ".csv");
            // "Save|name" types the name into the dialog's file name box and then clicks Save. It
            // is queued first because the handler blocks in the modal dialog while the timer
            // answers it.
            DialogDriver.Answer("Save|" + name);
            Call(form, "BnDownload_Click", null, EventArgs.Empty);
            // The handler writes two files whose names are the chosen one with "_log" and "_bat"
            // added before ".csv".
            string[] files = { name.Replace(".csv", "_log.csv"), name.Replace(".csv", "_bat.csv") };
            // Both files are read as UTF-16, which is what Encoding.Unicode selects.
            string[] texts = Array.ConvertAll(files, f => File.ReadAllText(f, Encoding.Unicode));
            Array.ForEach(files, File.Delete);
            return texts;
        }

        [Fact]
        public void DownloadSavesLogAndBatches()
        {
            Connect();
            string[] files = Download();
            Assert.StartsWith("Hygrolink\tV2.1.0\r\n\r\nDevice information:\r\nName\tHP23\r\nSerial no.\t23000102\r\n", files[0]);
            Assert.Contains("Interval\t00:01:00\r\n", files[0]);
            // 45.1 and 21.3 are the first log words, 4510 and 2130, divided by 100.
            Assert.Contains("\t45.1\t2.71\t1.35\t21.3\r\n", files[0]);
            // Splits at the second probe's type and serial, which is Serial + "2" in Measurement,
            // and looks for "4\t" after it. If that text is missing, [1] throws.
            Assert.Contains("4\t", files[0].Split(new[] { "HC2\t230001022" }, StringSplitOptions.None)[1]);
            Assert.Contains("Batch 1:\r\n", files[1]);
            // The first entry of batch index 0 holds 4000 and 2000, which appear here as 40 and
            // 20.
            Assert.Contains("\t40\t2.4\t1.16\t20\r\n", files[1]);
            // Batches 1 and 3 are present because RecordHp23 fills indices 0 and 2.
            Assert.Contains("Batch 3:\r\n", files[1]);
            Assert.DoesNotContain("No data saved", files[1]);
        }

        [Fact]
        public void DeleteClearsEveryBatch()
        {
            Connect();
            DialogDriver.Answer("Yes");
            Call(form, "BnDelete_Click", null, EventArgs.Empty);
            // Each TST 20 sets the size of one batch to zero, and new int[8] is all zeros.
            Assert.Equal(new int[8], second.BatchSize);
            Assert.EndsWith("No data saved\r\n", Download()[1]);
        }

        [Fact]
        public void LanguageFileIsWrittenAndShown()
        {
            Connect();
            DialogDriver.Answer("Open|" + Path.Combine(Path.GetDirectoryName(typeof(Form1).Assembly.Location), "languages", "V2.1", "Deutsch_V2.1.lng"));
            Call(form, "LlbLanguage_LinkClicked", null, null);
            Assert.Equal("Deutsch", FormTests.Field<LinkLabel>(form, "LlbLanguage").Text);
        }

        [Fact]
        public void LanguageFileOfAnotherVersionIsRefused()
        {
            Connect();
            // The same file is copied under a V1.1 name. "OK" then closes the message box that
            // follows, and the instrument's language stays at its initial value.
            string file = Path.Combine(Path.GetTempPath(), "Deutsch_V1.1.lng");
            File.Copy(Path.Combine(Path.GetDirectoryName(typeof(Form1).Assembly.Location), "languages", "V2.1", "Deutsch_V2.1.lng"), file, true);
            DialogDriver.Answer("Open|" + file, "OK");
            Call(form, "LlbLanguage_LinkClicked", null, null);
            Assert.Equal("English", second.Language);
        }
    
        [Fact]
        public void UpdateCheckAndWebLinkKeepTheProgramRunning()
        {
            // "OK" closes the message box opened by BnUpdate_Click. The test only checks that the
            // form survives both handlers.
            DialogDriver.Answer("OK");
            Call(form, "BnUpdate_Click", null, EventArgs.Empty);
            Call(form, "BnPqLogo_Click", null, EventArgs.Empty);
            Assert.False(form.IsDisposed);
        }
}
}
