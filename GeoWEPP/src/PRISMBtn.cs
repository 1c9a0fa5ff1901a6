/*
 * Starts GWPrism.exe from the working directory with no arguments, reporting any exception in a
 * message box. Unlike the WEPP buttons, it does not check for ww2.prw first.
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
    public class PRISMBtn : ESRI.ArcGIS.Desktop.AddIns.Button
    {
        public PRISMBtn() : base() { }

        protected override void OnClick()
        {
            try
            {
                modMiscProgs modMiscProgs = new modMiscProgs();
                modMiscProgs.StartProcess(WorkingDirectory.WorkingDir, "GWPrism.exe", null);
            }
            catch (Exception e)
            {
                MessageBox.Show("Error in PRISM: \n" + e.Message, "ESRI AddIn Error");
            }
        }
        protected override void OnUpdate()
        {
        }
    }

}
