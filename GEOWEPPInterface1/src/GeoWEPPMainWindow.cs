using System;
using System.IO;
using System.Windows.Forms;
using ESRI.ArcGIS.ArcMapUI;
using ESRI.ArcGIS.Framework;

namespace GEOWEPPInterface1
{
    /// <summary>
    /// The launcher's main window: start a demo project, start a new project from the user's own
    /// grids, load a saved project, or read the known bugs.
    /// </summary>
    public partial class GeoWEPPMainWindow : Form
    {
        public GeoWEPPMainWindow()
        {
            InitializeComponent();
            foreach (string example in Directory.GetDirectories(GUIdirectories.geowepp_path + "\\Example_data"))
                ExampleList.Items.Add(Path.GetFileName(example));
            if (ExampleList.Items.Count > 0)
                ExampleList.SelectedIndex = 0;
        }

        private void StartDemoBtn_Click(object sender, EventArgs e)
        {
            if (ExampleList.SelectedItem != null)
                new StartDemo().GeoWEPPdemo(ExampleList.SelectedItem.ToString(), new WaitForLoadWindow());
        }

        /// <summary>
        /// An empty optional box passes "", for which the project makes its defaults.
        /// </summary>
        private void NewProjectBtn_Click(object sender, EventArgs e)
        {
            new StartNewProject().GeoWEPPnewProject(DemTxt.Text, SoilTxt.Text, LandcovTxt.Text, ProjectNameTxt.Text, new WaitForLoadWindow(),
                SoilDescTxt.Text, SoilDBTxt.Text, LandcovDescTxt.Text, LandcovDBTxt.Text);
        }

        /// <summary>
        /// Each Browse button fills the box named in its Tag.
        /// </summary>
        private void Browse_Click(object sender, EventArgs e)
        {
            OpenFileDialog dialog = new OpenFileDialog();
            if (dialog.ShowDialog() == DialogResult.OK)
                ((TextBox)((Button)sender).Tag).Text = dialog.FileName;
        }

        private void LoadProjectBtn_Click(object sender, EventArgs e)
        {
            OpenFileDialog dialog = new OpenFileDialog();
            dialog.Filter = "ArcMap documents (*.mxd)|*.mxd";
            if (dialog.ShowDialog() == DialogResult.OK)
                LoadPreviousProject(dialog.FileName);
        }

        /// <summary>
        /// Rewrites the directory files of the document's folder for this GeoWEPP folder, then opens
        /// the document in ArcMap.
        /// </summary>
        internal void LoadPreviousProject(string document)
        {
            string folder = Path.GetDirectoryName(document);
            DirectoryWriter.cmd2_writer(folder);
            DirectoryWriter.DirFileWriter(folder);
            LaunchMap.license();
            IDocument doc = new MxDocumentClass();
            IApplication arcMap = doc.Parent;
            arcMap.OpenDocument(document);
            arcMap.Visible = true;
        }

        private void KnownBugsBtn_Click(object sender, EventArgs e)
        {
            MessageBox.Show(KnownBugs.KnownBugsString, "Known Bugs");
        }
    }
}
