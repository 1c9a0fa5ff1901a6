using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using GeoWEPP.Modules;
using ESRI.ArcGIS.ArcMapUI;

namespace GeoWEPP
{
    partial class frmTValue
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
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
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.thy_txt = new System.Windows.Forms.TextBox();
            this.tay_txt = new System.Windows.Forms.TextBox();
            this.label1 = new System.Windows.Forms.Label();
            this.label2 = new System.Windows.Forms.Label();
            this.TValueBtn = new System.Windows.Forms.Button();
            this.CancelBtn = new System.Windows.Forms.Button();
            this.UseEngUnitCB = new System.Windows.Forms.CheckBox();
            this.SuspendLayout();
            // 
            // thy_txt
            // 
            this.thy_txt.Location = new System.Drawing.Point(45, 28);
            this.thy_txt.Name = "thy_txt";
            this.thy_txt.Size = new System.Drawing.Size(100, 22);
            this.thy_txt.TabIndex = 0;
            this.thy_txt.Text = "1.0";
            this.thy_txt.TextAlign = System.Windows.Forms.HorizontalAlignment.Right;
            this.thy_txt.TextChanged += new System.EventHandler(this.thy_txt_TextChanged);
            // 
            // tay_txt
            // 
            this.tay_txt.Enabled = false;
            this.tay_txt.Location = new System.Drawing.Point(45, 83);
            this.tay_txt.Name = "tay_txt";
            this.tay_txt.Size = new System.Drawing.Size(100, 22);
            this.tay_txt.TabIndex = 1;
            this.tay_txt.Text = "0.446";
            this.tay_txt.TextAlign = System.Windows.Forms.HorizontalAlignment.Right;
            this.tay_txt.TextChanged += new System.EventHandler(this.tay_txt_TextChanged);
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point(166, 31);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(136, 17);
            this.label1.TabIndex = 2;
            this.label1.Text = "Tones/Hectare/Year";
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Location = new System.Drawing.Point(166, 86);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(107, 17);
            this.label2.TabIndex = 3;
            this.label2.Text = "Tons/Acre/Year";
            // 
            // TValueBtn
            // 
            this.TValueBtn.Location = new System.Drawing.Point(317, 28);
            this.TValueBtn.Name = "TValueBtn";
            this.TValueBtn.Size = new System.Drawing.Size(75, 23);
            this.TValueBtn.TabIndex = 4;
            this.TValueBtn.Text = "OK";
            this.TValueBtn.UseVisualStyleBackColor = true;
            this.TValueBtn.Click += new System.EventHandler(this.TValueBtn_Click);
            // 
            // CancelBtn
            // 
            this.CancelBtn.Location = new System.Drawing.Point(317, 81);
            this.CancelBtn.Name = "CancelBtn";
            this.CancelBtn.Size = new System.Drawing.Size(75, 23);
            this.CancelBtn.TabIndex = 5;
            this.CancelBtn.Text = "Cancel";
            this.CancelBtn.UseVisualStyleBackColor = true;
            this.CancelBtn.Click += new System.EventHandler(this.CancelBtn_Click);
            // 
            // UseEngUnitCB
            // 
            this.UseEngUnitCB.AutoSize = true;
            this.UseEngUnitCB.Location = new System.Drawing.Point(45, 136);
            this.UseEngUnitCB.Name = "UseEngUnitCB";
            this.UseEngUnitCB.Size = new System.Drawing.Size(134, 21);
            this.UseEngUnitCB.TabIndex = 6;
            this.UseEngUnitCB.Text = "Use English Unit";
            this.UseEngUnitCB.UseVisualStyleBackColor = true;
            this.UseEngUnitCB.CheckedChanged += new System.EventHandler(this.UseEngUnitCB_CheckedChanged);
            // 
            // frmTValue
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(8F, 16F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(443, 186);
            this.Controls.Add(this.UseEngUnitCB);
            this.Controls.Add(this.CancelBtn);
            this.Controls.Add(this.TValueBtn);
            this.Controls.Add(this.label2);
            this.Controls.Add(this.label1);
            this.Controls.Add(this.tay_txt);
            this.Controls.Add(this.thy_txt);
            this.Name = "frmTValue";
            this.Text = "Set Tolerable Value";
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        private System.Windows.Forms.TextBox thy_txt;
        private System.Windows.Forms.TextBox tay_txt;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.Label label2;
        private System.Windows.Forms.Button TValueBtn;
        private System.Windows.Forms.Button CancelBtn;
        private System.Windows.Forms.CheckBox UseEngUnitCB;
    }
}
