/*
 * Launches weppwin.exe from the WEPPWIN folder under the WEPP directory, but only after a WEPP run
 * has left ww2.prw in the working directory. Any exception is shown in a message box instead of
 * propagating into ArcMap.
 */
using System;
using ESRI.ArcGIS.Desktop.AddIns;
using ESRI.ArcGIS.ArcMapUI;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Carto;
using System.Windows.Forms;
using GeoWEPP.Modules;

namespace GeoWEPP
{
    public class GotoWEPP : ESRI.ArcGIS.Desktop.AddIns.Button
    {
        public GotoWEPP()
            : base()
        {
        }

        protected override void OnClick()
        {
            try
            {
                ArcMap.Application.CurrentTool = null;
                if (System.IO.File.Exists(WorkingDirectory.WorkingDir + @"\ww2.prw"))
                {

                    modMiscProgs modMiscProgs = new modMiscProgs();
                    // Unlike the hillslope tool, this passes no arguments, so WEPP opens without a
                    // project file named on its command line.
                    modMiscProgs.StartProcess(WorkingDirectory.WEPPDir + @"\WEPPWIN", "weppwin.exe", null);
                }
                else
                    MessageBox.Show("You have not performed a WEPP run yet", "Need to run WEPP at least once", MessageBoxButtons.OK);
            }
            catch (Exception e)
            {
                MessageBox.Show("Error in going to WEPP: \n" + e.Message, "ESRI AddIn Error");
            }

        }

        protected override void OnUpdate()
        {
        }
    }

}
