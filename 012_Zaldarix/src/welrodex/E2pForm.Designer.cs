namespace Zaldarix.welrodex
{
    partial class E2pForm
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

        private void InitializeComponent()
        {
            this.webBrowser = new System.Windows.Forms.WebBrowser();
            this.serverLabel = new System.Windows.Forms.Label();
            this.versionLabel = new System.Windows.Forms.Label();
            this.buttonPanel = new System.Windows.Forms.Panel();
            this.okButton = new System.Windows.Forms.Button();
            this.cancelButton = new System.Windows.Forms.Button();
            this.buttonPanel.SuspendLayout();
            this.SuspendLayout();
            // 
            // webBrowser
            // 
            this.webBrowser.Location = new System.Drawing.Point(0, 0);
            this.webBrowser.Size = new System.Drawing.Size(620, 440);
            this.webBrowser.Name = "webBrowser";
            // 
            // serverLabel
            // 
            this.serverLabel.Location = new System.Drawing.Point(12, 444);
            this.serverLabel.Size = new System.Drawing.Size(300, 17);
            this.serverLabel.Name = "serverLabel";
            // 
            // versionLabel
            // 
            this.versionLabel.Location = new System.Drawing.Point(12, 462);
            this.versionLabel.Size = new System.Drawing.Size(300, 17);
            this.versionLabel.Name = "versionLabel";
            // 
            // buttonPanel
            // 
            this.buttonPanel.Location = new System.Drawing.Point(0, 620);
            this.buttonPanel.Size = new System.Drawing.Size(620, 35);
            this.buttonPanel.Controls.Add(this.okButton);
            this.buttonPanel.Controls.Add(this.cancelButton);
            this.buttonPanel.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.buttonPanel.Name = "buttonPanel";
            // 
            // okButton
            // 
            this.okButton.Location = new System.Drawing.Point(452, 6);
            this.okButton.Size = new System.Drawing.Size(75, 23);
            this.okButton.Text = "Submit";
            this.okButton.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.okButton.Name = "okButton";
            this.okButton.UseVisualStyleBackColor = true;
            // 
            // cancelButton
            // 
            this.cancelButton.Location = new System.Drawing.Point(533, 6);
            this.cancelButton.Size = new System.Drawing.Size(75, 23);
            this.cancelButton.Text = "Cancel";
            this.cancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.cancelButton.Name = "cancelButton";
            this.cancelButton.UseVisualStyleBackColor = true;
            // 
            // E2pForm
            // 
            this.AcceptButton = this.okButton;
            this.ClientSize = new System.Drawing.Size(620, 655);
            this.Text = "Welrodex Registration";
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.AutoScroll = true;
            this.CancelButton = this.cancelButton;
            this.Controls.Add(this.webBrowser);
            this.Controls.Add(this.serverLabel);
            this.Controls.Add(this.versionLabel);
            this.Controls.Add(this.buttonPanel);
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "E2pForm";
            this.buttonPanel.ResumeLayout(false);
            this.ResumeLayout(false);
        }

        #endregion

        private System.Windows.Forms.WebBrowser webBrowser;
        private System.Windows.Forms.Label serverLabel;
        private System.Windows.Forms.Label versionLabel;
        private System.Windows.Forms.Panel buttonPanel;
        private System.Windows.Forms.Button okButton;
        private System.Windows.Forms.Button cancelButton;
    }
}
