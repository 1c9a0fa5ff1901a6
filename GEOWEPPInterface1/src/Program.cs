using System;
using System.Windows.Forms;

namespace GEOWEPPInterface1
{
    static class Program
    {
        /// <summary>
        /// The launcher starts in the GeoWEPP folder, which DirectoryWriter records.
        /// </summary>
        [STAThread]
        static void Main()
        {
            Application.EnableVisualStyles();
            Application.Run(new GeoWEPPMainWindow());
        }
    }
}
