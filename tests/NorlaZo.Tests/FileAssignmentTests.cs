/*
 * xUnit tests of ctrlFileAssignment for the PW5 extension. Checking a radio button on one control
 * instance writes or deletes the extension key under HKEY_CLASSES_ROOT, and a newly created
 * control must show the same choice, so the state has to live in the registry. A third test shows
 * frmMain and checks that every row keeps its button inside its own client area.
 */
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Microsoft.Win32;
using NorlaZo.Controls;
using NorlaZo.Forms;
using Xunit;

namespace NorlaZo.Tests
{
    public class FileAssignmentTests
    {
        /// <summary>
        /// Runs once before the first test, so the registry values and the empty exe file are in
        /// place before any control is created.
        /// </summary>
        static FileAssignmentTests()
        {
            // The version-5 setup values an installer writes, read once by clsQuaneVelInfo.
            string dir = Path.Combine(Path.GetTempPath(), "NorlaZoTest");
            Directory.CreateDirectory(dir);
            File.WriteAllText(Path.Combine(dir, "QuaneVelFrame.exe"), "");
            using (RegistryKey key = Registry.LocalMachine.CreateSubKey(@"SOFTWARE\QUANEVEL\QuaneVel 5.0"))
            {
                key.SetValue("SETUPVERSION", "5.0");
                key.SetValue("SETUPPATH", dir);
            }
        }

        /// <summary>
        /// Searches child controls recursively; Single throws when the name matches no control or
        /// more than one.
        /// </summary>
        static RadioButton Radio(Control ctrl, string name) => (RadioButton)ctrl.Controls.Find(name, true).Single();

        static ctrlFileAssignment NewControl() => new ctrlFileAssignment { Extension = enumPWExtension.PW5 };

        [Fact]
        public void AssignPW5WritesOpenCommandAndNewControlReadsItBack()
        {
            Radio(NewControl(), "rdAssignPW5").Checked = true;

            string command = (string)Registry.ClassesRoot.OpenSubKey(@"PW5\shell\openPW5\command").GetValue("");
            // The open command must end with the quoted exe path followed by the quoted "%1"
            // argument.
            Assert.EndsWith("QuaneVelFrame.exe\" \"%1\"", command);
            Assert.True(Radio(NewControl(), "rdAssignPW5").Checked);
        }

        [Fact]
        public void NotAssignedDeletesExtensionKey()
        {
            // Assigning first makes the PW5 key exist, so the next step really has to delete it.
            Radio(NewControl(), "rdAssignPW5").Checked = true;
            Radio(NewControl(), "rdAssingNothing").Checked = true;

            Assert.Null(Registry.ClassesRoot.OpenSubKey("PW5"));
            Assert.True(Radio(NewControl(), "rdAssingNothing").Checked);
        }

        [Fact]
        public void ShownWindowKeepsEachRowsButtonsInsideTheRow()
        {
            using (frmMain form = new frmMain())
            {
                form.Show();
                foreach (ctrlFileAssignment row in form.Controls.OfType<ctrlFileAssignment>())
                    Assert.True(row.ClientRectangle.Contains(Radio(row, "rdAssignPW5").Bounds), row.Text);
            }
        }
    }
}
