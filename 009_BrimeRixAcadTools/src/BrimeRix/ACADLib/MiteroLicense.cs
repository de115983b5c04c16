using System.Drawing;
using System.Windows.Forms;
using Mitero.Translations;

namespace BrimeRix.ACADLib
{
    /// <summary>
    /// The maker's licence check. A licence is granted by the maker's licensing service, which
    /// cannot be reached here, so Status stays false: the check is in force and every licensed
    /// command refuses. No key is made and nothing passes it.
    /// </summary>
    public static class MiteroLicense
    {
        public static bool Status => false;

        public static void ShowLicenseDialog()
        {
            ShowMessage("License".Translate(), "No valid license was found for this computer.".Translate());
        }

        /// <summary>Tells the user that no licence or trial is in force.</summary>
        public static void ShowTrialExpiresDialogue()
        {
            if (Status) return;
            ShowMessage("Trial".Translate(), "The trial period has expired or no license was found.".Translate());
        }

        private static void ShowMessage(string title, string text)
        {
            using (var form = new Form { Text = title, Size = new Size(360, 150), StartPosition = FormStartPosition.CenterScreen })
            {
                form.Controls.Add(new Label { Text = text, Dock = DockStyle.Fill, TextAlign = ContentAlignment.MiddleCenter });
                var ok = new Button { Text = "OK", DialogResult = DialogResult.OK, Dock = DockStyle.Bottom };
                form.Controls.Add(ok);
                form.AcceptButton = ok;
                Autodesk.AutoCAD.ApplicationServices.Application.ShowModalDialog(form);
            }
        }
    }
}
