/*
 * Implements a map tool that runs WEPP for the hillslope under the mouse click. The screen
 * position is converted to map coordinates and sent to the task manager as a WEPPonHill command.
 * If the task manager leaves yes.txt in the working directory, the WEPP windows program is started
 * with GeoWEPP.prj. The tool only acts after ww2.prw exists.
 */
using System;
using System.Linq;
using ESRI.ArcGIS.Desktop.AddIns;
using ESRI.ArcGIS.ArcMapUI;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Carto;
using System.Windows.Forms;
using GeoWEPP.Modules;
using System.IO;

namespace GeoWEPP
{
    public class LoadHillslopeOnWEPP : ESRI.ArcGIS.Desktop.AddIns.Tool 
    {
        public LoadHillslopeOnWEPP()
        {
        }

        protected override void OnMouseDown(Tool.MouseEventArgs arg)
        {
            base.OnMouseDown(arg);

            try
            {
                //Get the current view from the application and cast it to IActiveView 
                IMxApplication pApp = ArcMap.Application as IMxApplication;

                //Find the point that the mouse was clicked and convert it to a map point 
                IPoint pPoint = pApp.Display.DisplayTransformation.ToMapPoint(arg.X, arg.Y);

                modMiscProgs modMiscProgs = new modMiscProgs();
                if (File.Exists(WorkingDirectory.WorkingDir + @"\ww2.prw"))
                {
                    // Argument order: the working directory with a trailing backslash, the command
                    // name, x, y, then the WEPP directory with a trailing backslash. The
                    // coordinates use the current regional number format.
                    string[] commandCollection = { WorkingDirectory.WorkingDir + @"\", "WEPPonHill", pPoint.X.ToString(), pPoint.Y.ToString(), WorkingDirectory.WEPPDir + @"\" };
                    modMiscProgs.RunGWTaskManager(commandCollection);

                    // yes.txt is the only signal checked after the task manager call. If it is
                    // absent, nothing is launched and no message is shown.
                    if (File.Exists(WorkingDirectory.WorkingDir + @"\yes.txt"))
                        modMiscProgs.StartProcess(WorkingDirectory.WEPPDir + @"\WEPPWIN", "weppwin.exe", "GeoWEPP.prj");
                }
                else
                    MessageBox.Show("You have not performed a WEPP run yet", "Need to run WEPP at least once", MessageBoxButtons.OK);


                //Reset to no tool selected (Map Navigation)
                ArcMap.Application.CurrentTool = null;

            }
            catch (Exception e)
            {
                // On an exception, the reset of CurrentTool above is skipped, so the tool stays
                // active.
                MessageBox.Show("Error in loading hill slope to WEPP: \n" + e.Message, "ESRI AddIn Error");
            }
        }
        protected override void OnUpdate()
        {
        }
    }

}
