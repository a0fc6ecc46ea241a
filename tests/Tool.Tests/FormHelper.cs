using System;
using System.Reflection;
using System.Windows.Forms;

namespace Tool.Tests
{
    // Reaches the real form's private controls and handlers, as a user's clicks would.
    static class FormHelper
    {
        public static T Get<T>(object form, string name) =>
            (T)form.GetType().GetField(name, BindingFlags.NonPublic | BindingFlags.Public | BindingFlags.Instance).GetValue(form);

        public static void Invoke(object form, string handler) =>
            form.GetType().GetMethod(handler, BindingFlags.NonPublic | BindingFlags.Instance).Invoke(form, new object[] { form, EventArgs.Empty });

        public static Test_Application.frmTest Open()
        {
            var form = new Test_Application.frmTest();
            form.Show();
            Application.DoEvents();
            return form;
        }
    }
}
