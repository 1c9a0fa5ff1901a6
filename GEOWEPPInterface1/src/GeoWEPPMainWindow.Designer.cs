namespace GEOWEPPInterface1
{
    partial class GeoWEPPMainWindow
    {
        private System.ComponentModel.IContainer components = null;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        /// <summary>
        /// A label, a file box and its Browse button on one row.
        /// </summary>
        private System.Windows.Forms.TextBox FileRow(string caption, int top)
        {
            System.Windows.Forms.TextBox box = new System.Windows.Forms.TextBox();
            System.Windows.Forms.Button browse = new System.Windows.Forms.Button();
            System.Windows.Forms.Label label = new System.Windows.Forms.Label();
            label.Text = caption;
            label.SetBounds(10, top + 3, 200, 20);
            box.SetBounds(215, top, 270, 20);
            browse.Text = "Browse";
            browse.Tag = box;
            browse.SetBounds(495, top - 1, 75, 23);
            browse.Click += new System.EventHandler(this.Browse_Click);
            this.NewProjectGroup.Controls.Add(label);
            this.NewProjectGroup.Controls.Add(box);
            this.NewProjectGroup.Controls.Add(browse);
            return box;
        }

        private void InitializeComponent()
        {
            this.HeaderPic = new System.Windows.Forms.PictureBox();
            this.DemoGroup = new System.Windows.Forms.GroupBox();
            this.ExampleList = new System.Windows.Forms.ComboBox();
            this.StartDemoBtn = new System.Windows.Forms.Button();
            this.NewProjectGroup = new System.Windows.Forms.GroupBox();
            this.ProjectNameLabel = new System.Windows.Forms.Label();
            this.ProjectNameTxt = new System.Windows.Forms.TextBox();
            this.NewProjectBtn = new System.Windows.Forms.Button();
            this.LoadProjectBtn = new System.Windows.Forms.Button();
            this.KnownBugsBtn = new System.Windows.Forms.Button();
            this.SuspendLayout();
            // HeaderPic
            this.HeaderPic.Image = global::GEOWEPPInterface1.Properties.Resources.geo_wepp_header1;
            this.HeaderPic.SetBounds(12, 12, 580, 60);
            this.HeaderPic.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
            // DemoGroup
            this.DemoGroup.Text = "Start a demo project";
            this.DemoGroup.SetBounds(12, 80, 580, 55);
            this.ExampleList.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.ExampleList.SetBounds(10, 20, 300, 21);
            this.StartDemoBtn.Text = "Start Demo";
            this.StartDemoBtn.SetBounds(320, 19, 100, 23);
            this.StartDemoBtn.Click += new System.EventHandler(this.StartDemoBtn_Click);
            this.DemoGroup.Controls.Add(this.ExampleList);
            this.DemoGroup.Controls.Add(this.StartDemoBtn);
            // NewProjectGroup
            this.NewProjectGroup.Text = "Start a new project";
            this.NewProjectGroup.SetBounds(12, 145, 580, 280);
            this.DemTxt = FileRow("DEM (ASCII grid)", 20);
            this.SoilTxt = FileRow("Soil grid (optional)", 48);
            this.SoilDescTxt = FileRow("Soil description (optional)", 76);
            this.SoilDBTxt = FileRow("Soil database (optional)", 104);
            this.LandcovTxt = FileRow("Land-cover grid (optional)", 132);
            this.LandcovDescTxt = FileRow("Land-cover description (optional)", 160);
            this.LandcovDBTxt = FileRow("Land-cover database (optional)", 188);
            this.ProjectNameLabel.Text = "Project name";
            this.ProjectNameLabel.SetBounds(10, 219, 200, 20);
            this.ProjectNameTxt.SetBounds(215, 216, 270, 20);
            this.NewProjectBtn.Text = "Start New Project";
            this.NewProjectBtn.SetBounds(215, 245, 150, 23);
            this.NewProjectBtn.Click += new System.EventHandler(this.NewProjectBtn_Click);
            this.NewProjectGroup.Controls.Add(this.ProjectNameLabel);
            this.NewProjectGroup.Controls.Add(this.ProjectNameTxt);
            this.NewProjectGroup.Controls.Add(this.NewProjectBtn);
            // LoadProjectBtn
            this.LoadProjectBtn.Text = "Load Previous Saved Project";
            this.LoadProjectBtn.SetBounds(12, 435, 200, 25);
            this.LoadProjectBtn.Click += new System.EventHandler(this.LoadProjectBtn_Click);
            // KnownBugsBtn
            this.KnownBugsBtn.Text = "Known Bugs";
            this.KnownBugsBtn.SetBounds(222, 435, 120, 25);
            this.KnownBugsBtn.Click += new System.EventHandler(this.KnownBugsBtn_Click);
            // GeoWEPPMainWindow
            this.ClientSize = new System.Drawing.Size(604, 472);
            this.Controls.Add(this.HeaderPic);
            this.Controls.Add(this.DemoGroup);
            this.Controls.Add(this.NewProjectGroup);
            this.Controls.Add(this.LoadProjectBtn);
            this.Controls.Add(this.KnownBugsBtn);
            this.Text = "GeoWEPP";
            this.ResumeLayout(false);
        }

        #endregion

        private System.Windows.Forms.PictureBox HeaderPic;
        private System.Windows.Forms.GroupBox DemoGroup;
        internal System.Windows.Forms.ComboBox ExampleList;
        internal System.Windows.Forms.Button StartDemoBtn;
        private System.Windows.Forms.GroupBox NewProjectGroup;
        internal System.Windows.Forms.TextBox DemTxt;
        internal System.Windows.Forms.TextBox SoilTxt;
        internal System.Windows.Forms.TextBox SoilDescTxt;
        internal System.Windows.Forms.TextBox SoilDBTxt;
        internal System.Windows.Forms.TextBox LandcovTxt;
        internal System.Windows.Forms.TextBox LandcovDescTxt;
        internal System.Windows.Forms.TextBox LandcovDBTxt;
        private System.Windows.Forms.Label ProjectNameLabel;
        internal System.Windows.Forms.TextBox ProjectNameTxt;
        internal System.Windows.Forms.Button NewProjectBtn;
        internal System.Windows.Forms.Button LoadProjectBtn;
        internal System.Windows.Forms.Button KnownBugsBtn;
    }
}
