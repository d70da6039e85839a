namespace Bentley.EC.Reporting.CrystalReports
    {
    partial class CrystalReport
        {
        private System.ComponentModel.IContainer components = null;

        #region Component Designer generated code

        private void InitializeComponent ()
            {
            this.reportViewer = new CrystalDecisions.Windows.Forms.CrystalReportViewer ();
            this.SuspendLayout ();
            // 
            // reportViewer
            // 
            this.reportViewer.ActiveViewIndex = -1;
            this.reportViewer.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.reportViewer.DisplayGroupTree = false;
            this.reportViewer.Dock = System.Windows.Forms.DockStyle.Fill;
            this.reportViewer.Location = new System.Drawing.Point (0, 0);
            this.reportViewer.Margin = new System.Windows.Forms.Padding (4, 4, 4, 4);
            this.reportViewer.Name = "reportViewer";
            this.reportViewer.SelectionFormula = "";
            this.reportViewer.Size = new System.Drawing.Size (615, 446);
            this.reportViewer.TabIndex = 1;
            this.reportViewer.ViewTimeSelectionFormula = "";
            // 
            // CrystalReport
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF (8F, 16F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add (this.reportViewer);
            this.Name = "CrystalReport";
            this.Size = new System.Drawing.Size (615, 446);
            this.ResumeLayout (false);
            }

        #endregion

        private CrystalDecisions.Windows.Forms.CrystalReportViewer reportViewer;
        }
    }
