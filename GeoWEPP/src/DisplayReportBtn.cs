/*
 * Five ArcMap commands (three buttons and two map tools) that hand work to external programs in
 * the map document's folder. Each command first clears the active tool. The buttons then start a
 * program or open a form. The two map tools convert the clicked pixel to map coordinates. Only if
 * ww2.prw already exists do they pass a task through RunGWTaskManager, which writes task.txt,
 * waits for GWTaskManager.exe to exit and deletes the file. Every folder comes from
 * WorkingDirectory on each call, so paths follow whichever document is open.
 */
using System;
using System.IO;
using System.Windows.Forms;
using ESRI.ArcGIS.Desktop.AddIns;
using ESRI.ArcGIS.ArcMapUI;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Carto;
using GeoWEPP.Modules;

namespace GeoWEPP
{
    /// <summary>
    /// Button that opens the report viewer. ShowReports.exe is started from the map document's
    /// folder with no arguments, and the click returns only after that program exits.
    /// </summary>
    public class DisplayReportBtn : ESRI.ArcGIS.Desktop.AddIns.Button
    {
        public DisplayReportBtn()
        {
        }

        protected override void OnClick()
        {
            try
            {
                // Clearing the current tool deactivates any active map tool, such as
                // HillSlopeInfoTool, so later map clicks are not handled by it.
                ArcMap.Application.CurrentTool = null;

                modMiscProgs modMisc = new modMiscProgs();

                modMisc.StartProcess(WorkingDirectory.WorkingDir, "ShowReports.exe", null);
            }
            catch (Exception ex)
            {
                System.Windows.Forms.MessageBox.Show("Error in opening ShowReport dialog: \n" + ex.Message, "ESRI AddIn Error");
            }
        }

        protected override void OnUpdate()
        {
        }
    }

    /// <summary>
    /// Map tool that turns each mouse press on the map into a HillPara task for GWTaskManager.exe
    /// at the clicked map position. It does this only when a run output file already exists.
    /// </summary>
    public class ChangeHillSlopeParaTool : ESRI.ArcGIS.Desktop.AddIns.Tool
    {
        public ChangeHillSlopeParaTool()
        {
        }

        protected override void OnMouseDown(MouseEventArgs arg)
        {
            base.OnMouseDown(arg);
            try
            {
                modMiscProgs modMisc = new modMiscProgs();

                //
                // Get the IMxApplication from the current ArcMap using the hook property
                //
                IMxApplication ThisApplication = ArcMap.Application as IMxApplication;

                //
                // map the mouse click from device coordinates to map coordinates where
                // the device coordinates are in pixel units
                // (i.e. 100 pixels down from top left is (100,100)
                //
                IPoint clickCoordinate = ThisApplication.Display.DisplayTransformation.ToMapPoint(arg.X, arg.Y);

                // This modal box must be dismissed before anything else happens, so a second press
                // during processing waits behind it. It appears even when the run check below
                // fails.
                System.Windows.Forms.MessageBox.Show("Change Hill Slope Parameter.",
                                                     "Double Click Prevention",
                                                      MessageBoxButtons.OK);
                //check WEPP running     
                string wepp_out = (WorkingDirectory.WorkingDir + "\\ww2.prw");

                // ww2.prw in the working folder marks that a model run has been done. Without it,
                // no task file is written and only a message is shown.
                if (File.Exists(wepp_out))
                {
                    // task.txt gets one entry per line: the working folder with a trailing
                    // backslash, the task keyword, the click's X and Y as text, and the WEPP
                    // folder with a trailing backslash. For a document in C:\Proj, the first line
                    // is C:\Proj\.
                    string[] task_txt ={WorkingDirectory.WorkingDir+"\\",
                                        "HillPara",
                                        clickCoordinate.X.ToString() ,
                                        clickCoordinate.Y.ToString() ,
                                        WorkingDirectory.WEPPDir + "\\" };

                    // Blocks until GWTaskManager.exe exits, after which task.txt is deleted, so
                    // the file exists only while the task runs.
                    modMisc.RunGWTaskManager(task_txt);
                }
                else
                {
                    System.Windows.Forms.MessageBox.Show("You have not performed a WEPP run yet", "Need to Run WEPP at least once!",
                                                          MessageBoxButtons.OK);
                }
            }
            catch (Exception ex)
            {
                System.Windows.Forms.MessageBox.Show("Error in changing Hill Slope Parameter: \n" + ex.Message, "ESRI AddIn Error");
            }
        }

        protected override void OnUpdate()
        {
        }
    }

    /// <summary>
    /// Button that reopens frmTValue in rerun mode once a model run output exists.
    /// </summary>
    public class RerunWEPP : ESRI.ArcGIS.Desktop.AddIns.Button
    {
        public RerunWEPP()
        {
        }

        protected override void OnClick()
        {
            ArcMap.Application.CurrentTool = null;

            // Without ww2.prw the click does nothing and shows no message, unlike the two map
            // tools.
            if (System.IO.File.Exists(WorkingDirectory.WorkingDir + "\\ww2.prw"))
            { 
                frmTValue frm = new GeoWEPP.frmTValue();
                // The flag is set before Show so it is already in place when the form is
                // displayed.
                frm.ReRunWEPP = true;
                frm.TopMost = true;
                // Show is non-modal, so OnClick returns at once while the form stays above other
                // windows.
                frm.Show();
            }
        }
        protected override void OnUpdate()
        {
        }
    }

    /// <summary>
    /// Button that accepts the delineated watershed. It runs the AcceptWatershed task, marks the
    /// project as run, draws the erosion pattern when the task produced gridnames.txt, and saves
    /// the map document.
    /// </summary>
    public class AcceptWatershed : ESRI.ArcGIS.Desktop.AddIns.Button
    {
        public AcceptWatershed()
        {
        }

        protected override void OnClick()
        {
            try
            {
                ArcMap.Application.CurrentTool = null;

                IMxDocument doc = ArcMap.Document;

                string sWatershedLayerFileName = WorkingDirectory.WorkingDir + "\\subwta.asc";
                string s_NewProject_txt = WorkingDirectory.WorkingDir + "\\NewProject.txt";
                string s_gridnames_txt = WorkingDirectory.WorkingDir + "\\gridnames.txt";

                modMiscProgs modMisc = new modMiscProgs();
                modRasterDataManager modRasterData = new modRasterDataManager();

                // subwta.asc in the working folder is required. Without it, only a message is
                // shown and no file is touched.
                if (System.IO.File.Exists(sWatershedLayerFileName))
                {
                    //Remove gridnames.txt
                    modMisc.DeleteFile(s_gridnames_txt);
                    
                    // Because gridnames.txt was deleted just before, the existence check after
                    // this task can only find a file written by this run. The task file here has
                    // just two lines: the folder and the keyword.
                    string[] task1 ={WorkingDirectory.WorkingDir + "\\",
                                     "AcceptWatershed"};

                    //To run GWTaskManager
                    modMisc.RunGWTaskManager(task1);

                    //Create new NewProject.txt
                    modMisc.CreateFile(s_NewProject_txt);

                    // NewProject.txt has just been recreated empty and now holds this single line,
                    // marking the project as already run.
                    string[] Parameter ={"Project already ran"};

                    // The erosion pattern step that follows gets the open document and true. It is
                    // skipped without a message when no gridnames.txt was produced, yet the
                    // document is still saved.
                    modMisc.FileWriter(s_NewProject_txt, Parameter);
                    
                    //Locate gridnames.txt and generate erosion pattern
                    if (System.IO.File.Exists(s_gridnames_txt))
                        modRasterData.CreateErosionPattern(s_gridnames_txt, doc, true);

                    //Save Map file
                    ArcMap.Application.SaveDocument(null);
                }
                else
                { System.Windows.Forms.MessageBox.Show("Subcatchment ASCII File is prerequired"); }
            }
            catch (Exception ex)
            {
                System.Windows.Forms.MessageBox.Show("Error in accepting watershed to run WEPP: \n" + ex.Message, "ESRI AddIn Error");
            }
        }

        protected override void OnUpdate()
        {
        }
    }

    /// <summary>
    /// Map tool that works like ChangeHillSlopeParaTool but sends a HillInfo task of four lines:
    /// working folder, keyword, X and Y, without the WEPP folder.
    /// </summary>
    public class HillSlopeInfoTool : ESRI.ArcGIS.Desktop.AddIns.Tool
    {
        public HillSlopeInfoTool()
        {
        }

        protected override void OnMouseDown(MouseEventArgs arg)
        {
            base.OnMouseDown(arg);
            try
            {
                modMiscProgs modMisc = new modMiscProgs();

                //
                // Get the IMxApplication from the current ArcMap using the hook property
                //
                IMxApplication ThisApplication = ArcMap.Application as IMxApplication;

                //
                // map the mouse click from device coordinates to map coordinates where
                // the device coordinates are in pixel units
                // (i.e. 100 pixels down from top left is (100,100)
                //
                IPoint clickCoordinate = ThisApplication.Display.DisplayTransformation.ToMapPoint(arg.X, arg.Y);

                // Same modal pause as in ChangeHillSlopeParaTool; processing continues only after
                // it is closed.
                System.Windows.Forms.MessageBox.Show("Get Hill Parameter Information",
                                                     "Double Click Prevention",
                                                      MessageBoxButtons.OK);
                                                     

                //check WEPP running     
                string wepp_out = (WorkingDirectory.WorkingDir + "\\ww2.prw");

                if (File.Exists(wepp_out))
                {
                    string[] task_txt ={WorkingDirectory.WorkingDir + "\\",
                                         "HillInfo",
                                         clickCoordinate.X.ToString(),
                                         clickCoordinate.Y.ToString() };

                    modMisc.RunGWTaskManager(task_txt);
                }
                else
                {
                    System.Windows.Forms.MessageBox.Show("You have not perform a WEPP run yet",
                                                          "Need to run WEPP at least once!",
                                                           MessageBoxButtons.OK);
                }
            }
            catch (Exception ex)
            {
                System.Windows.Forms.MessageBox.Show("Error in get Hill slope info: \n" + ex.Message, "ESRI AddIn Error");
            }
        }

        protected override void OnUpdate()
        {
        }
    }
}
