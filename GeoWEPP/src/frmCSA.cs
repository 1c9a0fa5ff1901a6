/*
 * Runs channel network delineation from the CSA value in hectares and the MSCL value in meters. OK
 * removes the old netful.asc and asks the task manager to build the network. The command depends
 * on NewRun, which CSABtn sets. It then deletes network.bat, adds the channel raster to the map if
 * netful.asc was produced, and saves the document.
 */
using System;
using System.Windows.Forms;
using GeoWEPP.Modules;
using ESRI.ArcGIS.ArcMapUI;
using System.IO;

namespace GeoWEPP
{
    public partial class frmCSA : Form
    {
        /// <summary>
        /// Set by the caller before Show; true selects CreateNewRunNetwork, false selects
        /// RecreateNetwork.
        /// </summary>
        public bool NewRun;
        public frmCSA()
        {
            InitializeComponent();
        }

        private void OK_Click(object sender, EventArgs e)
        {
            try
            {
                IMxDocument mxDoc = ArcMap.Document;
                string networkBatFile = Path.Combine(WorkingDirectory.WorkingDir,"network.bat");
                string netfulAscFile = Path.Combine(WorkingDirectory.WorkingDir, "netful.asc");

                modMiscProgs modMiscProgs = new modMiscProgs();

                modRasterDataManager modRasterDataManager = new modRasterDataManager();

                // Deleting netful.asc first means the File.Exists check below can only find output
                // from this run.
                modMiscProgs.DeleteFile(netfulAscFile);

                // The two text box values are passed exactly as typed, without parsing, so the
                // task manager receives whatever the user entered.
                string[] commandCollection = { WorkingDirectory.WorkingDir + @"\", (NewRun)? "CreateNewRunNetwork" : "RecreateNetwork", txt_CSA.Text, txt_MSCL.Text };
                modMiscProgs.RunGWTaskManager(commandCollection);

                modMiscProgs.DeleteFile(networkBatFile);

                if (File.Exists(netfulAscFile))
                    modRasterDataManager.CreateChannel(netfulAscFile, mxDoc);

                ArcMap.Application.SaveDocument(null);
                Application.Exit();

            }
            catch (Exception ex)
            {
                MessageBox.Show("Error in CSA & MSCL Windows OK Button:\n" + ex.Message, "ESRI AddIn Error");
            }
        }

        

        private void Cancel_Click(object sender, EventArgs e)
        {
            Application.Exit();
        }
    }
}
