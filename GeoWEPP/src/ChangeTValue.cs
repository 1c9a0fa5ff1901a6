/*
 * Opens the tolerable-value form, but only once ww2.prw exists in the working directory. Otherwise
 * it tells the user that a WEPP run is needed first.
 */
using ESRI.ArcGIS.Desktop.AddIns;
using ESRI.ArcGIS.ArcMapUI;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Carto;
using System.Windows.Forms;
using GeoWEPP.Modules;

namespace GeoWEPP
{
    public class ChangeTValue : ESRI.ArcGIS.Desktop.AddIns.Button
    {

        public ChangeTValue() : base() { }

        protected override void OnClick()
        {
            ArcMap.Application.CurrentTool = null;
            if (System.IO.File.Exists(WorkingDirectory.WorkingDir + @"\ww2.prw"))
            {
                frmTValue frmTValue = new frmTValue();
                // With ReRunWEPP false, the form sends NewTValue to the task manager to redraw the
                // erosion pattern, rather than writing newtvalue.txt and rerunning WEPP.
                frmTValue.ReRunWEPP = false;
                frmTValue.TopMost = true;
                frmTValue.Show();
            }
            else
                MessageBox.Show("You have not performed a WEPP run yet.", "Need to run WEPP at least once!", MessageBoxButtons.OK);
        }
        protected override void OnUpdate()
        {
        }
    }

}
