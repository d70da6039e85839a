using System;
using System.Windows.Forms;
using Bentley.RSS.Support;
using Bentley.RSS.Controls;

namespace Bentley.RSS
{
    partial class RssSettingsControls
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

        #region Component Designer generated code

        /// <summary> 
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(RssSettingsControls));
            this.splitContainer1 = new System.Windows.Forms.SplitContainer();
            this.splitContainer2 = new System.Windows.Forms.SplitContainer();
            this.tableLayoutPanel2 = new System.Windows.Forms.TableLayoutPanel();
            this.productGroup = new System.Windows.Forms.GroupBox();
            this.productTree = new System.Windows.Forms.TreeView();
            this.productLabel = new System.Windows.Forms.Label();
            this.splitContainerRegionCategory = new System.Windows.Forms.SplitContainer();
            this.regionTableLayoutPanel = new System.Windows.Forms.TableLayoutPanel();
            this.regionLabel = new System.Windows.Forms.Label();
            this.allRegionCheckBox = new System.Windows.Forms.CheckBox();
            this.regionGroup = new System.Windows.Forms.GroupBox();
            this.regionCheckedListBox = new CustomCheckedListBox();
            this.categoryTableLayoutPanel = new System.Windows.Forms.TableLayoutPanel();
            this.allCategoryCheckBox = new System.Windows.Forms.CheckBox();
            this.categoryGroup = new System.Windows.Forms.GroupBox();
            this.categoryCheckedListBox = new CustomCheckedListBox();
            this.categoryLabel = new System.Windows.Forms.Label();
            this.tableLayoutPanel1 = new System.Windows.Forms.TableLayoutPanel();
            this.closeButton = new System.Windows.Forms.Button();
            this.applyButton = new System.Windows.Forms.Button();
            this.isOpenReaderCheckBox = new System.Windows.Forms.CheckBox();
            this.splitContainer3 = new System.Windows.Forms.SplitContainer();
            this.helpTextBox = new System.Windows.Forms.TextBox();
            this.panel2 = new System.Windows.Forms.Panel();
            this.splitContainer1.Panel1.SuspendLayout();
            this.splitContainer1.Panel2.SuspendLayout();
            this.splitContainer1.SuspendLayout();
            this.splitContainer2.Panel1.SuspendLayout();
            this.splitContainer2.Panel2.SuspendLayout();
            this.splitContainer2.SuspendLayout();
            this.tableLayoutPanel2.SuspendLayout();
            this.productGroup.SuspendLayout();
            this.splitContainerRegionCategory.Panel1.SuspendLayout();
            this.splitContainerRegionCategory.Panel2.SuspendLayout();
            this.splitContainerRegionCategory.SuspendLayout();
            this.regionTableLayoutPanel.SuspendLayout();
            this.regionGroup.SuspendLayout();
            this.categoryTableLayoutPanel.SuspendLayout();
            this.categoryGroup.SuspendLayout();
            this.tableLayoutPanel1.SuspendLayout();
            this.splitContainer3.Panel1.SuspendLayout();
            this.splitContainer3.Panel2.SuspendLayout();
            this.splitContainer3.SuspendLayout();
            this.panel2.SuspendLayout();
            this.SuspendLayout();
            // 
            // splitContainer1
            // 
            this.splitContainer1.BackColor = System.Drawing.SystemColors.Control;
            resources.ApplyResources(this.splitContainer1, "splitContainer1");
            this.splitContainer1.FixedPanel = System.Windows.Forms.FixedPanel.Panel2;
            this.splitContainer1.Name = "splitContainer1";
            // 
            // splitContainer1.Panel1
            // 
            resources.ApplyResources(this.splitContainer1.Panel1, "splitContainer1.Panel1");
            this.splitContainer1.Panel1.Controls.Add(this.splitContainer2);
            // 
            // splitContainer1.Panel2
            // 
            this.splitContainer1.Panel2.Controls.Add(this.tableLayoutPanel1);
            // 
            // splitContainer2
            // 
            this.splitContainer2.BackColor = System.Drawing.SystemColors.Control;
            resources.ApplyResources(this.splitContainer2, "splitContainer2");
            this.splitContainer2.Name = "splitContainer2";
            this.splitContainer2.Panel1.Controls.Add(this.tableLayoutPanel2);
            this.splitContainer2.Panel2.Controls.Add(this.splitContainerRegionCategory);
            // 
            // tableLayoutPanel2
            // 
            resources.ApplyResources(this.tableLayoutPanel2, "tableLayoutPanel2");
            this.tableLayoutPanel2.Controls.Add(this.productGroup, 0, 1);
            this.tableLayoutPanel2.Controls.Add(this.productLabel, 0, 0);
            this.tableLayoutPanel2.Name = "tableLayoutPanel2";
            // 
            // productGroup
            // 
            this.productGroup.Controls.Add(this.productTree);
            resources.ApplyResources(this.productGroup, "productGroup");
            this.productGroup.Name = "productGroup";
            this.productGroup.TabStop = false;
            // 
            // productTree
            // 
            this.productTree.BorderStyle = System.Windows.Forms.BorderStyle.None;
            resources.ApplyResources(this.productTree, "productTree");
            this.productTree.ItemHeight = 20;
            this.productTree.Name = "productTree";
            this.productTree.AfterCheck += new System.Windows.Forms.TreeViewEventHandler(this.ProductTree_AfterCheck);
            this.productTree.NodeMouseClick += new System.Windows.Forms.TreeNodeMouseClickEventHandler(this.ProductTreeNode_Click);
            // 
            // productLabel
            // 
            resources.ApplyResources(this.productLabel, "productLabel");
            this.productLabel.Name = "productLabel";
            // 
            // splitContainerRegionCategory
            // 
            resources.ApplyResources(this.splitContainerRegionCategory, "splitContainerRegionCategory");
            this.splitContainerRegionCategory.Name = "splitContainerRegionCategory";
            // 
            // splitContainerRegionCategory.Panel1
            // 
            this.splitContainerRegionCategory.Panel1.Controls.Add(this.regionTableLayoutPanel);
            // 
            // splitContainerRegionCategory.Panel2
            // 
            this.splitContainerRegionCategory.Panel2.Controls.Add(this.categoryTableLayoutPanel);
            // 
            // regionTableLayoutPanel
            // 
            resources.ApplyResources(this.regionTableLayoutPanel, "regionTableLayoutPanel");
            this.regionTableLayoutPanel.Controls.Add(this.regionLabel, 0, 0);
            this.regionTableLayoutPanel.Controls.Add(this.allRegionCheckBox, 0, 2);
            this.regionTableLayoutPanel.Controls.Add(this.regionGroup, 0, 1);
            this.regionTableLayoutPanel.Name = "regionTableLayoutPanel";
            // 
            // regionLabel
            // 
            resources.ApplyResources(this.regionLabel, "regionLabel");
            this.regionLabel.Name = "regionLabel";
            // 
            // allRegionCheckBox
            // 
            resources.ApplyResources(this.allRegionCheckBox, "allRegionCheckBox");
            this.allRegionCheckBox.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(128)))), ((int)(((byte)(128)))), ((int)(((byte)(255)))));
            this.allRegionCheckBox.Name = "allRegionCheckBox";
            this.allRegionCheckBox.UseVisualStyleBackColor = true;
            this.allRegionCheckBox.Click += new System.EventHandler(this.AllRegionCheckBox_Click);
            this.allRegionCheckBox.CheckedChanged += new System.EventHandler(this.AllRegionCB_CheckedChanged);
            // 
            // regionGroup
            // 
            this.regionGroup.Controls.Add(this.regionCheckedListBox);
            resources.ApplyResources(this.regionGroup, "regionGroup");
            this.regionGroup.Name = "regionGroup";
            this.regionGroup.TabStop = false;
            // 
            // regionCheckedListBox
            // 
            this.regionCheckedListBox.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.regionCheckedListBox.CheckOnClick = true;
            resources.ApplyResources(this.regionCheckedListBox, "regionCheckedListBox");
            this.regionCheckedListBox.Name = "regionCheckedListBox";
            this.regionCheckedListBox.Sorted = true;
            this.regionCheckedListBox.ItemCheck += new System.Windows.Forms.ItemCheckEventHandler(this.Region_ItemCheck);
            // 
            // categoryTableLayoutPanel
            // 
            resources.ApplyResources(this.categoryTableLayoutPanel, "categoryTableLayoutPanel");
            this.categoryTableLayoutPanel.Controls.Add(this.allCategoryCheckBox, 0, 2);
            this.categoryTableLayoutPanel.Controls.Add(this.categoryGroup, 0, 1);
            this.categoryTableLayoutPanel.Controls.Add(this.categoryLabel, 0, 0);
            this.categoryTableLayoutPanel.Name = "categoryTableLayoutPanel";
            // 
            // allCategoryCheckBox
            // 
            resources.ApplyResources(this.allCategoryCheckBox, "allCategoryCheckBox");
            this.allCategoryCheckBox.Name = "allCategoryCheckBox";
            this.allCategoryCheckBox.UseVisualStyleBackColor = true;
            this.allCategoryCheckBox.Click += new System.EventHandler(this.AllCategoryCheckBox_Click);
            this.allCategoryCheckBox.CheckedChanged += new System.EventHandler(this.AllCategoriesCB_CheckedChanged);
            // 
            // categoryGroup
            // 
            this.categoryGroup.Controls.Add(this.categoryCheckedListBox);
            resources.ApplyResources(this.categoryGroup, "categoryGroup");
            this.categoryGroup.Name = "categoryGroup";
            this.categoryGroup.TabStop = false;
            // 
            // categoryCheckedListBox
            // 
            this.categoryCheckedListBox.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.categoryCheckedListBox.CheckOnClick = true;
            resources.ApplyResources(this.categoryCheckedListBox, "categoryCheckedListBox");
            this.categoryCheckedListBox.Name = "categoryCheckedListBox";
            this.categoryCheckedListBox.Sorted = true;
            this.categoryCheckedListBox.ItemCheck += new System.Windows.Forms.ItemCheckEventHandler(this.Category_ItemCheck);
            // 
            // categoryLabel
            // 
            resources.ApplyResources(this.categoryLabel, "categoryLabel");
            this.categoryLabel.Name = "categoryLabel";
            // 
            // tableLayoutPanel1
            // 
            resources.ApplyResources(this.tableLayoutPanel1, "tableLayoutPanel1");
            this.tableLayoutPanel1.Controls.Add(this.isOpenReaderCheckBox, 0, 0);
            this.tableLayoutPanel1.Controls.Add(this.applyButton, 3, 0);
            this.tableLayoutPanel1.Controls.Add(this.closeButton, 1, 0);
            this.tableLayoutPanel1.Name = "tableLayoutPanel1";
            // 
            // closeButton
            // 
            this.closeButton.AutoEllipsis = true;
            resources.ApplyResources(this.closeButton, "closeButton");
            this.closeButton.FlatAppearance.BorderSize = 0;
            this.closeButton.Name = "closeButton";
            this.closeButton.UseVisualStyleBackColor = true;
            this.closeButton.Click += new System.EventHandler(this.CloseButton_Click);
            // 
            // applyButton
            // 
            this.applyButton.AutoEllipsis = true;
            this.applyButton.BackColor = System.Drawing.SystemColors.Control;
            resources.ApplyResources(this.applyButton, "applyButton");
            this.applyButton.FlatAppearance.BorderSize = 0;
            this.applyButton.Name = "applyButton";
            this.applyButton.UseVisualStyleBackColor = false;
            this.applyButton.Click += new System.EventHandler(this.UpdateButton_Click);
            // 
            // isOpenReaderCheckBox
            // 
            resources.ApplyResources(this.isOpenReaderCheckBox, "isOpenReaderCheckBox");
            this.isOpenReaderCheckBox.Checked = false;
            this.isOpenReaderCheckBox.CheckState = System.Windows.Forms.CheckState.Checked;
            this.isOpenReaderCheckBox.Name = "isOpenReaderCheckBox";
            this.isOpenReaderCheckBox.UseVisualStyleBackColor = true;
            // 
            // splitContainer3
            // 
            resources.ApplyResources(this.splitContainer3, "splitContainer3");
            this.splitContainer3.FixedPanel = System.Windows.Forms.FixedPanel.Panel1;
            this.splitContainer3.Name = "splitContainer3";
            // 
            // splitContainer3.Panel1
            // 
            this.splitContainer3.Panel1.BackColor = System.Drawing.SystemColors.Window;
            this.splitContainer3.Panel1.Controls.Add(this.helpTextBox);
            resources.ApplyResources(this.splitContainer3.Panel1, "splitContainer3.Panel1");
            // 
            // splitContainer3.Panel2
            // 
            this.splitContainer3.Panel2.Controls.Add(this.panel2);
            resources.ApplyResources(this.splitContainer3.Panel2, "splitContainer3.Panel2");
            // 
            // helpTextBox
            // 
            this.helpTextBox.BackColor = System.Drawing.SystemColors.Control;
            this.helpTextBox.BorderStyle = System.Windows.Forms.BorderStyle.None;
            resources.ApplyResources(this.helpTextBox, "helpTextBox");
            this.helpTextBox.Name = "helpTextBox";
            this.helpTextBox.ReadOnly = true;
            this.helpTextBox.ShortcutsEnabled = false;
            // 
            // panel2
            // 
            this.panel2.BackColor = System.Drawing.SystemColors.Control;
            this.panel2.Controls.Add(this.splitContainer1);
            resources.ApplyResources(this.panel2, "panel2");
            this.panel2.Name = "panel2";
            // 
            // RssSettingsControls
            // 
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.SystemColors.Control;
            this.Controls.Add(this.splitContainer3);
            this.Name = "RssSettingsControls";
            this.splitContainer1.Panel1.ResumeLayout(false);
            this.splitContainer1.Panel2.ResumeLayout(false);
            this.splitContainer1.ResumeLayout(false);
            this.splitContainer2.Panel1.ResumeLayout(false);
            this.splitContainer2.Panel2.ResumeLayout(false);
            this.splitContainer2.ResumeLayout(false);
            this.tableLayoutPanel2.ResumeLayout(false);
            this.tableLayoutPanel2.PerformLayout();
            this.productGroup.ResumeLayout(false);
            this.splitContainerRegionCategory.Panel1.ResumeLayout(false);
            this.splitContainerRegionCategory.Panel2.ResumeLayout(false);
            this.splitContainerRegionCategory.ResumeLayout(false);
            this.regionTableLayoutPanel.ResumeLayout(false);
            this.regionTableLayoutPanel.PerformLayout();
            this.regionGroup.ResumeLayout(false);
            this.categoryTableLayoutPanel.ResumeLayout(false);
            this.categoryTableLayoutPanel.PerformLayout();
            this.categoryGroup.ResumeLayout(false);
            this.tableLayoutPanel1.ResumeLayout(false);
            this.tableLayoutPanel1.PerformLayout();
            this.splitContainer3.Panel1.ResumeLayout(false);
            this.splitContainer3.Panel1.PerformLayout();
            this.splitContainer3.Panel2.ResumeLayout(false);
            this.splitContainer3.ResumeLayout(false);
            this.panel2.ResumeLayout(false);
            this.ResumeLayout(false);

        }
        #endregion

        #region private fileds of controls
        private System.Windows.Forms.SplitContainer splitContainer1;
        private System.Windows.Forms.Label categoryLabel;
        private System.Windows.Forms.Label productLabel;
        private System.Windows.Forms.Label regionLabel;
        private System.Windows.Forms.Button closeButton;
        private System.Windows.Forms.Button applyButton;
        private System.Windows.Forms.Panel panel2;
        private System.Windows.Forms.GroupBox categoryGroup;
        private System.Windows.Forms.TableLayoutPanel tableLayoutPanel1;
        private System.Windows.Forms.GroupBox productGroup;
        private CustomCheckedListBox categoryCheckedListBox;
        private System.Windows.Forms.TreeView productTree;
        private System.Windows.Forms.SplitContainer splitContainer2;
        private System.Windows.Forms.TableLayoutPanel tableLayoutPanel2;
        private System.Windows.Forms.GroupBox regionGroup;
        private CustomCheckedListBox regionCheckedListBox;
        private System.Windows.Forms.SplitContainer splitContainer3;
        private System.Windows.Forms.CheckBox isOpenReaderCheckBox;
        private System.Windows.Forms.CheckBox allRegionCheckBox;
        private System.Windows.Forms.CheckBox allCategoryCheckBox;
        private System.Windows.Forms.SplitContainer splitContainerRegionCategory;
        private System.Windows.Forms.TableLayoutPanel regionTableLayoutPanel;
        private System.Windows.Forms.TableLayoutPanel categoryTableLayoutPanel;
        private TextBox helpTextBox;

        #endregion
    }
}
