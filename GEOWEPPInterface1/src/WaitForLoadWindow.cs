using System.Drawing;
using System.Windows.Forms;

namespace GEOWEPPInterface1
{
    /// <summary>
    /// A plain "please wait" window shown while a project is prepared.
    /// </summary>
    public class WaitForLoadWindow : Form
    {
        public WaitForLoadWindow()
        {
            Text = "GeoWEPP";
            ClientSize = new Size(320, 80);
            StartPosition = FormStartPosition.CenterScreen;
            Controls.Add(new Label { Text = "Please wait while the project is prepared...", Dock = DockStyle.Fill, TextAlign = ContentAlignment.MiddleCenter });
        }
    }
}
