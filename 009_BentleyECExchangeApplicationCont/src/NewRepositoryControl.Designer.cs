using System;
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
   partial class NewRepositoryControl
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
         System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(NewRepositoryControl));
         this.labelECPlugin = new System.Windows.Forms.Label();
         this.comboBoxRepositoryType = new System.Windows.Forms.ComboBox();
         this.panelCombo = new System.Windows.Forms.Panel();
         this.panel = new System.Windows.Forms.Panel();
         this.panelCombo.SuspendLayout();
         this.SuspendLayout();
         // 
         // labelECPlugin
         // 
         resources.ApplyResources(this.labelECPlugin, "labelECPlugin");
         this.labelECPlugin.Name = "labelECPlugin";
         this.labelECPlugin.UseCompatibleTextRendering = true;
         // 
         // comboBoxRepositoryType
         // 
         resources.ApplyResources(this.comboBoxRepositoryType, "comboBoxRepositoryType");
         this.comboBoxRepositoryType.FormattingEnabled = true;
         this.comboBoxRepositoryType.Name = "comboBoxRepositoryType";
         // 
         // panelCombo
         // 
         this.panelCombo.Controls.Add(this.comboBoxRepositoryType);
         this.panelCombo.Controls.Add(this.labelECPlugin);
         resources.ApplyResources(this.panelCombo, "panelCombo");
         this.panelCombo.Name = "panelCombo";
         // 
         // panel
         // 
         resources.ApplyResources(this.panel, "panel");
         this.panel.Name = "panel";
         // 
         // NewRepositoryControl
         // 
         resources.ApplyResources(this, "$this");
         this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
         this.Controls.Add(this.panel);
         this.Controls.Add(this.panelCombo);
         this.Name = "NewRepositoryControl";
         this.Load += new System.EventHandler(this.NewRepositoryControl_Load);
         this.panelCombo.ResumeLayout(false);
         this.panelCombo.PerformLayout();
         this.ResumeLayout(false);

      }

      #endregion

      private Label labelECPlugin;
      private ComboBox comboBoxRepositoryType;
      private Panel panelCombo;
      private Panel panel;
   }
}
