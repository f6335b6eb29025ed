/*
 * Builds a small fixed-size About dialog in code. A label shows the sample's name plus the
 * VERSION_STR and COPYYEAR constants from frmMain, and a single OK button closes it.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace Autoprint_Sample
{
    /// <summary>
    /// The About box opened from the menu: the sample's name, version and copyright year.
    /// </summary>
    public class About : Form
    {
        public About()
        {
            Label text = new Label();
            text.Location = new Point(12, 12);
            text.Size = new Size(300, 60);
            text.Text = "Auto-print C# Sample\nVersion " + frmMain.VERSION_STR + "\nCopyright © " + frmMain.COPYYEAR;

            Button ok = new Button();
            ok.Text = "OK";
            // Giving the button a DialogResult makes a click close the form with OK when it is
            // shown modally. AcceptButton lets Enter do the same.
            ok.DialogResult = DialogResult.OK;
            ok.Location = new Point(237, 80);

            Text = "About Auto-print C# Sample";
            ClientSize = new Size(324, 115);
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = false;
            MinimizeBox = false;
            AcceptButton = ok;
            Controls.Add(text);
            Controls.Add(ok);
        }
    }
}
