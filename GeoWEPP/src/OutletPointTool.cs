using System;
using System.Linq;
using ESRI.ArcGIS.Desktop.AddIns;
using ESRI.ArcGIS.ArcMapUI;
using ESRI.ArcGIS.Geometry;
using System.Windows.Forms;
using GeoWEPP.Modules;
using System.IO;
using System.Globalization;
using ESRI.ArcGIS.Carto;

namespace GeoWEPP
{
    public class OutletPointTool : ESRI.ArcGIS.Desktop.AddIns.Tool
    {
        public OutletPointTool()
            : base()
        {
        }

        /// <summary>
        /// Clicking an outlet builds the subcatchments draining to that point. A channel network
        /// (netful.asc) must already exist.
        /// </summary>
        protected override void OnMouseDown(Tool.MouseEventArgs arg)
        {
            base.OnMouseDown(arg);

            try
            {
                IMxDocument mxDoc = ArcMap.Document;
                
                //Get the current view from the application and cast it to IActiveView 
                IMxApplication pApp = (IMxApplication)ArcMap.Application;

                //Find the point that the mouse was clicked and convert it to a map point 
                IPoint pPoint = pApp.Display.DisplayTransformation.ToMapPoint(arg.X, arg.Y);
                double x = pPoint.X;
                double y = pPoint.Y;

                string netfulAscFile = Path.Combine(WorkingDirectory.WorkingDir, "netful.asc");
                string subwtaAscFile = WorkingDirectory.WorkingDir + @"\subwta.asc";
                string prismFile = Path.Combine(WorkingDirectory.WorkingDir, "PRISM.PAR");
                string weppRun = WorkingDirectory.WorkingDir + @"\ww2.prw";
                string newProject = WorkingDirectory.WorkingDir + @"\NewProject.txt";

                modMiscProgs modMiscProgs = new modMiscProgs();

                modRasterDataManager modRasterDataManager = new modRasterDataManager();

                bool FileGood = true;
                bool NewRun = false;

                // ww2.prw and NewProject.txt together mark a finished run, so a new outlet starts
                // a new project. Declining leaves every file untouched.
                if (File.Exists(weppRun) && File.Exists(newProject))
                {
                    DialogResult decision = MessageBox.Show("This will start a Project.\nDo you want to continue?", "New project", MessageBoxButtons.YesNo);
                    if (System.Windows.Forms.DialogResult.Yes == decision)
                    {
                        //delete the prw and new project files to indicate a new project
                        modMiscProgs.DeleteFile(weppRun);
                        modMiscProgs.DeleteFile(newProject);

                        //delete the existing subcatchment asc file. This will always create a new subcatchment
                        modMiscProgs.DeleteFile(subwtaAscFile);
                        // Makes the task manager get CreateNewRunSubCatch instead of
                        // CreateSubCatch.
                        NewRun = true;

                        DialogResult answer = MessageBox.Show("Do you want to use the same climate for this project?", "Use same climate", MessageBoxButtons.YesNo);
                        string openFileName = WorkingDirectory.WorkingDir + @"\useclimate.txt";
                        // Yes keeps useclimate.txt only if it already exists, rewriting it with a
                        // single marker line. No deletes it.
                        if (System.Windows.Forms.DialogResult.Yes == answer)
                        {
                            if (File.Exists(openFileName))
                            {
                                modMiscProgs.CreateFile(openFileName);
                                string[] myFileCollection = { "Use Current Climate" };
                                modMiscProgs.FileWriter(openFileName, myFileCollection);
                            }
                        }
                        else
                            modMiscProgs.DeleteFile(openFileName);
                        
                    }
                    else
                        FileGood = false;
                }
                else if (File.Exists(subwtaAscFile) && !NewRun)
                {
                    // Reached only when no new project was started. An existing subcatchment grid
                    // is replaced only after the user confirms.
                    DialogResult decision = MessageBox.Show("The previous subcatchment asc file exists.\nThis will create a new subcatchment.\nDo you want to continue?", "New Subcatchments", MessageBoxButtons.YesNo);
                    if (System.Windows.Forms.DialogResult.No == decision)
                    {
                        FileGood = false;
                    }
                }





                // FileGood is false only when the user declined. Then nothing is run or saved, and
                // the tool stays selected.
                if (FileGood)
                {
                    //Run the GWTaskManager to create subcatchment
                    if (File.Exists(netfulAscFile))
                    {
                        //to always create a new subcatchment
                        modMiscProgs.DeleteFile(subwtaAscFile);

                        // PRISM.PAR gets four lines: the GeoWEPP directory, the WEPP directory
                        // with a trailing backslash, and the outlet x and y, written with a
                        // decimal point whatever the regional settings.
                        modMiscProgs.CreateFile(prismFile);              //Create the PRISM.PAR file
                        string[] commandCollection2 = { WorkingDirectory.GeoWEPPDir, WorkingDirectory.WEPPDir + @"\", x.ToString(CultureInfo.InvariantCulture), y.ToString(CultureInfo.InvariantCulture) };          //write the PRISM.PAR file
                        modMiscProgs.FileWriter(prismFile, commandCollection2);

                        // The task manager gets the working directory with a trailing backslash,
                        // the command name, and the outlet coordinates in map units, in the
                        // regional number format that the task manager reads them back with.
                        string[] commandCollection = { WorkingDirectory.WorkingDir + @"\", (NewRun)? "CreateNewRunSubCatch" : "CreateSubCatch", x.ToString(), y.ToString() };
                        modMiscProgs.RunGWTaskManager(commandCollection);

                        modMiscProgs.DeleteFile(Path.Combine(WorkingDirectory.WorkingDir, "utms.bat"));                                   


                        //Create the subcatchment polygon
                        if (File.Exists(subwtaAscFile))
                            modRasterDataManager.CreateSubcatchments(subwtaAscFile, mxDoc);
                    }
                    else
                        MessageBox.Show("Please create a network first");

                    // The document is saved even when no network existed and nothing was built.
                    ArcMap.Application.SaveDocument(null);

                    //Reset to no tool selected (Map Navigation)
                    ArcMap.Application.CurrentTool = null;

                }

            }
            catch (Exception ex)
            {
                MessageBox.Show("Error in creating watershed for outlet:\n" + ex.Message, "ESRI AddIn Error");
            }
        }
        protected override void OnUpdate()
        {

        }
    }

}
