/*
 * The main window of the exchange application. It hosts an ExchangeMainControl and sends every
 * menu and toolbar command to it. The form gives the control a session when it is built and closes
 * that session in Dispose. When the control raises AllowedOperationsUpdated, each command's menu
 * item and toolbar button are enabled or disabled together. Window bounds, window state and
 * toolbar visibility are kept in a per-user XML config file: they are restored on Load, bounds are
 * saved on every Resize and Move, and the state is saved on Closing. Closing first asks whether to
 * save a modified definition.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.IO;
using System.Reflection;

using Bentley.ECExchange;
using Bentley.ECObjects;
using Bentley.ECObjects.Schema;
using Bentley.ECObjects.Instance;
using Bentley.ECExchange.Configuration;
using Bentley.ECSystem.Session;
using Bentley.ECPresentation.Controls;
using Bentley.ECSystem.Persistence;
using Bentley.ECExchangeApplication.Utilities;

namespace Bentley.ECExchangeApplication.Controls
   {
    /// <summary>
    /// Summary description for MainForm.
    /// </summary>
    public class MainForm : System.Windows.Forms.Form
        {
        /// <summary>
        /// The order matters here. InitializeComponent sets mainControl.ECSession to null, so the
        /// real session has to be assigned after it.
        /// </summary>
        public MainForm ()
            {
            InitializeComponent ();
            this.mainControl.ECSession = SessionManager.CreateSession ();
            }

        protected override void Dispose (bool disposing)
            {
            // The session is closed on both Dispose paths, including the one with disposing false,
            // and before the designer components are released.
            SessionManager.CloseSession (this.mainControl.ECSession);
            if (disposing)
                {
                if (components != null)
                    {
                    components.Dispose ();
                    }
                }
            base.Dispose (disposing);
            }


        /// <summary>
        /// Builds the config file path again on every access. The path is the local user app-data
        /// folder plus the file name of the calling assembly's CodeBase plus ".cfg". For example,
        /// an assembly loaded from App.exe gives "&lt;LocalUserAppDataPath&gt;\App.exe.cfg".
        /// </summary>
        private static Preferences XMLConfig
            {
            get
                {
                Assembly thisApp = System.Reflection.Assembly.GetCallingAssembly ();
                string fileName = Path.GetFileName (thisApp.CodeBase);
                string SettingsPath = Application.LocalUserAppDataPath + "\\" + fileName + ".cfg";
                return Preferences.GetXmlConfig (SettingsPath);
                }
            }

        #region Windows Form Designer generated code
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components;

        private System.Windows.Forms.ImageList imageList;
        private System.Windows.Forms.ToolStrip toolBarExchange;
        private System.Windows.Forms.ToolStripButton toolStripButtonExecute;
        private System.Windows.Forms.ToolStripButton toolStripButtonNew;
        private System.Windows.Forms.ToolStripButton toolStripButtonDelete;
        private System.Windows.Forms.ToolStripButton toolStripButtonSave;
        private System.Windows.Forms.ToolStripSeparator toolStripSeparator1;
        private System.Windows.Forms.ToolStripSeparator toolStripSeparator2;
        /// <summary>
        /// The form has no logic of its own for definitions or exchanges. Every command below calls
        /// a method on this control.
        /// </summary>
        private ExchangeMainControl mainControl;
        private System.Windows.Forms.StatusBar statusBar;
        private System.Windows.Forms.MenuStrip menuStrip;
        private System.Windows.Forms.ToolStripMenuItem miExchange;
        private System.Windows.Forms.ToolStripMenuItem miNewSession;
        private System.Windows.Forms.ToolStripMenuItem miDeleteSession;
        private System.Windows.Forms.ToolStripMenuItem miSaveSession;
        private System.Windows.Forms.ToolStripSeparator toolStripMenuItem1;
        private System.Windows.Forms.ToolStripMenuItem miExecute;
        private System.Windows.Forms.ToolStripSeparator toolStripMenuItem2;
        /// <summary>
        /// This is the item that closes the form, through menuItemExit_Click.
        /// </summary>
        private System.Windows.Forms.ToolStripMenuItem miExist;
        private System.Windows.Forms.ToolStripMenuItem miView;
        /// <summary>
        /// This item's Click handler is attached in MainForm_Load, not in InitializeComponent.
        /// </summary>
        private System.Windows.Forms.ToolStripMenuItem miViewToolbar;
        private System.Windows.Forms.ToolStripMenuItem helpToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem miAbout;
        private System.Windows.Forms.ToolStripMenuItem miViewButtons;
        private System.Windows.Forms.ToolStripButton tsbValidate;
        private System.Windows.Forms.ToolStripMenuItem miValidate;
        private System.Windows.Forms.ToolStripSeparator toolStripMenuItem4;
        private System.Windows.Forms.Label labelSeparator;
        private System.Windows.Forms.ToolStripMenuItem toolsToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem miAnalyzeRepositoryCompatibility;
        private System.Windows.Forms.ToolStripMenuItem miDifferencing;
        private System.Windows.Forms.ToolStripButton tsbDifferencing;
        private System.Windows.Forms.ToolStripMenuItem createDefinitionCopyToolStripMenuItem;
        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent ()
            {
            this.components = new System.ComponentModel.Container ();
            // Most text, images, sizes and positions for the controls come from this resource
            // manager instead of being set in code.
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager (typeof (MainForm));
            this.imageList = new System.Windows.Forms.ImageList (this.components);
            this.statusBar = new System.Windows.Forms.StatusBar ();
            this.menuStrip = new System.Windows.Forms.MenuStrip ();
            this.miExchange = new System.Windows.Forms.ToolStripMenuItem ();
            this.miNewSession = new System.Windows.Forms.ToolStripMenuItem ();
            this.createDefinitionCopyToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem ();
            this.miDeleteSession = new System.Windows.Forms.ToolStripMenuItem ();
            this.miSaveSession = new System.Windows.Forms.ToolStripMenuItem ();
            this.toolStripMenuItem4 = new System.Windows.Forms.ToolStripSeparator ();
            this.miValidate = new System.Windows.Forms.ToolStripMenuItem ();
            this.toolStripMenuItem1 = new System.Windows.Forms.ToolStripSeparator ();
            this.miExecute = new System.Windows.Forms.ToolStripMenuItem ();
            this.toolStripMenuItem2 = new System.Windows.Forms.ToolStripSeparator ();
            this.miExist = new System.Windows.Forms.ToolStripMenuItem ();
            this.miView = new System.Windows.Forms.ToolStripMenuItem ();
            this.miViewToolbar = new System.Windows.Forms.ToolStripMenuItem ();
            this.miViewButtons = new System.Windows.Forms.ToolStripMenuItem ();
            this.toolsToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem ();
            this.miAnalyzeRepositoryCompatibility = new System.Windows.Forms.ToolStripMenuItem ();
            this.miDifferencing = new System.Windows.Forms.ToolStripMenuItem ();
            this.helpToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem ();
            this.miAbout = new System.Windows.Forms.ToolStripMenuItem ();
            this.labelSeparator = new System.Windows.Forms.Label ();
            this.mainControl = new Bentley.ECExchangeApplication.Controls.ExchangeMainControl ();
            this.toolBarExchange = new System.Windows.Forms.ToolStrip ();
            this.toolStripButtonNew = new System.Windows.Forms.ToolStripButton ();
            this.toolStripButtonSave = new System.Windows.Forms.ToolStripButton ();
            this.toolStripButtonDelete = new System.Windows.Forms.ToolStripButton ();
            this.toolStripSeparator2 = new System.Windows.Forms.ToolStripSeparator ();
            this.tsbValidate = new System.Windows.Forms.ToolStripButton ();
            this.toolStripSeparator1 = new System.Windows.Forms.ToolStripSeparator ();
            this.toolStripButtonExecute = new System.Windows.Forms.ToolStripButton ();
            this.tsbDifferencing = new System.Windows.Forms.ToolStripButton ();
            // Layout is suspended while the controls are set up and added, then resumed at the end
            // of this method, so it is computed once instead of after every property change.
            this.menuStrip.SuspendLayout ();
            this.toolBarExchange.SuspendLayout ();
            this.SuspendLayout ();
            // 
            // imageList
            // 
            this.imageList.ColorDepth = System.Windows.Forms.ColorDepth.Depth32Bit;
            resources.ApplyResources (this.imageList, "imageList");
            this.imageList.TransparentColor = System.Drawing.Color.Transparent;
            // 
            // statusBar
            // 
            resources.ApplyResources (this.statusBar, "statusBar");
            this.statusBar.Name = "statusBar";
            // 
            // menuStrip
            // 
            this.menuStrip.BackColor = System.Drawing.SystemColors.Control;
            this.menuStrip.GripMargin = new System.Windows.Forms.Padding (0);
            // The items are added in this order, which is the left-to-right order of the top-level
            // menus.
            this.menuStrip.Items.AddRange (new System.Windows.Forms.ToolStripItem[] {
            this.miExchange,
            this.miView,
            this.toolsToolStripMenuItem,
            this.helpToolStripMenuItem});
            this.menuStrip.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.HorizontalStackWithOverflow;
            resources.ApplyResources (this.menuStrip, "menuStrip");
            this.menuStrip.Name = "menuStrip";
            this.menuStrip.ShowItemToolTips = true;
            // 
            // miExchange
            // 
            this.miExchange.BackColor = System.Drawing.SystemColors.Control;
            this.miExchange.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text;
            // The separators split the Exchange menu into groups: definition management,
            // validation, execution and exit.
            this.miExchange.DropDownItems.AddRange (new System.Windows.Forms.ToolStripItem[] {
            this.miNewSession,
            this.createDefinitionCopyToolStripMenuItem,
            this.miDeleteSession,
            this.miSaveSession,
            this.toolStripMenuItem4,
            this.miValidate,
            this.toolStripMenuItem1,
            this.miExecute,
            this.toolStripMenuItem2,
            this.miExist});
            resources.ApplyResources (this.miExchange, "miExchange");
            this.miExchange.Name = "miExchange";
            // 
            // miNewSession
            // 
            resources.ApplyResources (this.miNewSession, "miNewSession");
            this.miNewSession.Name = "miNewSession";
            // Each menu item and its toolbar twin go to separate handlers, but both handlers call
            // the same mainControl method.
            this.miNewSession.Click += new System.EventHandler (this.menuItemNew_Click);
            // 
            // createDefinitionCopyToolStripMenuItem
            // 
            resources.ApplyResources (this.createDefinitionCopyToolStripMenuItem, "createDefinitionCopyToolStripMenuItem");
            this.createDefinitionCopyToolStripMenuItem.Name = "createDefinitionCopyToolStripMenuItem";
            this.createDefinitionCopyToolStripMenuItem.Click += new System.EventHandler (this.createDefinitionCopyToolStripMenuItem_Click);
            // 
            // miDeleteSession
            // 
            this.miDeleteSession.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text;
            resources.ApplyResources (this.miDeleteSession, "miDeleteSession");
            this.miDeleteSession.Name = "miDeleteSession";
            this.miDeleteSession.Click += new System.EventHandler (this.menuItemDelete_Click);
            // 
            // miSaveSession
            // 
            resources.ApplyResources (this.miSaveSession, "miSaveSession");
            this.miSaveSession.Name = "miSaveSession";
            this.miSaveSession.Click += new System.EventHandler (this.menuItemSave_Click);
            // 
            // toolStripMenuItem4
            // 
            this.toolStripMenuItem4.Name = "toolStripMenuItem4";
            resources.ApplyResources (this.toolStripMenuItem4, "toolStripMenuItem4");
            // 
            // miValidate
            // 
            resources.ApplyResources (this.miValidate, "miValidate");
            this.miValidate.Name = "miValidate";
            this.miValidate.Click += new System.EventHandler (this.miValidate_Click);
            // 
            // toolStripMenuItem1
            // 
            this.toolStripMenuItem1.Name = "toolStripMenuItem1";
            resources.ApplyResources (this.toolStripMenuItem1, "toolStripMenuItem1");
            // 
            // miExecute
            // 
            resources.ApplyResources (this.miExecute, "miExecute");
            this.miExecute.Name = "miExecute";
            this.miExecute.Click += new System.EventHandler (this.menuItemExecute_Click);
            // 
            // toolStripMenuItem2
            // 
            this.toolStripMenuItem2.Name = "toolStripMenuItem2";
            resources.ApplyResources (this.toolStripMenuItem2, "toolStripMenuItem2");
            // 
            // miExist
            // 
            this.miExist.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text;
            this.miExist.Name = "miExist";
            resources.ApplyResources (this.miExist, "miExist");
            this.miExist.Click += new System.EventHandler (this.menuItemExit_Click);
            // 
            // miView
            // 
            this.miView.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text;
            this.miView.DropDownItems.AddRange (new System.Windows.Forms.ToolStripItem[] {
            this.miViewToolbar,
            this.miViewButtons});
            this.miView.Name = "miView";
            resources.ApplyResources (this.miView, "miView");
            // 
            // miViewToolbar
            // 
            this.miViewToolbar.Name = "miViewToolbar";
            // No Click handler is attached here. MainForm_Load adds it after the saved settings
            // are restored.
            resources.ApplyResources (this.miViewToolbar, "miViewToolbar");
            // 
            // miViewButtons
            // 
            this.miViewButtons.Name = "miViewButtons";
            resources.ApplyResources (this.miViewButtons, "miViewButtons");
            this.miViewButtons.Click += new System.EventHandler (this.menuItemViewButtons_Click);
            // 
            // toolsToolStripMenuItem
            // 
            this.toolsToolStripMenuItem.DropDownItems.AddRange (new System.Windows.Forms.ToolStripItem[] {
            this.miAnalyzeRepositoryCompatibility,
            this.miDifferencing});
            this.toolsToolStripMenuItem.Name = "toolsToolStripMenuItem";
            resources.ApplyResources (this.toolsToolStripMenuItem, "toolsToolStripMenuItem");
            // 
            // miAnalyzeRepositoryCompatibility
            // 
            this.miAnalyzeRepositoryCompatibility.Name = "miAnalyzeRepositoryCompatibility";
            resources.ApplyResources (this.miAnalyzeRepositoryCompatibility, "miAnalyzeRepositoryCompatibility");
            this.miAnalyzeRepositoryCompatibility.Click += new System.EventHandler (this.miAnalyzeRepositoryCompatibility_Click);
            // 
            // miDifferencing
            // 
            this.miDifferencing.Name = "miDifferencing";
            resources.ApplyResources (this.miDifferencing, "miDifferencing");
            this.miDifferencing.Click += new System.EventHandler (this.miDifferencing_Click);
            // 
            // helpToolStripMenuItem
            // 
            this.helpToolStripMenuItem.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text;
            this.helpToolStripMenuItem.DropDownItems.AddRange (new System.Windows.Forms.ToolStripItem[] {
            this.miAbout});
            this.helpToolStripMenuItem.Name = "helpToolStripMenuItem";
            resources.ApplyResources (this.helpToolStripMenuItem, "helpToolStripMenuItem");
            // 
            // miAbout
            // 
            resources.ApplyResources (this.miAbout, "miAbout");
            this.miAbout.Name = "miAbout";
            this.miAbout.Click += new System.EventHandler (this.menuItemAbout_Click);
            // 
            // labelSeparator
            // 
            this.labelSeparator.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
            resources.ApplyResources (this.labelSeparator, "labelSeparator");
            this.labelSeparator.Name = "labelSeparator";
            // 
            // mainControl
            // 
            this.mainControl.AccessibleRole = System.Windows.Forms.AccessibleRole.None;
            resources.ApplyResources (this.mainControl, "mainControl");
            // Control buttons start hidden. The miViewButtons handler toggles this flag.
            this.mainControl.DisplayControlButtons = false;
            // Cleared here; the constructor assigns the real session after InitializeComponent
            // returns.
            this.mainControl.ECSession = null;
            this.mainControl.Name = "mainControl";
            this.mainControl.SelectedDefinition = null;
            // This event is the only place where the commands' Enabled states are updated.
            this.mainControl.AllowedOperationsUpdated += new System.EventHandler (this.mainControl_AllowedOperationsUpdated);
            // 
            // toolBarExchange
            // 
            resources.ApplyResources (this.toolBarExchange, "toolBarExchange");
            this.toolBarExchange.ImageList = this.imageList;
            // Toolbar images are scaled to 24 by 24 pixels.
            this.toolBarExchange.ImageScalingSize = new System.Drawing.Size (24, 24);
            this.toolBarExchange.Items.AddRange (new System.Windows.Forms.ToolStripItem[] {
            this.toolStripButtonNew,
            this.toolStripButtonSave,
            this.toolStripButtonDelete,
            this.toolStripSeparator2,
            this.tsbValidate,
            this.toolStripSeparator1,
            this.toolStripButtonExecute,
            this.tsbDifferencing});
            this.toolBarExchange.Name = "toolBarExchange";
            this.toolBarExchange.RenderMode = System.Windows.Forms.ToolStripRenderMode.System;
            // 
            // toolStripButtonNew
            // 
            resources.ApplyResources (this.toolStripButtonNew, "toolStripButtonNew");
            this.toolStripButtonNew.Name = "toolStripButtonNew";
            this.toolStripButtonNew.Click += new System.EventHandler (this.toolStripButtonNew_Click);
            // 
            // toolStripButtonSave
            // 
            resources.ApplyResources (this.toolStripButtonSave, "toolStripButtonSave");
            this.toolStripButtonSave.Name = "toolStripButtonSave";
            this.toolStripButtonSave.Click += new System.EventHandler (this.toolStripButtonSave_Click);
            // 
            // toolStripButtonDelete
            // 
            resources.ApplyResources (this.toolStripButtonDelete, "toolStripButtonDelete");
            this.toolStripButtonDelete.Name = "toolStripButtonDelete";
            this.toolStripButtonDelete.Click += new System.EventHandler (this.toolStripButtonDelete_Click);
            // 
            // toolStripSeparator2
            // 
            this.toolStripSeparator2.Name = "toolStripSeparator2";
            resources.ApplyResources (this.toolStripSeparator2, "toolStripSeparator2");
            // 
            // tsbValidate
            // 
            resources.ApplyResources (this.tsbValidate, "tsbValidate");
            this.tsbValidate.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            this.tsbValidate.Name = "tsbValidate";
            this.tsbValidate.Click += new System.EventHandler (this.tsbValidate_Click);
            // 
            // toolStripSeparator1
            // 
            this.toolStripSeparator1.Name = "toolStripSeparator1";
            resources.ApplyResources (this.toolStripSeparator1, "toolStripSeparator1");
            // 
            // toolStripButtonExecute
            // 
            resources.ApplyResources (this.toolStripButtonExecute, "toolStripButtonExecute");
            this.toolStripButtonExecute.Name = "toolStripButtonExecute";
            this.toolStripButtonExecute.Click += new System.EventHandler (this.toolStripButtonExecute_Click);
            // 
            // tsbDifferencing
            // 
            resources.ApplyResources (this.tsbDifferencing, "tsbDifferencing");
            this.tsbDifferencing.Name = "tsbDifferencing";
            this.tsbDifferencing.Click += new System.EventHandler (this.tsbDifferencing_Click);
            // 
            // MainForm
            // 
            resources.ApplyResources (this, "$this");
            // The add order sets the z-order. For docked controls, WinForms lays out the
            // last-added control first, so the menu strip takes the outermost position.
            this.Controls.Add (this.mainControl);
            this.Controls.Add (this.toolBarExchange);
            this.Controls.Add (this.labelSeparator);
            this.Controls.Add (this.statusBar);
            this.Controls.Add (this.menuStrip);
            this.MainMenuStrip = this.menuStrip;
            this.Name = "MainForm";
            // Settings loading and prompting before close are attached to Load and Closing.
            // Closing is the older cancelable close event.
            this.Load += new System.EventHandler (this.MainForm_Load);
            this.Closing += new System.ComponentModel.CancelEventHandler (this.MainForm_Closing);
            this.menuStrip.ResumeLayout (false);
            this.menuStrip.PerformLayout ();
            this.toolBarExchange.ResumeLayout (false);
            this.toolBarExchange.PerformLayout ();
            this.ResumeLayout (false);
            this.PerformLayout ();

            }

        #endregion

        #region Private methods
        /// <summary>
        /// Restores the saved bounds first, then the window state, then toolbar visibility, then
        /// the main control's layout. Any exception escapes to the outer catch and is ignored, and
        /// that skips the steps after it, including LoadLayout.
        /// </summary>
        private void LoadUISettings ()
            {
            try
                {
                //reestablish location and size of the main form based on last time position
                XMLConfig.LoadControlState (Name, this, true, true);

                Visible = false; // hide form to prevent flickering from form position loading

                // Settings are kept under the XPath "//appSettingsEx/" followed by the form's
                // Name, so each form name gets its own node.
                string windowState = XMLConfig.GetAttribute ("//appSettingsEx/" + Name, "WindowState");

                // Only the exact string "Maximized" restores a maximized window. A missing
                // attribute, Minimized or any other value gives Normal, so the form never starts
                // minimized.
                if (windowState == FormWindowState.Maximized.ToString ())
                    WindowState = FormWindowState.Maximized; // maximized
                else
                    WindowState = FormWindowState.Normal;
                string strVisible = XMLConfig.GetAttribute ("//appSettingsEx/" + Name, "ToolbarVisibility");
                try
                    {
                    // bool.Parse accepts the "True" and "False" text that SaveUISettings writes. A
                    // missing attribute or unreadable text throws, and the toolbar then falls back
                    // to visible.
                    bool visible = bool.Parse (strVisible);
                    this.toolBarExchange.Visible = visible;
                    this.miViewToolbar.Checked = visible;
                    }
                catch (Exception)
                    {
                    this.toolBarExchange.Visible = true;
                    }
                mainControl.LoadLayout ();
                }
            catch
                {
                } // control state loading error

            }

        /// <summary>
        /// Saves only the window state and toolbar visibility. Bounds are saved separately by the
        /// Resize and Move handlers. Errors are swallowed so that closing is never blocked.
        /// </summary>
        private void SaveUISettings ()
            {

            try
                {
                //save form position
                XMLConfig.SetAttribute ("//appSettingsEx/" + Name, "WindowState", WindowState.ToString ());
                XMLConfig.SetAttribute ("//appSettingsEx/" + Name, "ToolbarVisibility", this.toolBarExchange.Visible.ToString ());

                }
            catch
                {
                } // control state saving error
            }
        #endregion

        #region Event Handlers
        private void MainForm_Load (object sender, EventArgs e)
            {
            // The title comes from the product name rather than from resources.
            this.Text = Application.ProductName;
            // Settings are loaded before the Resize and Move handlers are attached. Otherwise
            // restoring the bounds would fire those handlers and save the bounds straight back.
            LoadUISettings ();

            this.Resize += new EventHandler (this.MainForm_Resize);
            this.Move += new EventHandler (this.MainForm_Move);
            this.miViewToolbar.Click += new EventHandler (this.menuItemViewToolbar_Click);
            this.Activate ();
            }

        private void MainForm_Resize (object sender, EventArgs e)
            {
            // Bounds are saved only in the Normal state, so a maximized or minimized size never
            // replaces the remembered normal bounds. For example, after maximizing and then
            // closing, the earlier normal bounds remain, and WindowState is stored as Maximized.
            if (WindowState == FormWindowState.Normal)
                XMLConfig.SaveControlState (Name, this, true, true);
            }

        private void MainForm_Move (object sender, EventArgs e)
            {
            // The same rule as for Resize applies: only moves made in the Normal state are
            // recorded.
            if (WindowState == FormWindowState.Normal)
                XMLConfig.SaveControlState (Name, this, true, true);
            }

        private void MainForm_Closing (object sender, System.ComponentModel.CancelEventArgs e)
            {
            // When the definition has unsaved changes, Yes saves it and then closes, No closes
            // without saving, and Cancel stops the close.
            if (this.mainControl.DefinitionModified)
                {
                DialogResult res = MessageBox.Show (this, LocalizedStrings.DefinitionWasModified + " " + LocalizedStrings.DoYouWantToSaveChangesBeforeExist, Application.ProductName, MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question);

                if (DialogResult.Yes == res)
                    this.mainControl.SaveDefinition ();
                else if (DialogResult.Cancel == res)
                    {
                    // Cancelling returns before the settings and layout are saved, so nothing is
                    // written when the form stays open.
                    e.Cancel = true;
                    return;
                    }
                }

            // UI settings and the main control's layout are saved on every close that is not
            // cancelled, whatever the answer to the save prompt.
            SaveUISettings ();
            mainControl.SaveLayout ();
            }

        private void menuItemExecute_Click (object sender, System.EventArgs e)
            {
            mainControl.ExecuteExchange ();
            }

        private void menuItemNew_Click (object sender, System.EventArgs e)
            {
            mainControl.NewDefinition ();
            }

        private void menuItemDelete_Click (object sender, System.EventArgs e)
            {
            mainControl.DeleteDefinition ();
            }

        private void menuItemSave_Click (object sender, System.EventArgs e)
            {
            mainControl.SaveDefinition ();
            }

        private void menuItemExit_Click (object sender, System.EventArgs e)
            {
            Close ();
            }

        private void mainControl_AllowedOperationsUpdated (object sender, EventArgs e)
            {
            // Each menu item and its toolbar button share one flag from the main control, so the
            // two always match.
            this.miExecute.Enabled = this.toolStripButtonExecute.Enabled = mainControl.AllowsExecuteExchange;
            this.miNewSession.Enabled = this.toolStripButtonNew.Enabled = mainControl.AllowsCreateNewDefinition;
            this.miDeleteSession.Enabled = this.toolStripButtonDelete.Enabled = mainControl.AllowsDeleteDefinition;
            this.miSaveSession.Enabled = this.toolStripButtonSave.Enabled = mainControl.AllowsSaveDefinition;
            this.miValidate.Enabled = this.tsbValidate.Enabled = mainControl.AllowsValidateDefinition;
            // Repository compatibility analysis and definition copy have menu items only, with no
            // toolbar button.
            this.miAnalyzeRepositoryCompatibility.Enabled = mainControl.AllowsAnalyseRepositoryCompartibility;
            this.tsbDifferencing.Enabled = this.miDifferencing.Enabled = mainControl.AllowsRunDifferencing;
            this.miAnalyzeRepositoryCompatibility.Enabled = mainControl.AllowsAnalyseRepositoryCompartibility;
            this.createDefinitionCopyToolStripMenuItem.Enabled = mainControl.AllowsCreateDefinitionCopy;
            }

        private void menuItemAbout_Click (object sender, System.EventArgs e)
            {
            // The using block disposes the About form as soon as ShowAbout returns.
            using (AboutForm frm = new AboutForm())
                frm.ShowAbout(this);
            }

        private void menuItemViewToolbar_Click (object sender, System.EventArgs e)
            {
            // Shows or hides the toolbar and keeps the menu check mark matching the new
            // visibility. SaveUISettings persists this state on close.
            this.toolBarExchange.Visible = !this.toolBarExchange.Visible;
            this.miViewToolbar.Checked = this.toolBarExchange.Visible;
            }

        private void menuItemViewButtons_Click (object sender, System.EventArgs e)
            {
            // Toggles the main control's own command buttons and mirrors the new state in the menu
            // check mark. Unlike the toolbar state, this flag is not written to the settings file
            // here.
            this.mainControl.DisplayControlButtons = !this.mainControl.DisplayControlButtons;
            this.miViewButtons.Checked = this.mainControl.DisplayControlButtons;
            }

        /// <summary>
        /// The toolbar button handlers from here on call the same mainControl methods as their menu
        /// counterparts.
        /// </summary>
        private void toolStripButtonNew_Click (object sender, EventArgs e)
            {
            this.mainControl.NewDefinition ();
            }

        private void toolStripButtonSave_Click (object sender, EventArgs e)
            {
            this.mainControl.SaveDefinition ();
            }

        private void toolStripButtonDelete_Click (object sender, EventArgs e)
            {
            this.mainControl.DeleteDefinition ();
            }

        private void toolStripButtonExecute_Click (object sender, EventArgs e)
            {
            this.mainControl.ExecuteExchange ();
            }

        private void tsbValidate_Click (object sender, EventArgs e)
            {
            // The toolbar and menu validation commands both run the same validation of the current
            // definition.
            this.mainControl.ValidateDefinition ();
            }

        private void miValidate_Click (object sender, EventArgs e)
            {
            this.mainControl.ValidateDefinition ();
            }

        private void miAnalyzeRepositoryCompatibility_Click (object sender, EventArgs e)
            {
            this.mainControl.AnalyzeRepositoryCompatibility ();
            }

        private void miDifferencing_Click (object sender, EventArgs e)
            {
            // The menu and toolbar differencing commands both start the same run. Both are enabled
            // only when the control allows differencing.
            this.mainControl.RunDifferencing ();
            }

        private void tsbDifferencing_Click (object sender, EventArgs e)
            {
            this.mainControl.RunDifferencing ();
            }

        private void createDefinitionCopyToolStripMenuItem_Click (object sender, EventArgs e)
            {
            // This command exists only in the Exchange menu. Its Enabled state comes from
            // AllowsCreateDefinitionCopy.
            this.mainControl.CreateDefinitionCopy ();
            }
        #endregion
        }

    }
