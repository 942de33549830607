/*
 * Checks what the main window and the about box show right after construction, without showing
 * either window, by reading their non-public control fields through reflection. Field is the
 * helper both this class and JobTests use for those reads.
 */
using System.Diagnostics;
using System.Reflection;
using System.Windows.Forms;
using Xunit;

namespace Hygrolink.Tests
{
    public class FormTests
    {
        /// <summary>
        /// GetValue is called on whatever GetField returns, so a misspelled or renamed field makes
        /// the test throw NullReferenceException rather than fail an assertion.
        /// </summary>
        internal static T Field<T>(object owner, string name)
        {
            return (T)owner.GetType().GetField(name, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(owner);
        }

        [Fact]
        public void StartsDisconnectedWithDeviceButtonsDisabled()
        {
            using (Form1 form = new Form1())
            {
                Assert.Equal("MELREBEX Hygrolink", form.Text);
                Assert.Equal("Disconnected", Field<ToolStripStatusLabel>(form, "LbStatusbar").Text);
                Assert.True(Field<ToolStripButton>(form, "BnConnect").Enabled);
                foreach (string name in new[] { "BnDisconnect", "BnDownload", "BnDelete" })
                    Assert.False(Field<ToolStripButton>(form, name).Enabled);
                Assert.False(Field<LinkLabel>(form, "LlbLanguage").Enabled);
            }
        }

        [Fact]
        public void AboutBoxShowsTheProgramsVersionData()
        {
            // Application.ExecutablePath is the running process's executable, which under a test
            // runner is the runner, so the about box is compared with that file's data; Form1's
            // assembly is checked separately below.
            FileVersionInfo info = FileVersionInfo.GetVersionInfo(Application.ExecutablePath);
            using (CAppAboutDlg about = new CAppAboutDlg())
            {
                Assert.Equal(info.ProductName, Field<GroupBox>(about, "GbFileDescription").Text);
                Assert.Equal(info.ProductMajorPart + "." + info.ProductMinorPart, Field<Label>(about, "LbVersion").Text);
                Assert.Equal(info.LegalCopyright, Field<Label>(about, "LbCopyright").Text);
            }
            FileVersionInfo program = FileVersionInfo.GetVersionInfo(typeof(Form1).Assembly.Location);
            Assert.Equal("Hygrolink", program.ProductName);
            Assert.Equal("2.1.0.0", program.ProductVersion);
        }
    }
}
