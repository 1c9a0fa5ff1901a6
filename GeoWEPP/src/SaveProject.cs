/*
 * Clears the active tool and saves the current ArcMap document. Any exception from either call is
 * reported in a message box rather than thrown into ArcMap.
 */
using System;
using ESRI.ArcGIS.Desktop.AddIns;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Carto;
using System.Windows.Forms;
using GeoWEPP.Modules;

namespace GeoWEPP
{
    public class SaveProject : ESRI.ArcGIS.Desktop.AddIns.Button
    {
        public SaveProject()
            : base()
        {
        }

        protected override void OnClick()
        {

            try
            {
                ArcMap.Application.CurrentTool = null;
                ArcMap.Application.SaveDocument(null);
            }
            catch (Exception e)
            {
                MessageBox.Show("Error in Saving Project: \n" + e.Message, "ESRI AddIn Error");
            }


        }

        protected override void OnUpdate()
        {
        }
    }

}
