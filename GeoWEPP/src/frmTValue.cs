/*
 * Sets the tolerable erosion value in either tonnes per hectare or tons per acre, with the two
 * boxes kept in step. The checkbox decides which box is editable and which one OK reads. OK turns
 * that value into a task manager call. With ReRunWEPP false it sends NewTValue. With ReRunWEPP
 * true it writes newtvalue.txt and sends RerunWEPP. It then redraws the erosion pattern from
 * gridnames.txt and saves the document.
 */
using System;
using System.Windows.Forms;
using GeoWEPP.Modules;
using ESRI.ArcGIS.ArcMapUI;

namespace GeoWEPP
{
    public partial class frmTValue : Form
    {
        /// <summary>
        /// Set by the caller before Show; it picks which of the two branches in TValueBtn_Click
        /// runs.
        /// </summary>
        public bool ReRunWEPP = false;
        public frmTValue()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Only one box is editable at a time, and that box's TextChanged handler drives the other.
        /// </summary>
        private void UseEngUnitCB_CheckedChanged(object sender, EventArgs e)
        {
            if (!UseEngUnitCB.Checked)
            {
                thy_txt.Enabled = true;
                tay_txt.Enabled = false;
            }
            else
            {
                thy_txt.Enabled = false;
                tay_txt.Enabled = true;
            }
        }

        private void TValueBtn_Click(object sender, EventArgs e)
        {
            try
            {
                modMiscProgs modMiscProgs = new modMiscProgs();
                modRasterDataManager modRasterDataManager = new modRasterDataManager();
                IMxDocument mxDoc = ArcMap.Document;

                double TValue = 0;

                if (!UseEngUnitCB.Checked)
                    TValue = Convert.ToDouble(thy_txt.Text);
                else
                    TValue = Convert.ToDouble(tay_txt.Text);

                // A zero entry such as "0" or "0.0" is sent as 0.001. Negative values pass through
                // unchanged.
                if (TValue == 0)
                    TValue = 0.001;

                if (!ReRunWEPP)
                {
                    // The unit flag is written with bool.ToString, so it arrives as "True" or
                    // "False".
                    string[] commandCollection = { WorkingDirectory.WorkingDir + @"\", "NewTValue", TValue.ToString(), UseEngUnitCB.Checked.ToString() };
                    modMiscProgs.RunGWTaskManager(commandCollection);

                    string gridNameTextFile = WorkingDirectory.WorkingDir + @"\gridnames.txt";

                    // In this branch the erosion pattern is drawn only if the task manager
                    // produced gridnames.txt. The rerun branch calls CreateErosionPattern without
                    // that check and passes true.
                    if (System.IO.File.Exists(gridNameTextFile))
                        modRasterDataManager.CreateErosionPattern(gridNameTextFile, mxDoc, false);

                }
                else
                {
                    string newTValueTextFile = WorkingDirectory.WorkingDir + @"\newtvalue.txt";
                    modMiscProgs.CreateFile(newTValueTextFile);

                    // newtvalue.txt gets two lines, the value and the unit flag, before RerunWEPP
                    // is sent.
                    string[] fileCollection = { TValue.ToString(), UseEngUnitCB.Checked.ToString() };
                    modMiscProgs.FileWriter(newTValueTextFile, fileCollection);

                    string[] commandCollection = { WorkingDirectory.WorkingDir + @"\", "RerunWEPP" };
                    modMiscProgs.RunGWTaskManager(commandCollection);

                    modRasterDataManager.CreateErosionPattern(WorkingDirectory.WorkingDir + @"\gridnames.txt", mxDoc, true);
                }

                ArcMap.Application.SaveDocument(null);
                Application.Exit();


            }
            catch (Exception ex)
            {
                MessageBox.Show("Error in changing the Tolerable Value: \n" + ex.Message, "ESRI AddIn Error");
            }
        }

        private void CancelBtn_Click(object sender, EventArgs e)
        {
            Application.Exit();
        }

        private void thy_txt_TextChanged(object sender, EventArgs e)
        {
            try
            {
                // Checking the checkbox state stops the two handlers from feeding each other.
                // Setting tay_txt.Text fires tay_txt_TextChanged, which returns at once while
                // unchecked.
                if (thy_txt.Text != "" && !UseEngUnitCB.Checked)
                {
                    // A lone "." becomes "0." so the partial entry parses. Assigning Text
                    // re-enters this handler with "0.".
                    if (thy_txt.Text == ".")
                        thy_txt.Text = "0.";

                    double gThy = Convert.ToDouble(thy_txt.Text);
                    // For example, 1.0 gives 0.446, the default shown in the other box.
                    double gTay = gThy * 0.446;
                    tay_txt.Text = gTay.ToString();
                }
            }
            catch (Exception err)
            {
                MessageBox.Show("Incorrect input: \n" + err.Message, "ESRI AddIn Error");
                // Resetting to "1.0" re-enters the handler, which restores tay_txt to 0.446.
                thy_txt.Text = "1.0";
            }
        }

        private void tay_txt_TextChanged(object sender, EventArgs e)
        {
            try
            {
                if (tay_txt.Text != "" && UseEngUnitCB.Checked)
                {
                    if (tay_txt.Text == ".")
                        tay_txt.Text = "0.";
                    double gTay = Convert.ToDouble(tay_txt.Text);
                    // For example, 0.446 × 2.240 = 0.99904, so converting back does not return
                    // exactly 1.0.
                    double gThy = gTay * 2.240;
                    thy_txt.Text = gThy.ToString();
                }
            }
            catch (Exception err)
            {
                MessageBox.Show("Incorrect input: \n" + err.Message, "ESRI AddIn Error");
                // Resetting to "0.446" re-enters the handler and sets thy_txt from it.
                tay_txt.Text = "0.446";
            }
        }
    }
}
