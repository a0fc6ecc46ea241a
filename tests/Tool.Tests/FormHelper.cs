using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using AOConvert;
using Test_Application;

namespace Tool.Tests
{
    // Reaches the real form's private controls and handlers, as a user's clicks would.
    static class FormHelper
    {
        public static T Get<T>(object form, string name) =>
            (T)form.GetType().GetField(name, BindingFlags.NonPublic | BindingFlags.Public | BindingFlags.Instance).GetValue(form);

        public static void Invoke(object form, string handler) =>
            form.GetType().GetMethod(handler, BindingFlags.NonPublic | BindingFlags.Instance).Invoke(form, new object[] { form, EventArgs.Empty });

        public static frmTest Open()
        {
            var form = new frmTest();
            form.Show();
            Application.DoEvents();
            return form;
        }

        // A name no other test (or earlier run) uses: databases, folders.
        public static string Unique(string prefix) => prefix + "_" + Guid.NewGuid().ToString("N").Substring(0, 8);
    }

    // The user at the tool: answers its message boxes with OK (keeping their texts), watches the progress
    // window and, when asked, presses its Cancel button.
    sealed class User : IDisposable
    {
        public readonly List<string> Messages = new List<string>(), Progress = new List<string>();
        readonly Timer _timer = new Timer { Interval = 50 };

        public User(bool cancel = false)
        {
            _timer.Tick += (s, e) =>
            {
                foreach (Form f in Application.OpenForms.Cast<Form>().ToList())
                {
                    if (f is frmProgress p && p.Visible)
                    {
                        Progress.Add(p.lblTableName.Text);
                        if (cancel && p.lblTableName.Text.StartsWith("Upgrading Table")) p.btnCancel.PerformClick();
                    }
                    else if (f.GetType().Name.Contains("MessageBox"))
                    {
                        var text = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance);
                        Messages.Add(text != null ? Convert.ToString(text.GetValue(f)) : f.Text);
                        f.Close();
                    }
                }
            };
            _timer.Start();
        }

        public void Dispose() => _timer.Dispose();
    }
}
