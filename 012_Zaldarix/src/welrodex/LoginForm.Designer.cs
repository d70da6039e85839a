namespace Zaldarix.welrodex
{
    partial class LoginForm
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
            this.accountLabel = new System.Windows.Forms.Label();
            this.accountTextBox = new System.Windows.Forms.TextBox();
            this.loginLabel = new System.Windows.Forms.Label();
            this.loginTextBox = new System.Windows.Forms.TextBox();
            this.passwordLabel = new System.Windows.Forms.Label();
            this.passwordTextBox = new System.Windows.Forms.TextBox();
            this.serverLabel = new System.Windows.Forms.Label();
            this.versionLabel = new System.Windows.Forms.Label();
            this.okButton = new System.Windows.Forms.Button();
            this.cancelButton = new System.Windows.Forms.Button();
            this.SuspendLayout();
            // 
            // accountLabel
            // 
            this.accountLabel.Location = new System.Drawing.Point(12, 15);
            this.accountLabel.Size = new System.Drawing.Size(90, 17);
            this.accountLabel.Text = "Account:";
            this.accountLabel.Name = "accountLabel";
            // 
            // accountTextBox
            // 
            this.accountTextBox.Location = new System.Drawing.Point(110, 12);
            this.accountTextBox.Size = new System.Drawing.Size(220, 20);
            this.accountTextBox.Name = "accountTextBox";
            // 
            // loginLabel
            // 
            this.loginLabel.Location = new System.Drawing.Point(12, 45);
            this.loginLabel.Size = new System.Drawing.Size(90, 17);
            this.loginLabel.Text = "Login:";
            this.loginLabel.Name = "loginLabel";
            // 
            // loginTextBox
            // 
            this.loginTextBox.Location = new System.Drawing.Point(110, 42);
            this.loginTextBox.Size = new System.Drawing.Size(220, 20);
            this.loginTextBox.Name = "loginTextBox";
            // 
            // passwordLabel
            // 
            this.passwordLabel.Location = new System.Drawing.Point(12, 75);
            this.passwordLabel.Size = new System.Drawing.Size(90, 17);
            this.passwordLabel.Text = "Password:";
            this.passwordLabel.Name = "passwordLabel";
            // 
            // passwordTextBox
            // 
            this.passwordTextBox.Location = new System.Drawing.Point(110, 72);
            this.passwordTextBox.Size = new System.Drawing.Size(220, 20);
            this.passwordTextBox.Name = "passwordTextBox";
            this.passwordTextBox.UseSystemPasswordChar = true;
            // 
            // serverLabel
            // 
            this.serverLabel.Location = new System.Drawing.Point(12, 105);
            this.serverLabel.Size = new System.Drawing.Size(318, 17);
            this.serverLabel.Name = "serverLabel";
            // 
            // versionLabel
            // 
            this.versionLabel.Location = new System.Drawing.Point(12, 125);
            this.versionLabel.Size = new System.Drawing.Size(318, 17);
            this.versionLabel.Name = "versionLabel";
            // 
            // okButton
            // 
            this.okButton.Location = new System.Drawing.Point(174, 150);
            this.okButton.Size = new System.Drawing.Size(75, 23);
            this.okButton.Text = "OK";
            this.okButton.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.okButton.Name = "okButton";
            this.okButton.UseVisualStyleBackColor = true;
            // 
            // cancelButton
            // 
            this.cancelButton.Location = new System.Drawing.Point(255, 150);
            this.cancelButton.Size = new System.Drawing.Size(75, 23);
            this.cancelButton.Text = "Cancel";
            this.cancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.cancelButton.Name = "cancelButton";
            this.cancelButton.UseVisualStyleBackColor = true;
            // 
            // LoginForm
            // 
            this.AcceptButton = this.okButton;
            this.ClientSize = new System.Drawing.Size(342, 185);
            this.Text = "Welrodex Login";
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.CancelButton = this.cancelButton;
            this.Controls.Add(this.accountLabel);
            this.Controls.Add(this.accountTextBox);
            this.Controls.Add(this.loginLabel);
            this.Controls.Add(this.loginTextBox);
            this.Controls.Add(this.passwordLabel);
            this.Controls.Add(this.passwordTextBox);
            this.Controls.Add(this.serverLabel);
            this.Controls.Add(this.versionLabel);
            this.Controls.Add(this.okButton);
            this.Controls.Add(this.cancelButton);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "LoginForm";
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        #endregion

        private System.Windows.Forms.Label accountLabel;
        private System.Windows.Forms.TextBox accountTextBox;
        private System.Windows.Forms.Label loginLabel;
        private System.Windows.Forms.TextBox loginTextBox;
        private System.Windows.Forms.Label passwordLabel;
        private System.Windows.Forms.TextBox passwordTextBox;
        private System.Windows.Forms.Label serverLabel;
        private System.Windows.Forms.Label versionLabel;
        private System.Windows.Forms.Button okButton;
        private System.Windows.Forms.Button cancelButton;
    }
}
