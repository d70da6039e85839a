/*
 * Hosts a list of saved exchange definitions above a property editor for the selected one, with
 * side buttons for new, save, delete, validate, execute and differencing. Picking an item in the
 * list passes its Clone() result into the editor through SelectedDefinition, and editor or rename
 * events set a modified flag. Each change of selection or flag goes through UpdateButtonsState,
 * which recomputes which buttons are enabled and raises AllowedOperationsUpdated so a host can
 * mirror them through the Allows* properties. Storage goes through the DefinitionManager.Instance
 * singleton: Add, Update or Remove, then SaveChanges.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Drawing;
using System.ComponentModel;              
using System.Diagnostics;
using Bentley.Exceptions;
using Bentley.ECSystem;
using Bentley.ECSystem.Session;
using Bentley.ECSystem.Repository;
using Bentley.ECPresentation;
using Bentley.ECObjects.Schema;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Query;
using Bentley.ECExchange;          
using Bentley.ECExchange.Configuration;
using Bentley.ECExchangeApplication.Utilities;
using Bentley.ECExchangeApplication.Controls.Differencing;

namespace Bentley.ECExchangeApplication.Controls
{
    /// <summary>
    /// Report execution control with temporary display for execution session properties.
    /// </summary>
    public class ExchangeMainControl : UserControl
    {
        #region Fields
        private Button buttonNew;
        private Button buttonSave;
        private Button buttonDelete;
        private GroupBox groupBoxWorkflows;
        private ImageList imageList;
        private Panel panelTop;
        private Button buttonExecute;
        private ToolTip toolTipExchangeControl;
        private Panel panelMain;
        private Panel panelButtons;
        private ContextMenu contextMenuAdd;
        private MenuItem menuItemLoad;
        private MenuItem menuItemCreateCustom;
        private MenuItem menuItemCreateGeneric;
        private IContainer components;
        private Panel panelBottom;
        private GroupBox groupBoxDetails;
        private Splitter splitterSessionDetails;
        private DefinitionListControl definitionList;
        private Button buttonValidate;
        private Button buttonRunDiff;
        private DefinitionPropertiesControl definitionProperties;

        /// <summary>
        /// Mirrors panelButtons.Visible; the setter compares against it so the main panel is only
        /// resized on a real change.
        /// </summary>
        bool _displayControlButtons = true;
        /// <summary>
        /// Set by SetSessionModifiedFlag when the editor or a rename changes the definition, and
        /// cleared by FlushSessionModifiedFlag on save or on a change of selection; it gates the
        /// Save button.
        /// </summary>
        bool _isDefinitionModified;

        #endregion //Fields

        #region Constructors

        /// <summary>
        /// Initializes a new instance of the <see cref="ExchangeMainControl"/> class.
        /// </summary>
        public ExchangeMainControl()
        {
            InitializeComponent();
            // InitializeComponent assigns MainControl = null, so this back reference has to be set
            // after it.
            definitionList.MainControl = this;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="ExchangeMainControl"/> class.
        /// </summary>
        public ExchangeMainControl(ECSession ecSession) 
            : this()
        {
            // The chained parameterless constructor runs first, so definitionProperties already
            // exists here.
            definitionProperties.ECSession = ecSession;
        }
        #endregion //Constructors

        #region Properties

        /// <summary>
        /// Gets a value indicating whether the current session properties are modified.
        /// </summary>
        /// <value><c>true</c> if [is modified]; otherwise, <c>false</c>.</value>
        public bool DefinitionModified
        {
            get
            {
                return _isDefinitionModified;
            }
        }

        /// <summary>
        /// Gets or sets the selected definition.
        /// </summary>
        public Definition SelectedDefinition
        {
            get
            {
                return definitionProperties.Definition;
            }
            set
            {
                try
                {
                    // Acts only on a real change: the modified flag is cleared before the swap, so
                    // switching definitions this way drops the unsaved-edit state without a
                    // prompt; buttons are recomputed again once the new definition is in place.
                    if (definitionProperties.Definition != value)
                    {
                        FlushSessionModifiedFlag();
                        definitionProperties.Definition = value;
                        UpdateButtonsState();
                    }
                }
                catch (Exception)
                {
                }
            }
        }

        /// <summary>
        /// Gets or sets a value indicating whether display control buttons.
        /// </summary>
        /// <value>The display control buttons.</value>
        public bool DisplayControlButtons
        {
            get { return _displayControlButtons; }
            set
            {
                // The main panel takes the full width when the buttons are hidden, or the width
                // left beside them otherwise.
                if (_displayControlButtons != value)
                {
                    _displayControlButtons = value;
                    panelButtons.Visible = value;
                    if (value)
                        panelMain.Width = this.Width - panelButtons.Width;
                    else
                        panelMain.Width = this.Width;
                }
            }
        }

        /// <summary>
        /// Has no storage of its own; it reads and writes the session held by the property editor.
        /// </summary>
        public ECSession ECSession
        {
            get
            {
                return definitionProperties.ECSession;
            }
            set
            {
                definitionProperties.ECSession = value;
            }
        }

        /// <summary>
        /// Raised from UpdateButtonsState and from sessionProperties_SessionUpdated, so a host gets
        /// one call per button-state refresh.
        /// </summary>
        public event EventHandler AllowedOperationsUpdated;

        #endregion //Properties

        #region Public Methods
        /// <summary>
        /// Loads the layout.
        /// </summary>
        public void LoadLayout()
        {
            // Layout is suspended so the splitter and both child layouts are restored in one pass;
            // any exception is ignored and ResumeLayout still runs because it follows the catch.
            this.SuspendLayout();
            try
            {
                Settings.Preferences.LoadControlState(this.Name, this.splitterSessionDetails);
                definitionList.LoadLayout();
                definitionProperties.LoadLayout();
            }
            catch { }
            this.ResumeLayout();
        }

        /// <summary>
        /// Saves the layout.
        /// </summary>
        public void SaveLayout()
        {
            try
            {
                // Stored under this control's Name, the same key LoadLayout reads back; failures
                // are ignored.
                Settings.Preferences.SaveControlState(this.Name, this.splitterSessionDetails);
                definitionList.SaveLayout();
                definitionProperties.SaveLayout();
            }
            catch { }
        }

        /// <summary>
        /// Saves the definition.
        /// </summary>
        public void SaveDefinition()
        {
            // Callers must check for a selection first; the button handlers do so before calling.
            if (SelectedDefinition == null)
                throw new ProgrammerException(LocalizedStrings.DefinitionIsNotSelected);

            DefinitionManager dm = DefinitionManager.Instance;

            // Chooses update or insert by Id, so a definition renamed in the editor still replaces
            // its stored entry.
            if(dm.Contains(SelectedDefinition.Id))
                dm.Update(SelectedDefinition);
            else
                dm.Add(SelectedDefinition);

            dm.SaveChanges();

            // After a successful save the flag is cleared, which disables Save until the next
            // edit.
            FlushSessionModifiedFlag();
        }
        /// <summary>
        /// Deletes the definition.
        /// </summary>
        public void DeleteDefinition()
        {
            if (SelectedDefinition == null)
                throw new ProgrammerException(LocalizedStrings.DefinitionIsNotSelected);

            string Msg = String.Format(System.Globalization.CultureInfo.InvariantCulture, LocalizedStrings.AreYouSureYouWantToDeleteDefinition0, SelectedDefinition.Name);
            if (DialogResult.Yes == UIHelper.ShowQuestion(Msg))
            {
                // The Id is taken before SelectedDefinition is cleared, since clearing it empties
                // the editor.
                Guid id = SelectedDefinition.Id;
                DefinitionManager.Instance.Remove(id);
                DefinitionManager.Instance.SaveChanges();
                // Clearing the selection resets the editor and the flag before the list entry is
                // removed.
                SelectedDefinition = null;
                definitionList.RemoveSelectedDefinition();
            }
        }

        /// <summary>
        /// Creates new instance of the <see cref="Definition"/> and adds it to definition list.
        /// </summary>
        public void NewDefinition()
        {
            // Picks the first unused default name: if Prefix1 and Prefix2 already exist, the loop
            // tries Prefix1, Prefix2, then Prefix3, stops there, and leaves the counter at 4.
            string Prefix = LocalizedStrings.NewDefinitionNamePrefix;
            int PrefixedNamesCount = 1;
            string DefaultName;
            do
            {
                DefaultName = Prefix + PrefixedNamesCount;
                PrefixedNamesCount++;
            }
            while (DefinitionManager.Instance.Contains(DefaultName));

            using (DefineNameDialog nameDialog = new DefineNameDialog(LocalizedStrings.Definition, DefaultName))
            {
                if (DialogResult.OK == nameDialog.ShowDialog())
                {
                    Definition def = new Definition();
                    def.Name = nameDialog.ItemName;

                    // The user may type a name that already exists: Yes removes the old definition
                    // from the manager and the list, and No ends the method without adding
                    // anything.
                    if (DefinitionManager.Instance.Contains(def.Name))
                    {
                        if (DialogResult.Yes == UIHelper.ShowQuestion(String.Format(System.Globalization.CultureInfo.InvariantCulture, LocalizedStrings.DefinitionWithSpecifiedName0AlreadyExists, def.Name) + " " + LocalizedStrings.DoYouWantToReplaceIt))
                        {
                            Definition oldDef = DefinitionManager.Instance[def.Name];
                            DefinitionManager.Instance.Remove(oldDef.Id);
                            definitionList.RemoveDefinition(oldDef.Id);
                        }
                        else
                        {
                            return;
                        }
                    }

                    // The new definition is added to the manager and the list, then saved; the
                    // current selection is left unchanged.
                    DefinitionManager.Instance.Add(def);
                    definitionList.AddDefinition(def);
                    DefinitionManager.Instance.SaveChanges();
                }
            }
        }

        /// <summary>
        /// Executes the exchange.
        /// </summary>
        public void ExecuteExchange()
        {
            if (SelectedDefinition == null)
                throw new ProgrammerException(LocalizedStrings.DefinitionIsNotSelected);

            // Returns quietly when validation fails; exceptions from here on are not caught and
            // reach the caller, which for the Execute button is only a trace.
            if (!DefinitionValidationHelper.Validate(SelectedDefinition, true))
                return;

            //Close connections to release bim files, which Differencing engine will modify.
            definitionProperties.CloseConnections();

            // The engine is built from the definition in the editor, with any unsaved edits, and
            // the progress dialog runs the exchange with this control as owner.
            Engine engine = new Engine(SelectedDefinition);
            using (ExchangeProgressDialog progressDialog = new ExchangeProgressDialog(engine))
            {
                progressDialog.RunExchange(this);
            }
        }

        /// <summary>
        /// Runs the repository differencing.
        /// </summary>
        public void RunDifferencing()
        {
            if (SelectedDefinition == null)
                throw new ProgrammerException(LocalizedStrings.DefinitionIsNotSelected);

            if (!DefinitionValidationHelper.Validate(SelectedDefinition, true))
                return;

            // Unlike ExecuteExchange, any failure while setting up or running the comparison is
            // shown to the user as an error message.
            try
            {
                using (RepositoryDiffForm rdiff = new RepositoryDiffForm())
                {
                    rdiff.ECSession = this.ECSession;
                    rdiff.Definition = this.SelectedDefinition;

                    //Close connections to release bim files, which Differencing engine will modify.
                    definitionProperties.CloseConnections();

                    // Connections are closed only after the form has its session and definition,
                    // and just before the comparison starts.
                    rdiff.RunDifferencing();
                }
            }
            catch (Exception ex)
            {
                UIHelper.ShowError(ex.Message);
            }
        }

        /// <summary>
        /// Analyzes the repository compatibility.
        /// </summary>
        public void AnalyzeRepositoryCompatibility()
        {
            if (SelectedDefinition == null)
                throw new ProgrammerException(LocalizedStrings.DefinitionIsNotSelected);

            if (!DefinitionValidationHelper.Validate(SelectedDefinition, true))
                return;

            try
            {
                using (RepositoryCompatibilityAnalyzerDialog dialog = new RepositoryCompatibilityAnalyzerDialog())
                {
                    // No button in this control calls this; a host can offer it by checking
                    // AllowsAnalyseRepositoryCompartibility.
                    dialog.Analyze(SelectedDefinition);
                }
            }
            catch (Exception ex)
            {
                UIHelper.ShowError(ex.Message);
            }
        }

        /// <summary>
        /// Validates the selected definition.
        /// </summary>
        public void ValidateDefinition()
        {
            if (SelectedDefinition == null)
                throw new ProgrammerException(LocalizedStrings.DefinitionIsNotSelected);

            // Shows a confirmation only on success; on failure Validate is called with the same
            // true argument used before execute and differencing.
            if (DefinitionValidationHelper.Validate(SelectedDefinition,true))
                UIHelper.ShowInfo(LocalizedStrings.DefinitionValidatedSuccessfully);
        }

        public void CreateDefinitionCopy()
        {
            if (SelectedDefinition == null)
                throw new ProgrammerException(LocalizedStrings.DefinitionIsNotSelected);

            // Builds the copy name by formatting the Copy0Of pattern with i and putting it before
            // the current name, increasing i until no definition has that name; for example, with
            // one copy present, i = 1 is taken and the loop settles on i = 2.
            int i = 1;
            string copyof;
            do
            {
                copyof = String.Format(System.Globalization.CultureInfo.InvariantCulture, LocalizedStrings.Copy0Of, i);
                i++;
            }
            while (DefinitionManager.Instance.Contains(copyof + SelectedDefinition.Name));
            
            using (DefineNameDialog nameDialog = new DefineNameDialog(LocalizedStrings.Definition, copyof + SelectedDefinition.Name))
            {
                if (DialogResult.OK == nameDialog.ShowDialog())
                {
                    // The generated name is passed to CopyDefinition, then replaced by whatever
                    // the user entered in the dialog.
                    Definition def = SelectedDefinition.CopyDefinition(copyof + SelectedDefinition.Name) as Definition;
                    def.Name = nameDialog.ItemName;

                    // Same replace-or-abort rule for an existing name as in NewDefinition.
                    if (DefinitionManager.Instance.Contains(def.Name))
                    {
                        if (DialogResult.Yes == UIHelper.ShowQuestion(String.Format(System.Globalization.CultureInfo.InvariantCulture, LocalizedStrings.DefinitionWithSpecifiedName0AlreadyExists, def.Name) + " " + LocalizedStrings.DoYouWantToReplaceIt))
                        {
                            Definition oldDef = DefinitionManager.Instance[def.Name];
                            DefinitionManager.Instance.Remove(oldDef.Id);
                            definitionList.RemoveDefinition(oldDef.Id);
                        }
                        else
                        {
                            return;
                        }
                    }

                    DefinitionManager.Instance.Add(def);
                    definitionList.AddDefinition(def);
                    DefinitionManager.Instance.SaveChanges();
                }
            }
        }

        /// <summary>
        /// Gets a value indicating whether it allows execution of the exchange.
        /// </summary>
        /// <value><c>true</c> if it allows execution of the exchange; otherwise, <c>false</c>.</value>
        public bool AllowsExecuteExchange
        {
            get
            {
                // The Allows* values read button states, so they are current only after
                // UpdateButtonsState has run.
                return buttonExecute.Enabled;
            }
        }
        /// <summary>
        /// Gets a value indicating whether it alows running the repository compare.
        /// </summary>
        /// <value>
        ///     <c>true</c> if it alows running repository compare; otherwise, <c>false</c>.
        /// </value>
        public bool AllowsRunDifferencing
        {
            get
            {
                // Same rule as buttonRunDiff: no comparison when the target is marked to be
                // created by the exchange.
                return AllowsExecuteExchange && !CreateTargetOnExchange;
            }
        }
        /// <summary>
        /// Gets a value indicating whether it alows analysing the repository compartibility.
        /// </summary>
        /// <value>
        ///     <c>true</c> if it alows analyse repository compartibility; otherwise, <c>false</c>.
        /// </value>
        public bool AllowsAnalyseRepositoryCompartibility
        {
            get
            {
                return AllowsExecuteExchange && !CreateTargetOnExchange;
            }
        }


        /// <summary>
        /// Gets a value indicating whether it allows create new definition.
        /// </summary>
        /// <value>
        ///     <c>true</c> if it allows create new definition; otherwise, <c>false</c>.
        /// </value>
        public bool AllowsCreateNewDefinition
        {
            get
            {
                return buttonNew.Enabled;
            }
        }
        /// <summary>
        /// Gets a value indicating whether it allows save definition.
        /// </summary>
        /// <value>
        ///     <c>true</c> if it allows save definition; otherwise, <c>false</c>.
        /// </value>
        public bool AllowsSaveDefinition
        {
            get
            {
                return buttonSave.Enabled;
            }
        }
        /// <summary>
        /// Gets a value indicating whether it allows delete definition.
        /// </summary>
        /// <value>
        ///     <c>true</c> if it allows delete definition; otherwise, <c>false</c>.
        /// </value>
        public bool AllowsDeleteDefinition
        {
            get
            {
                return buttonDelete.Enabled;
            }
        }
        /// <summary>
        /// Gets a value indicating whether it allows validate definition.
        /// </summary>
        /// <value>
        ///     <c>true</c> if it allows validate definition; otherwise, <c>false</c>.
        /// </value>
        public bool AllowsValidateDefinition
        {
            get
            {
                return buttonValidate.Enabled;
            }
        }

        /// <summary>
        /// Gets a value indicating whether it allows creating the definition copy.
        /// </summary>
        /// <value>
        ///     <c>true</c> if it allows create copy; otherwise, <c>false</c>.
        /// </value>
        public bool AllowsCreateDefinitionCopy
        {
            get
            {
                // Depends only on a selection being present, not on any button state.
                return SelectedDefinition != null;
            }
        }

        public bool CurrentDefinitionValid
        {
            get
            {
                if (SelectedDefinition == null)
                    return false;

                // Runs a full validation on each read, passing false where the command methods
                // pass true; UpdateButtonsState calls it on every refresh.
                return DefinitionValidationHelper.Validate(SelectedDefinition, false);
            }
        }
        
        private bool CreateTargetOnExchange
        {
            get
            {
                // Stays false unless the definition, its Target and the Target's CreationInfo are
                // all non-null.
                bool createTargetOnExchange = false;
                if (SelectedDefinition != null
                    && SelectedDefinition.Target != null
                    && SelectedDefinition.Target.CreationInfo != null)
                {
                    createTargetOnExchange = SelectedDefinition.Target.CreationInfo.CreateOnExchange;
                }
                return createTargetOnExchange;
            }
        }

        private ECPluginInfo SourceInfo
        {
            get
            {
                return definitionProperties.SourceInfo;
            }
        }

        private ECPluginInfo TargetInfo
        {
            get
            {
                return definitionProperties.TargetInfo;
            }
        }

        #endregion

        #region Private Methods
        private void UpdateButtonsState()
        {
            // Delete and Validate need only a selection, while Save also needs unsaved edits.
            buttonDelete.Enabled = buttonValidate.Enabled = SelectedDefinition != null;
            buttonSave.Enabled = _isDefinitionModified && SelectedDefinition != null;
            // Because && short-circuits, a null or invalid definition makes CurrentDefinitionValid
            // false, so IsExchangeSupported and the source and target checks are then not
            // evaluated.
            buttonExecute.Enabled = CurrentDefinitionValid && ConfigurationManager.IsExchangeSupported(SelectedDefinition) && this.SourceInfo.IsAvailable && this.TargetInfo.IsAvailable;
            // Derived from buttonExecute, so it must be assigned after that line.
            buttonRunDiff.Enabled = buttonExecute.Enabled && !CreateTargetOnExchange;
            RaiseAllowedOperationsUpdated();
        }
        private void SetSessionModifiedFlag()
        {
            _isDefinitionModified = true;
            UpdateButtonsState();
        }
        private void FlushSessionModifiedFlag()
        {
            _isDefinitionModified = false;
            UpdateButtonsState();
        }

        private void RaiseAllowedOperationsUpdated()
        {
            // The delegate is null when nothing has subscribed, so it is checked before the call.
            if (AllowedOperationsUpdated != null)
                AllowedOperationsUpdated(this, EventArgs.Empty);
        }

        #endregion

        #region Component Designer generated code

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            // components owns the image list and tooltip created with it in InitializeComponent.
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Creates the child controls, applies layout and text from the resources, and wires the
        /// list, editor, button, Load and Resize events to the handlers below; the definition list
        /// is made read-only and the editor is started with no definition or session.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new Container();
            ComponentResourceManager resources = new ComponentResourceManager(typeof(ExchangeMainControl));
            this.imageList = new ImageList(this.components);
            this.groupBoxWorkflows = new GroupBox();
            this.definitionList = new DefinitionListControl();
            this.buttonDelete = new Button();
            this.buttonNew = new Button();
            this.buttonSave = new Button();
            this.buttonExecute = new Button();
            this.panelTop = new Panel();
            this.toolTipExchangeControl = new ToolTip(this.components);
            this.buttonValidate = new Button();
            this.buttonRunDiff = new Button();
            this.panelMain = new Panel();
            this.splitterSessionDetails = new Splitter();
            this.panelBottom = new Panel();
            this.groupBoxDetails = new GroupBox();
            this.definitionProperties = new DefinitionPropertiesControl();
            this.panelButtons = new Panel();
            this.contextMenuAdd = new ContextMenu();
            this.menuItemLoad = new MenuItem();
            this.menuItemCreateCustom = new MenuItem();
            this.menuItemCreateGeneric = new MenuItem();
            this.groupBoxWorkflows.SuspendLayout();
            this.panelTop.SuspendLayout();
            this.panelMain.SuspendLayout();
            this.panelBottom.SuspendLayout();
            this.groupBoxDetails.SuspendLayout();
            this.panelButtons.SuspendLayout();
            this.SuspendLayout();
            // 
            // imageList
            // 
            this.imageList.ImageStream = (ImageListStreamer)resources.GetObject("imageList.ImageStream");
            this.imageList.TransparentColor = Color.Transparent;
            this.imageList.Images.SetKeyName(0, "Execute.bmp");
            this.imageList.Images.SetKeyName(1, "Delete.bmp");
            this.imageList.Images.SetKeyName(2, "New.bmp");
            this.imageList.Images.SetKeyName(3, "Save.bmp");
            // 
            // groupBoxWorkflows
            // 
            this.groupBoxWorkflows.Controls.Add(this.definitionList);
            resources.ApplyResources(this.groupBoxWorkflows, "groupBoxWorkflows");
            this.groupBoxWorkflows.FlatStyle = FlatStyle.System;
            this.groupBoxWorkflows.Name = "groupBoxWorkflows";
            this.groupBoxWorkflows.TabStop = false;
            // 
            // definitionList
            // 
            resources.ApplyResources(this.definitionList, "definitionList");
            this.definitionList.MainControl = null;
            this.definitionList.Name = "definitionList";
            this.definitionList.ReadOnly = true;
            this.definitionList.SelectedDefinitionChanged += new EventHandler(this.sessionListControl_SelectedSessionChanged);
            this.definitionList.DefinitionNameUpdated += new LabelEditEventHandler(this.sessionListControl_SessionNameUpdated);
            // 
            // buttonDelete
            // 
            resources.ApplyResources(this.buttonDelete, "buttonDelete");
            this.buttonDelete.ImageList = this.imageList;
            this.buttonDelete.Name = "buttonDelete";
            this.toolTipExchangeControl.SetToolTip(this.buttonDelete, resources.GetString("buttonDelete.ToolTip"));
            this.buttonDelete.Click += new EventHandler(this.buttonDelete_Click);
            // 
            // buttonNew
            // 
            resources.ApplyResources(this.buttonNew, "buttonNew");
            this.buttonNew.ImageList = this.imageList;
            this.buttonNew.Name = "buttonNew";
            this.toolTipExchangeControl.SetToolTip(this.buttonNew, resources.GetString("buttonNew.ToolTip"));
            this.buttonNew.Click += new EventHandler(this.buttonNew_Click);
            // 
            // buttonSave
            // 
            resources.ApplyResources(this.buttonSave, "buttonSave");
            this.buttonSave.ImageList = this.imageList;
            this.buttonSave.Name = "buttonSave";
            this.toolTipExchangeControl.SetToolTip(this.buttonSave, resources.GetString("buttonSave.ToolTip"));
            this.buttonSave.Click += new EventHandler(this.buttonSave_Click);
            // 
            // buttonExecute
            // 
            resources.ApplyResources(this.buttonExecute, "buttonExecute");
            this.buttonExecute.Name = "buttonExecute";
            this.toolTipExchangeControl.SetToolTip(this.buttonExecute, resources.GetString("buttonExecute.ToolTip"));
            this.buttonExecute.Click += new EventHandler(this.buttonExecute_Click);
            // 
            // panelTop
            // 
            this.panelTop.Controls.Add(this.groupBoxWorkflows);
            resources.ApplyResources(this.panelTop, "panelTop");
            this.panelTop.Name = "panelTop";
            // 
            // buttonValidate
            // 
            resources.ApplyResources(this.buttonValidate, "buttonValidate");
            this.buttonValidate.Name = "buttonValidate";
            this.toolTipExchangeControl.SetToolTip(this.buttonValidate, resources.GetString("buttonValidate.ToolTip"));
            this.buttonValidate.Click += new EventHandler(this.buttonValidate_Click);
            // 
            // buttonRunDiff
            // 
            resources.ApplyResources(this.buttonRunDiff, "buttonRunDiff");
            this.buttonRunDiff.Name = "buttonRunDiff";
            this.toolTipExchangeControl.SetToolTip(this.buttonRunDiff, resources.GetString("buttonRunDiff.ToolTip"));
            this.buttonRunDiff.Click += new EventHandler(this.buttonRunDiff_Click);
            // 
            // panelMain
            // 
            this.panelMain.Controls.Add(this.panelTop);
            this.panelMain.Controls.Add(this.splitterSessionDetails);
            this.panelMain.Controls.Add(this.panelBottom);
            resources.ApplyResources(this.panelMain, "panelMain");
            this.panelMain.Name = "panelMain";
            // 
            // splitterSessionDetails
            // 
            this.splitterSessionDetails.BackColor = SystemColors.ControlLight;
            resources.ApplyResources(this.splitterSessionDetails, "splitterSessionDetails");
            this.splitterSessionDetails.Name = "splitterSessionDetails";
            this.splitterSessionDetails.TabStop = false;
            // 
            // panelBottom
            // 
            this.panelBottom.BackColor = SystemColors.Control;
            this.panelBottom.Controls.Add(this.groupBoxDetails);
            resources.ApplyResources(this.panelBottom, "panelBottom");
            this.panelBottom.Name = "panelBottom";
            // 
            // groupBoxDetails
            // 
            this.groupBoxDetails.BackColor = SystemColors.Control;
            this.groupBoxDetails.Controls.Add(this.definitionProperties);
            resources.ApplyResources(this.groupBoxDetails, "groupBoxDetails");
            this.groupBoxDetails.FlatStyle = FlatStyle.System;
            this.groupBoxDetails.Name = "groupBoxDetails";
            this.groupBoxDetails.TabStop = false;
            // 
            // definitionProperties
            // 
            resources.ApplyResources(this.definitionProperties, "definitionProperties");
            this.definitionProperties.Definition = null;
            this.definitionProperties.ECSession = null;
            this.definitionProperties.Name = "definitionProperties";
            this.definitionProperties.ShowWarnings = true;
            this.definitionProperties.DefinitionUpdated += new EventHandler(this.sessionProperties_SessionUpdated);
            // 
            // panelButtons
            // 
            this.panelButtons.Controls.Add(this.buttonRunDiff);
            this.panelButtons.Controls.Add(this.buttonValidate);
            this.panelButtons.Controls.Add(this.buttonNew);
            this.panelButtons.Controls.Add(this.buttonDelete);
            this.panelButtons.Controls.Add(this.buttonSave);
            this.panelButtons.Controls.Add(this.buttonExecute);
            resources.ApplyResources(this.panelButtons, "panelButtons");
            this.panelButtons.Name = "panelButtons";
            // 
            // contextMenuAdd
            // 
            this.contextMenuAdd.MenuItems.AddRange(new MenuItem[] {
                this.menuItemLoad,
                this.menuItemCreateCustom,
                this.menuItemCreateGeneric});
            // 
            // menuItemLoad
            // 
            this.menuItemLoad.Index = 0;
            resources.ApplyResources(this.menuItemLoad, "menuItemLoad");
            // 
            // menuItemCreateCustom
            // 
            this.menuItemCreateCustom.Index = 1;
            resources.ApplyResources(this.menuItemCreateCustom, "menuItemCreateCustom");
            // 
            // menuItemCreateGeneric
            // 
            this.menuItemCreateGeneric.Index = 2;
            resources.ApplyResources(this.menuItemCreateGeneric, "menuItemCreateGeneric");
            // 
            // ExchangeMainControl
            // 
            this.AccessibleRole = AccessibleRole.None;
            resources.ApplyResources(this, "$this");
            this.Controls.Add(this.panelMain);
            this.Controls.Add(this.panelButtons);
            this.Name = "ExchangeMainControl";
            this.Load += new EventHandler(this.ExchangeMainControl_Load);
            this.Resize += new EventHandler(this.ExchangeMainControl_Resize);
            this.groupBoxWorkflows.ResumeLayout(false);
            this.panelTop.ResumeLayout(false);
            this.panelMain.ResumeLayout(false);
            this.panelBottom.ResumeLayout(false);
            this.groupBoxDetails.ResumeLayout(false);
            this.panelButtons.ResumeLayout(false);
            this.ResumeLayout(false);
        }

        #endregion

        #region Event Handlers
        private void buttonExecute_Click(object sender, EventArgs e)
        {
            try
            {
                // The null check avoids the exception ExecuteExchange throws with no selection;
                // other failures go only to Trace output, not to the user.
                if (SelectedDefinition != null)
                {
                    ExecuteExchange();
                }
            }
            catch (Exception ex)
            {
                Trace.WriteLine(ex.Message);
                Trace.WriteLine(ex.StackTrace);
            }
        }

        private void sessionListControl_SelectedSessionChanged(object sender, EventArgs e)
        {
            try
            {
                // Kept so a declined save can restore the previous item's view.
                Definition oldDef = SelectedDefinition;
                if (definitionList.SelectedDefinition != null)
                {
                    // The editor works on the Clone() result, and edits reach the manager only
                    // through SaveDefinition; moving to another item clears the modified flag
                    // without asking.
                    SelectedDefinition = definitionList.SelectedDefinition.Clone() as Definition;
                }
                else
                {
                    if (_isDefinitionModified)
                    {
                        // Yes saves the edited definition and reports any error; No refreshes the
                        // list entry from the stored version with the same Id, discarding the
                        // displayed edits.
                        if (DialogResult.Yes == UIHelper.ShowQuestion(LocalizedStrings.DefinitionWasModified + " " + LocalizedStrings.DoYouWantToSaveChanges))
                        {
                            try
                            {
                                SaveDefinition();
                            }
                            catch (Exception ex)
                            {
                                UIHelper.ShowError(ex.Message);
                            }
                        }
                        else
                        {
                            //restore last selected item
                            definitionList.UpdateDefinitionView(DefinitionManager.Instance[oldDef.Id]);
                        }
                    }

                    // The selection is cleared whatever the answer to the save prompt was.
                    SelectedDefinition = null;
                }
            }
            catch (Exception ex)
            {
                // Failures here go to Debug output, whereas the button handlers use Trace.
                Debug.WriteLine(ex.Message);
                Debug.WriteLine(ex.StackTrace);
            }
        }

        private void ExchangeMainControl_Resize(object sender, EventArgs e)
        {
            // Leaves at least the splitter's MinExtra for the upper panel: with a client height of
            // 400 and MinExtra of 100 the limit is 300, so a 350-pixel bottom panel shrinks to
            // 300; at heights up to MinExtra the limit is zero or less and nothing changes.
            int maxOtherSideHeight = this.ClientSize.Height - splitterSessionDetails.MinExtra;
            if (panelBottom.Height > maxOtherSideHeight && maxOtherSideHeight > 0)
                panelBottom.Height = maxOtherSideHeight;
        }

        private void buttonNew_Click(object sender, EventArgs e)
        {
            try
            {
                // Errors from creating the definition are only traced.
                NewDefinition();
            }
            catch (Exception ex)
            {
                Trace.WriteLine(ex.Message);
                Trace.WriteLine(ex.StackTrace);
            }
        }

        private void buttonDelete_Click(object sender, EventArgs e)
        {
            try
            {
                // Checked first so DeleteDefinition does not throw; failures, including a failed
                // save in the manager, are only traced.
                if (SelectedDefinition != null)
                {
                    DeleteDefinition();
                }
            }
            catch (Exception ex)
            {
                Trace.WriteLine(ex.Message);
                Trace.WriteLine(ex.StackTrace);
            }
        }
        private void buttonSave_Click(object sender, EventArgs e)
        {
            // Save errors, unlike those of the other buttons, are shown to the user.
            if (SelectedDefinition != null)
            {
                try
                {
                    SaveDefinition();
                }
                catch (Exception ex)
                {
                    UIHelper.ShowError(ex.Message);
                }
            }
        }

        private void ExchangeMainControl_Load(object sender, EventArgs e)
        {
            try
            {
                // Save starts disabled and New enabled before the list is filled from the manager
                // and the full state is computed.
                this.buttonSave.Enabled = false;
                this.buttonNew.Enabled = true;
                this.definitionList.AddDefinitionList(DefinitionManager.Instance);

                UpdateButtonsState();
            }
            catch (Exception ex)
            {
                Trace.WriteLine(ex.Message);
                Trace.WriteLine(ex.StackTrace);
            }
        }
        private void sessionListControl_SessionNameUpdated(object sender, LabelEditEventArgs e)
        {
            // A name already in the manager is rejected and the label edit is cancelled, so the
            // list keeps the old text.
            if (DefinitionManager.Instance.Contains(e.Label))
            {
                UIHelper.ShowError(String.Format(System.Globalization.CultureInfo.InvariantCulture, LocalizedStrings.DefinitionWithSpecifiedName0AlreadyExists, e.Label));
                e.CancelEdit = true;
            }
            else
            {
                // The rename goes to the editor's definition and is marked as an unsaved edit; it
                // reaches storage only on save.
                SelectedDefinition.Name = e.Label;
                SetSessionModifiedFlag();
            }
        }

        private void sessionProperties_SessionUpdated(object sender, EventArgs e)
        {
            // SetSessionModifiedFlag already raises AllowedOperationsUpdated through
            // UpdateButtonsState, so subscribers are notified twice per editor update.
            SetSessionModifiedFlag();
            if (SelectedDefinition != null)
            {
                // Keeps the list entry in step with the edited definition, for example after a
                // change of name.
                definitionList.UpdateDefinitionView(SelectedDefinition);
            }
            RaiseAllowedOperationsUpdated();
        }

        #endregion

        private void buttonValidate_Click(object sender, EventArgs e)
        {
            // There is no try block here; the button is enabled only when a definition is
            // selected, so the null-selection exception is not reached from this click.
            ValidateDefinition();
        }

        private void buttonRunDiff_Click(object sender, EventArgs e)
        {
            // Enabled only together with Execute, which needs a valid selection; errors during
            // differencing are shown by RunDifferencing itself.
            RunDifferencing();
        }
    }
}
