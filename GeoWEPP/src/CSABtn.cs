/*
 * Handles the channel network button: before opening the network form, it offers to clear results
 * left by an earlier run. If subwta.asc exists together with ww2.prw and NewProject.txt, the user
 * is asked to start a new project. On yes, those files and useclimate.txt are deleted, the
 * subcatchment layer is removed, and NewRun is set. If only subwta.asc exists, just the
 * subcatchment is removed. If the user declines either prompt, the form is not opened. NewRun is
 * handed to frmCSA, which uses it to choose between the CreateNewRunNetwork and RecreateNetwork
 * commands.
 */
using System;
using ESRI.ArcGIS.Desktop.AddIns;
using ESRI.ArcGIS.ArcMapUI;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Carto;
using System.Windows.Forms;
using GeoWEPP.Modules;
using System.IO;

namespace GeoWEPP
{
    public class CSABtn : ESRI.ArcGIS.Desktop.AddIns.Button
    {

        public CSABtn()
        { }

        protected override void OnClick()
        {
            ArcMap.Application.CurrentTool = null;

            try
            {
                IMxDocument mxDoc = ArcMap.Document;
                
                // NewRun becomes true only when the user accepts the new-project prompt.
                bool NewRun = false;
                // FileGood stays true unless the user declines a prompt; it alone decides whether
                // frmCSA is shown.
                bool FileGood = true;

                string subcatchmentFile = Path.Combine(WorkingDirectory.WorkingDir, "subwta.asc");
                string weppRun = Path.Combine(WorkingDirectory.WorkingDir,"ww2.prw");
                string newProject = WorkingDirectory.WorkingDir + @"\NewProject.txt";
                string climateFileName = WorkingDirectory.WorkingDir + @"\useclimate.txt";

                modMiscProgs modMiscProgs = new modMiscProgs();
                modRasterDataManager modRasterDataManager = new modRasterDataManager();

                //If a subwta.asc file exists, ask if a new project is to be started
                if (File.Exists(subcatchmentFile))
                {
                    // Both ww2.prw and NewProject.txt must be present to offer a full new project.
                    // With only subwta.asc present, the else branch removes just the subcatchment.
                    if (File.Exists(weppRun) && File.Exists(newProject))
                    {
                        DialogResult decision = MessageBox.Show("This will start a new project.\nDo you want to continue?", "New Project?", MessageBoxButtons.YesNo);
                        if (DialogResult.Yes == decision)
                        {
                            //Delete the files that will cause WEPP to start a new project
                            modMiscProgs.DeleteFile(subcatchmentFile);
                            modMiscProgs.DeleteFile(weppRun);
                            modMiscProgs.DeleteFile(newProject);
                            modMiscProgs.DeleteFile(climateFileName);

                            NewRun = true;
                            // The map layer is removed along with the files, so the focus map no
                            // longer shows subcatchments whose source file has been deleted.
                            modRasterDataManager.DeleteRasterLayerAndDataset(WorkingDirectory.SubcatchmentsLayerName, mxDoc.FocusMap);

                        }
                        else
                            FileGood = false;
                    }
                    else
                    {
                        DialogResult decision = MessageBox.Show("This will delete the current subcatchment.\nDo you want to continue?", "Delete subcatchment", MessageBoxButtons.YesNo);
                        if (DialogResult.Yes == decision)
                        {
                            modMiscProgs.DeleteFile(subcatchmentFile);
                            modRasterDataManager.DeleteRasterLayerAndDataset(WorkingDirectory.SubcatchmentsLayerName, mxDoc.FocusMap);
                        }
                        else
                            FileGood = false;
                    }

                }
                // The refresh runs on every path, including when the user answered no or no
                // subwta.asc existed.
                mxDoc.ActivatedView.Refresh();
                mxDoc.UpdateContents();

                if (FileGood)
                {
                    frmCSA f = new frmCSA();
                    f.NewRun = NewRun;
                    f.TopMost = true;
                    f.Show();
                }

            }
            catch (Exception ex)
            {
                MessageBox.Show("An error has occured in popping up network delineation window:\n" + ex.Message, "ESRI AddIn Error");
            }


        }

        protected override void OnUpdate()
        {
            // The button is enabled whenever an ArcMap application object is available, regardless
            // of which project files exist.
            base.Enabled = ArcMap.Application != null;

        }
    }

}
