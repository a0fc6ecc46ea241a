/*
 * Opens the real form and checks how it starts and reacts. It starts in the default mode,
 * switching to the 2011 mode shows the engine fields with their defaults, the Windows
 * authentication choice disables login and password, Exit closes the form, and a marker file
 * beside the executable changes the captions.
 */
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Xunit;
using static Tool.Tests.FormHelper;

namespace Tool.Tests
{
    /// <summary>
    /// Sharing the "Tool" collection with OleDbTests keeps the tests that open the form from
    /// running at the same time.
    /// </summary>
    [Collection("Tool")]
    public class ToolStartTests
    {
        [Fact]
        public void Start_Is2012Mode_AndSwitchTo2011ShowsEngineFields()
        {
            using (var form = Open())
            {
                Assert.True(Get<RadioButton>(form, "rb2012").Checked);
                Assert.StartsWith("ArchiOffice 2012", Get<GroupBox>(form, "grpConvertFrom").Text);
                Assert.True(Get<ComboBox>(form, "cmbSQLServer").Visible);

                Get<RadioButton>(form, "rb2011").Checked = true;
                // Handles the queued messages from the mode switch before the fields and their
                // visibility are read.
                Application.DoEvents();
                Assert.Equal("localhost", Get<TextBox>(form, "txtAOServer").Text);
                Assert.Equal("archioffice2011", Get<TextBox>(form, "txtEngName").Text);
                Assert.Equal("5555", Get<TextBox>(form, "txtPortNo").Text);
                Assert.False(Get<ComboBox>(form, "cmbSQLServer").Visible);
                Assert.False(Get<ComboBox>(form, "cmbSQLAuth").Visible);
            }
        }

        [Fact]
        public void WindowsAuthentication_DisablesLoginAndPassword()
        {
            using (var form = Open())
            {
                var auth = Get<ComboBox>(form, "cmbAuthentication");
                // Index 1 must disable both fields. Setting it back to 0 must enable the login
                // again.
                auth.SelectedIndex = 1;
                Assert.False(Get<TextBox>(form, "txtLogin").Enabled);
                Assert.False(Get<TextBox>(form, "txtPassword").Enabled);
                auth.SelectedIndex = 0;
                Assert.True(Get<TextBox>(form, "txtLogin").Enabled);
            }
        }

        [Fact]
        public void Exit_ClosesTheTool()
        {
            using (var form = Open())
            {
                // PerformClick runs the Exit handler just as a user's click would.
                Get<Button>(form, "btExit").PerformClick();
                Application.DoEvents();
                // Closing must dispose the form and remove it from the open forms, not just hide
                // it.
                Assert.True(form.IsDisposed);
                Assert.DoesNotContain(form, Application.OpenForms.Cast<Form>());
            }
        }

        [Fact]
        public void MarkerFile_SwitchesCaptions()
        {
            // The file is written before the form opens, so the captions are set from it as the
            // form starts. The finally deletes it so later tests see the default captions.
            string marker = Path.Combine(Application.StartupPath, "engineeroffice.txt");
            File.WriteAllText(marker, "");
            try
            {
                using (var form = Open())
                {
                    Assert.Equal("EngineerOffice 2013 Conversion Tool", form.Text);
                    Assert.Equal("EngineerOffice 2013 :", Get<GroupBox>(form, "groupBox1").Text);
                    Assert.Contains("EngineerOffice", Get<RadioButton>(form, "rb2011").Text);
                }
            }
            finally { File.Delete(marker); }
        }
    }
}
