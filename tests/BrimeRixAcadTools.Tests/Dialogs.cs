using System;
using System.Linq;
using System.Windows.Forms;

namespace BrimeRixAcadTools.Tests
{
    /// <summary>Answers the dialog a command opens with ShowDialog: when it is up, reads it and presses a button or closes it.</summary>
    public static class Dialogs
    {
        public static void WhenShown<TForm>(Action<TForm> answer) where TForm : Form
        {
            var timer = new Timer { Interval = 50 };
            timer.Tick += (s, e) =>
            {
                // only once the dialog's loop runs: a tick while it is still being shown would close it before its loop
                var form = Application.OpenForms.OfType<TForm>().FirstOrDefault(f => f.Visible);
                if (form == null || !Application.MessageLoop) return;
                timer.Stop();
                timer.Dispose();
                answer(form);
                if (form.Visible) form.Close();
            };
            timer.Start();
        }

        public static T Control<T>(Form form, string name) where T : Control => (T)form.Controls.Find(name, true).Single();
    }
}
