using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

using Bentley.Desktop.Application;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;
using Bentley.ECObjects.Schema.Query;
using Bentley.ECObjects.UI;
using Bentley.ECObjects.XML;
using Bentley.ECSystem;
using Bentley.ECSystem.Repository;
using Bentley.ECSystem.Session;


namespace Bentley.ECExchangeApplication.Controls
{
   partial class NewRepositoryDialog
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
            components.Dispose();
         base.Dispose(disposing);
      }

      #region Component Designer generated code

      /// <summary>
      /// Required method for Designer support - do not modify
      /// the contents of this method with the code editor.
      /// </summary>
      private void InitializeComponent()
      {
         System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(NewRepositoryDialog));
         this.panelButtons = new System.Windows.Forms.Panel();
         this.buttonCancel = new System.Windows.Forms.Button();
         this.buttonOK = new System.Windows.Forms.Button();
         this.panelControl = new System.Windows.Forms.Panel();
         this.newRepositoryControl = new Bentley.ECExchangeApplication.Controls.NewRepositoryControl();
         this.panelButtons.SuspendLayout();
         this.panelControl.SuspendLayout();
         this.SuspendLayout();
         // 
         // panelButtons
         // 
         this.panelButtons.Controls.Add(this.buttonCancel);
         this.panelButtons.Controls.Add(this.buttonOK);
         resources.ApplyResources(this.panelButtons, "panelButtons");
         this.panelButtons.Name = "panelButtons";
         // 
         // buttonCancel
         // 
         resources.ApplyResources(this.buttonCancel, "buttonCancel");
         this.buttonCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
         this.buttonCancel.Name = "buttonCancel";
         this.buttonCancel.UseVisualStyleBackColor = true;
         // 
         // buttonOK
         // 
         resources.ApplyResources(this.buttonOK, "buttonOK");
         this.buttonOK.DialogResult = System.Windows.Forms.DialogResult.OK;
         this.buttonOK.Name = "buttonOK";
         this.buttonOK.UseVisualStyleBackColor = true;
         // 
         // panelControl
         // 
         this.panelControl.Controls.Add(this.newRepositoryControl);
         resources.ApplyResources(this.panelControl, "panelControl");
         this.panelControl.Name = "panelControl";
         // 
         // newRepositoryControl
         // 
         this.newRepositoryControl.AllowChangeECPlugin = true;
         resources.ApplyResources(this.newRepositoryControl, "newRepositoryControl");
         this.newRepositoryControl.ECSession = null;
         this.newRepositoryControl.Name = "newRepositoryControl";
         this.newRepositoryControl.SelectedECPluginID = null;
         this.newRepositoryControl.ShowRepositoryTypeSelectionCombo = true;
         // 
         // NewRepositoryDialog
         // 
         this.AcceptButton = this.buttonOK;
         resources.ApplyResources(this, "$this");
         this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
         this.CancelButton = this.buttonCancel;
         this.Controls.Add(this.panelControl);
         this.Controls.Add(this.panelButtons);
         this.MaximizeBox = false;
         this.MinimizeBox = false;
         this.Name = "NewRepositoryDialog";
         this.ShowIcon = false;
         this.ShowInTaskbar = false;
         this.Load += new System.EventHandler(this.NewRepositoryDialog_Load);
         this.panelButtons.ResumeLayout(false);
         this.panelControl.ResumeLayout(false);
         this.ResumeLayout(false);

      }

      #endregion

      private Panel panelButtons;
      private Button buttonCancel;
      private Button buttonOK;
      private NewRepositoryControl newRepositoryControl;
      private Panel panelControl;
   }
}
