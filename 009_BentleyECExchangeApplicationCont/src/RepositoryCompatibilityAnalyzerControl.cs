/*
 * Hosts a Windows Forms view that compares the source and target repositories of a definition, one
 * shared schema at a time. Analyze builds a DefinitionAnalyzer, fills the schema and class-source
 * combo boxes and the policy check list, then shows the four main persistence policies as columns.
 * After that, each change of schema, class source or checked policies rebuilds the class list, and
 * selecting a class fills the property list from the ClassInfo stored on its row. m_shownPolicies
 * holds the policy columns in display order. m_readyToUpdateColumns suppresses the ItemCheck and
 * combo events that these rebuilds raise themselves. Cells are coloured red where support or types
 * differ in a way the code treats as a problem.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows.Forms;
using Bentley.ECExchange;
using System.Globalization;
using Bentley.EC.Persistence;
using Bentley.ECSystem;

namespace Bentley.ECExchangeApplication.Controls
    {
    /// <summary>
    /// A user-interface control for analyzing repository compatibility.
    /// </summary>
    public class RepositoryCompatibilityAnalyzerControl : UserControl
        {
        /// <summary>
        /// Created by Analyze and the source of all schema, class and compatibility data; the event
        /// handlers use it without a null check, so they rely on Analyze having succeeded first.
        /// </summary>
        private DefinitionAnalyzer m_definitionAnalyzer;
        /// <summary>
        /// Policy names that currently have a column in the class list, in column order;
        /// FillCommonClassesView adds one sub-item per entry in the same order.
        /// </summary>
        private List<string> m_shownPolicies = new List<string>();
        /// <summary>
        /// The Selectable, Insertable, Updateable and Deleteable assertion names, in that order;
        /// they are pinned to the top of the check list and shown by default.
        /// </summary>
        private List<string> m_mainPolicies = new List<string>();
        /// <summary>
        /// False while the code itself changes check states or combo selections, so the ItemCheck
        /// and combo events they raise do not rebuild the columns again; it first becomes true at
        /// the end of the first SelectPoliciesInTheList.
        /// </summary>
        private bool m_readyToUpdateColumns;

        /// <summary>
        /// Kept so that a class-source combo index i greater than 0 can be mapped back to Queries[i
        /// - 1].
        /// </summary>
        private Definition m_definition;

        private System.ComponentModel.IContainer components;

        #region Initialization

        /// <summary>
        /// Initializes a new instance of the <see cref="RepositoryCompatibilityAnalyzerControl"/> class.
        /// </summary>
        public RepositoryCompatibilityAnalyzerControl()
            {
            // The control stays empty until Analyze is called.
            InitializeComponent();
            }

        /// <summary>
        /// Analyzes the repositories of the given definition and fills the control.
        /// </summary>
        public bool Analyze(Definition definition)
            {
            // Any failure to build the analyzer is shown to the user and reported as false; the
            // validation exception shows its DetailedMessage and the others show Message.
            try
                {
                m_definitionAnalyzer = new DefinitionAnalyzer(definition);
                }
            catch (Bentley.ECExchange.ECExchangeDefinitionValidationException xcdvEx)
                {
                UIHelper.ShowError(xcdvEx.DetailedMessage);
                return false;
                }
            catch (DefinitionAnalyzerException ecXcdvEx)
                {
                UIHelper.ShowError(ecXcdvEx.Message);
                return false;
                }
            catch (Exception e)
                {
                UIHelper.ShowError(e.Message);
                return false;
                }

            m_definition = definition;
            // The schema list is empty when the repositories share no schema; the whole control is
            // then disabled and false is returned.
            comboBoxCommonSchemas.Items.AddRange(m_definitionAnalyzer.GetCommonSchemaNames());
            if (comboBoxCommonSchemas.Items.Count <= 0)
                {
                Enabled = false;
                UIHelper.ShowError(LocalizedStrings.ThereAreNoCommonSchemasForGivenRepositories);
                return false;
                }

            clbAssertionsToShow.Items.Clear();
            foreach (string policy in ECPolicy.GetAllPolicyAssertionNames<PersistenceServicePolicy>())
                {
                clbAssertionsToShow.Items.Add(policy);
                }

            // The four main policies are removed from wherever they appear and then inserted at
            // index 0 in reverse order, so they end up at the top in the order Selectable,
            // Insertable, Updateable, Deleteable; the second Reverse restores that order in
            // m_mainPolicies.
            m_mainPolicies.Add(PersistenceServicePolicy.PolicyAssertionNames.Selectable);
            m_mainPolicies.Add(PersistenceServicePolicy.PolicyAssertionNames.Insertable);
            m_mainPolicies.Add(PersistenceServicePolicy.PolicyAssertionNames.Updateable);
            m_mainPolicies.Add(PersistenceServicePolicy.PolicyAssertionNames.Deleteable);
            foreach (string mainPolicy in m_mainPolicies)
                clbAssertionsToShow.Items.Remove(mainPolicy);
            m_mainPolicies.Reverse();
            foreach (string mainPolicy in m_mainPolicies)
                clbAssertionsToShow.Items.Insert(0, mainPolicy);
            m_mainPolicies.Reverse();

            cbShowClassesFrom.Items.Clear();
            // Entry 0 means classes common to both schemas; each query adds one entry after it, so
            // FillCommonClassesView maps a combo index back to a query by subtracting 1.
            cbShowClassesFrom.Items.Add(LocalizedStrings.ShowClassesThatSupportAnyOfMainPolicies);
            foreach (Query def in m_definition.Queries)
                cbShowClassesFrom.Items.Add(string.Format(CultureInfo.InvariantCulture, LocalizedStrings.ShowClassesFromTheQueryNamed, def.Name));

            // This must be set before the schema index: selecting schema 0 raises
            // comboBoxCommonSchemas_SelectedIndexChanged, which fills the class view and reads
            // this index. At that point the ready flag is still false, so this assignment does not
            // rebuild the columns.
            cbShowClassesFrom.SelectedIndex = 0;
            comboBoxCommonSchemas.SelectedIndex = 0;
            // This sets the initial columns and, through SelectPoliciesInTheList, turns the ready
            // flag on for later user actions.
            ShowOnlyMainPolicies();
            return true;
            }
        #endregion

        private void comboBoxCommonSchemas_SelectedIndexChanged(object sender, EventArgs e)
            {
            string selectedSchemaName = comboBoxCommonSchemas.SelectedItem.ToString();
            ECObjects.Schema.IECSchema sourceSchema = m_definitionAnalyzer.GetSourceSchema(selectedSchemaName);
            ECObjects.Schema.IECSchema targetSchema = m_definitionAnalyzer.GetTargetSchema(selectedSchemaName);
            // Shows the version as major.minor, for example 1 and 3 become "1.3".
            tbSourceSchemaVersion.Text = string.Format(System.Globalization.CultureInfo.InvariantCulture, "{0}.{1}", sourceSchema.VersionMajor, sourceSchema.VersionMinor);
            tbTargetSchemaVersion.Text = string.Format(System.Globalization.CultureInfo.InvariantCulture, "{0}.{1}", targetSchema.VersionMajor, targetSchema.VersionMinor);
            listViewCommonClasses.Items.Clear();
            FillCommonClassesView();
            }

        private void listViewCommonClasses_SelectedIndexChanged(object sender, EventArgs e)
            {
            // The event also fires when the selection is cleared, so the property list is refilled
            // only when a single row is selected; MultiSelect is off, so a count above one does
            // not occur.
            if (1 == listViewCommonClasses.SelectedItems.Count)
                {
                ListViewItem item = listViewCommonClasses.SelectedItems[0];
                ClassInfo info = (ClassInfo)item.Tag;
                listViewPropertiesCompatibility.Items.Clear();
                foreach (String s in info.Properties.Keys)
                    {
                    ListViewItem subItem = listViewPropertiesCompatibility.Items.Add(s);
                    // Per-cell colours are ignored unless this is turned off.
                    subItem.UseItemStyleForSubItems = false;
                    PropertyInfo pInfo = info.Properties[s];
                    ListViewItem.ListViewSubItem supportedBy = subItem.SubItems.Add(SupportToString(pInfo.SupportedBy));
                    // A property is shown in red unless both repositories support it.
                    if (RepositoryPairPolicyAssertionSupport.BothRepositories != pInfo.SupportedBy)
                        supportedBy.ForeColor = System.Drawing.Color.FromKnownColor(System.Drawing.KnownColor.Red);
                    ListViewItem.ListViewSubItem sourceType = subItem.SubItems.Add(pInfo.SourceTypeName);
                    if (!pInfo.AreTypesCompatible)
                        sourceType.ForeColor = System.Drawing.Color.FromKnownColor(System.Drawing.KnownColor.Red);
                    ListViewItem.ListViewSubItem targetType = subItem.SubItems.Add(pInfo.TargetTypeName);
                    if (!pInfo.AreTypesCompatible)
                        targetType.ForeColor = System.Drawing.Color.FromKnownColor(System.Drawing.KnownColor.Red);
                    ListViewItem.ListViewSubItem unitsSupportedBy = subItem.SubItems.Add(SupportToString(pInfo.UnitsSupportedBy));
                    // Unit support is shown in red only when exactly one side supports units; both
                    // and neither are left uncoloured.
                    if (RepositoryPairPolicyAssertionSupport.BothRepositories != pInfo.UnitsSupportedBy && pInfo.UnitsSupportedBy != RepositoryPairPolicyAssertionSupport.None)
                        unitsSupportedBy.ForeColor = System.Drawing.Color.FromKnownColor(System.Drawing.KnownColor.Red);
                    ListViewItem.ListViewSubItem sourceUnits = subItem.SubItems.Add(pInfo.SourceUnitName);
                    if (!pInfo.AreUnitsCompatible)
                        sourceUnits.ForeColor = System.Drawing.Color.FromKnownColor(System.Drawing.KnownColor.Red);
                    ListViewItem.ListViewSubItem targetUnits = subItem.SubItems.Add(pInfo.TargetUnitName);
                    if (!pInfo.AreUnitsCompatible)
                        targetUnits.ForeColor = System.Drawing.Color.FromKnownColor(System.Drawing.KnownColor.Red);
                    }
                listViewPropertiesCompatibility.AutoResizeColumns(ColumnHeaderAutoResizeStyle.HeaderSize);
                }
            }

        private void clbAssertionsToShow_ItemCheck(object sender, ItemCheckEventArgs e)
            {
            // Ignores the ItemCheck events raised by SetItemChecked in SelectPoliciesInTheList and
            // in the invert handler.
            if (!m_readyToUpdateColumns)
                return;
            m_shownPolicies.Clear();
            // ItemCheck fires before the state changes, so GetItemChecked still returns the old
            // value for e.Index; that item's new value is taken from e.NewValue instead. The
            // result lists the checked policies in check-list order.
            for (int i = 0; i < clbAssertionsToShow.Items.Count; i++)
                {
                if (e.Index == i && CheckState.Unchecked == e.NewValue)  // one of items is being unchecked
                    continue;
                if (clbAssertionsToShow.GetItemChecked(i) || (e.Index == i && e.NewValue == CheckState.Checked))
                    m_shownPolicies.Add(clbAssertionsToShow.Items[i] as string);
                }
            SelectPoliciesInTheList();
            }

        /// <summary>
        /// Sub-items must match this column order: class name, optional supported-by, compatible
        /// properties, then one column per shown policy.
        /// </summary>
        private void UpdateClassesListColumns()
            {
            listViewCommonClasses.Items.Clear();
            listViewCommonClasses.Columns.Clear();
            listViewCommonClasses.Columns.Add(chdrClassName);
            // The supported-by column appears only when classes come from a query, because only
            // then might a class be missing from one repository.
            if (cbShowClassesFrom.SelectedIndex > 0)
                listViewCommonClasses.Columns.Add(chdrSupportedBy);
            listViewCommonClasses.Columns.Add(chdrCompatibleProperties);
            foreach (string policy in m_shownPolicies)
                {
                ColumnHeader newColumn = new ColumnHeader();
                newColumn.Text = policy;
                listViewCommonClasses.Columns.Add(newColumn);
                }
            listViewCommonClasses.AutoResizeColumns(ColumnHeaderAutoResizeStyle.HeaderSize);
            FillCommonClassesView();
            }

        private void FillCommonClassesView()
            {
            // Throws if no schema is selected, which is why Analyze stops before reaching here
            // when the schema list is empty.
            string selectedSchemaName = comboBoxCommonSchemas.SelectedItem.ToString();
            listViewCommonClasses.Items.Clear();

            List<string> commonClasses = new List<string>();
            if (cbShowClassesFrom.SelectedIndex == 0)  // common between schemas
                {
                commonClasses.AddRange(m_definitionAnalyzer.GetCommonClassNames(selectedSchemaName));
                }
            else
                {
                commonClasses.AddRange(m_definitionAnalyzer.GetQueryClasses(
                    m_definition.Queries[cbShowClassesFrom.SelectedIndex-1],
                    selectedSchemaName));
                }
            // Derived from the columns that are actually present, so sub-items stay aligned with
            // the headers even when this runs before UpdateClassesListColumns, as it does from the
            // schema handler.
            bool isSupportedByShown = listViewCommonClasses.Columns.Contains(chdrSupportedBy);
            

            foreach (string commonClass in commonClasses)
                {
                ClassInfo info = m_definitionAnalyzer.EstimateClassCompatibility(selectedSchemaName, commonClass);
                ListViewItem newClass = listViewCommonClasses.Items.Add(commonClass);
                newClass.UseItemStyleForSubItems = false;

                if (isSupportedByShown)
                    {
                    ListViewItem.ListViewSubItem supportedBy = newClass.SubItems.Add(SupportToString(info.PresentInRepository));
                    if (RepositoryPairPolicyAssertionSupport.BothRepositories != info.PresentInRepository)
                        supportedBy.ForeColor = System.Drawing.Color.FromKnownColor(
                            System.Drawing.KnownColor.Red);
                    }

                int compatibleProps = info.NumberOfCompatibleProperties();
                // When not all properties are compatible, the cell shows both counts in red, for
                // example 8 compatible out of 10.
                if (info.Properties.Count == compatibleProps)
                    newClass.SubItems.Add(LocalizedStrings.AllPropertiesAreCompatible);
                else
                    {
                    ListViewItem.ListViewSubItem properties = newClass.SubItems.Add(
                        string.Format(CultureInfo.InvariantCulture, LocalizedStrings.NumberOfCompatiblePropertiesFormat, compatibleProps, info.Properties.Count));
                    properties.ForeColor = System.Drawing.Color.FromKnownColor(System.Drawing.KnownColor.Red);
                    }
                foreach (string policy in m_shownPolicies)
                    {
                    RepositoryPairPolicyAssertionSupport policySupport = info.GetPolicySupport(policy);
                    ListViewItem.ListViewSubItem support = newClass.SubItems.Add(SupportToString(policySupport));
                    // Selectable is acceptable when both or only the source support it.
                    // Insertable, Updateable and Deleteable are acceptable when both or only the
                    // target support them. Any other policy is acceptable only when both or
                    // neither side supports it. Every other result is shown in red.
                    if (PersistenceServicePolicy.PolicyAssertionNames.Selectable == policy)
                        {
                        if (
                            RepositoryPairPolicyAssertionSupport.BothRepositories != policySupport &&
                            RepositoryPairPolicyAssertionSupport.OnlySource != policySupport)
                            support.ForeColor = System.Drawing.Color.FromKnownColor(
                                System.Drawing.KnownColor.Red);
                        }
                    else if (
                        PersistenceServicePolicy.PolicyAssertionNames.Insertable == policy ||
                        PersistenceServicePolicy.PolicyAssertionNames.Updateable == policy ||
                        PersistenceServicePolicy.PolicyAssertionNames.Deleteable == policy)
                        {
                        if (
                            RepositoryPairPolicyAssertionSupport.BothRepositories != policySupport &&
                            RepositoryPairPolicyAssertionSupport.OnlyTarget != policySupport)
                            support.ForeColor = System.Drawing.Color.FromKnownColor(
                                System.Drawing.KnownColor.Red);
                        }
                    else
                        {
                        if (
                            RepositoryPairPolicyAssertionSupport.BothRepositories != policySupport &&
                            RepositoryPairPolicyAssertionSupport.None != policySupport)
                            support.ForeColor = System.Drawing.Color.FromKnownColor(
                                System.Drawing.KnownColor.Red);
                        }
                    }
                // listViewCommonClasses_SelectedIndexChanged reads this ClassInfo back when the
                // row is selected.
                newClass.Tag = info;
                }

            if (listViewCommonClasses.Items.Count > 0)
                {
                // Selecting the first row raises the selection event, which fills the property
                // list for it; the list is sorted, so this is the first class in sorted order.
                listViewCommonClasses.Items[0].Selected = true;
                listViewCommonClasses.AutoResizeColumn(0, ColumnHeaderAutoResizeStyle.ColumnContent);
                }
            else
                {
                // With no classes, the property rows left from the previous class are removed.
                listViewPropertiesCompatibility.Items.Clear();
                }
            }

        private static string SupportToString(Bentley.ECExchange.RepositoryPairPolicyAssertionSupport pas)
            {
            switch (pas)
                {
                case RepositoryPairPolicyAssertionSupport.None:
                    return LocalizedStrings.NoneOfRepositoriesSupports;
                case RepositoryPairPolicyAssertionSupport.OnlySource:
                    return LocalizedStrings.OnlySourceSupports;
                case RepositoryPairPolicyAssertionSupport.OnlyTarget:
                    return LocalizedStrings.OnlyTargetSupports;
                case RepositoryPairPolicyAssertionSupport.BothRepositories:
                    return LocalizedStrings.BothRepositorySupport;
                default:
                    // Used for any enum value other than the four listed.
                    return "-";
                }
            }

        private void ShowOnlyMainPolicies()
            {
            m_shownPolicies.Clear();
            // Copies the names rather than sharing the list, so that later clearing of
            // m_shownPolicies leaves m_mainPolicies intact.
            m_shownPolicies.AddRange(m_mainPolicies);
            SelectPoliciesInTheList();
            }

        private void ShowAllPolicies()
            {
            m_shownPolicies.Clear();

            // Columns then follow the library's order of names, not the check-list order that has
            // the main policies first.
            foreach (string policy in ECPolicy.GetAllPolicyAssertionNames<PersistenceServicePolicy>())
                {
                m_shownPolicies.Add(policy);
                }

            SelectPoliciesInTheList();
            }

        private void SelectPoliciesInTheList()
            {
            // The flag stays off while the checks are synchronised to m_shownPolicies and the
            // columns are rebuilt, so none of these changes starts a rebuild of its own.
            m_readyToUpdateColumns = false;
            for (int i = 0; i < clbAssertionsToShow.Items.Count; i++)
                {
                clbAssertionsToShow.SetItemChecked(i,
                    m_shownPolicies.Contains(clbAssertionsToShow.Items[i] as string));
                }
            UpdateClassesListColumns();
            m_readyToUpdateColumns = true;
            }

        private void showAllToolStripMenuItem_Click(object sender, EventArgs e)
            {
            ShowAllPolicies();
            }

        private void hideAllToolStripMenuItem_Click(object sender, EventArgs e)
            {
            // Despite its name, this handler goes back to the four main policies; the next handler
            // is the one that removes all policy columns.
            ShowOnlyMainPolicies();
            }

        private void hideAllToolStripMenuItem1_Click(object sender, EventArgs e)
            {
            m_shownPolicies.Clear();
            SelectPoliciesInTheList();
            }

        private void invertSelectionToolStripMenuItem_Click(object sender, EventArgs e)
            {
            m_readyToUpdateColumns = false;
            for (int i = 0; i < clbAssertionsToShow.Items.Count; i++)
                {
                // Each call raises ItemCheck, which the cleared flag ignores; once the loop ends,
                // CheckedItems already reflects the inverted states.
                clbAssertionsToShow.SetItemChecked(i, !clbAssertionsToShow.GetItemChecked(i));
                }
            m_shownPolicies.Clear();
            foreach (string policy in clbAssertionsToShow.CheckedItems)
                m_shownPolicies.Add(policy);
            UpdateClassesListColumns();
            m_readyToUpdateColumns = true;
            }

        private void cbShowClassesFrom_SelectedIndexChanged(object sender, EventArgs e)
            {
            // Before Analyze finishes, and during programmatic changes, the selection is ignored.
            if (m_readyToUpdateColumns)
                UpdateClassesListColumns();
            }


        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
            {
            // The analyzer created by Analyze is released together with the control.
            if (m_definitionAnalyzer != null)
                m_definitionAnalyzer.Dispose();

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
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(RepositoryCompatibilityAnalyzerControl));
            this.panelHeader = new System.Windows.Forms.Panel();
            this.tbSourceSchemaVersion = new System.Windows.Forms.TextBox();
            this.label4 = new System.Windows.Forms.Label();
            this.label3 = new System.Windows.Forms.Label();
            this.cbShowClassesFrom = new System.Windows.Forms.ComboBox();
            this.label2 = new System.Windows.Forms.Label();
            this.tbTargetSchemaVersion = new System.Windows.Forms.TextBox();
            this.labelCommonSchemas = new System.Windows.Forms.Label();
            this.comboBoxCommonSchemas = new System.Windows.Forms.ComboBox();
            this.splitContainer = new System.Windows.Forms.SplitContainer();
            this.label1 = new System.Windows.Forms.Label();
            this.clbAssertionsToShow = new System.Windows.Forms.CheckedListBox();
            this.cmForShownPolicies = new System.Windows.Forms.ContextMenuStrip(this.components);
            this.showAllToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.hideAllToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripMenuItem1 = new System.Windows.Forms.ToolStripSeparator();
            this.hideAllToolStripMenuItem1 = new System.Windows.Forms.ToolStripMenuItem();
            this.invertSelectionToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.listViewCommonClasses = new System.Windows.Forms.ListView();
            this.chdrClassName = new System.Windows.Forms.ColumnHeader();
            this.chdrSupportedBy = new System.Windows.Forms.ColumnHeader();
            this.chdrCompatibleProperties = new System.Windows.Forms.ColumnHeader();
            this.imageList = new System.Windows.Forms.ImageList(this.components);
            this.labelCommonClasses = new System.Windows.Forms.Label();
            this.labelPropertiesCompatibility = new System.Windows.Forms.Label();
            this.listViewPropertiesCompatibility = new System.Windows.Forms.ListView();
            this.chdrPropertyName = new System.Windows.Forms.ColumnHeader();
            this.chdrPropertySupportedBy = new System.Windows.Forms.ColumnHeader();
            this.chdrSourceType = new System.Windows.Forms.ColumnHeader();
            this.chdrTargetType = new System.Windows.Forms.ColumnHeader();
            this.chdrUnitsSupportedBy = new System.Windows.Forms.ColumnHeader();
            this.chdrSourceUnits = new System.Windows.Forms.ColumnHeader();
            this.chdrTargetUnits = new System.Windows.Forms.ColumnHeader();
            this.panelHeader.SuspendLayout();
            this.splitContainer.Panel1.SuspendLayout();
            this.splitContainer.Panel2.SuspendLayout();
            this.splitContainer.SuspendLayout();
            this.cmForShownPolicies.SuspendLayout();
            this.SuspendLayout();
            // 
            // panelHeader
            // 
            this.panelHeader.Controls.Add(this.tbSourceSchemaVersion);
            this.panelHeader.Controls.Add(this.label4);
            this.panelHeader.Controls.Add(this.label3);
            this.panelHeader.Controls.Add(this.cbShowClassesFrom);
            this.panelHeader.Controls.Add(this.label2);
            this.panelHeader.Controls.Add(this.tbTargetSchemaVersion);
            this.panelHeader.Controls.Add(this.labelCommonSchemas);
            this.panelHeader.Controls.Add(this.comboBoxCommonSchemas);
            resources.ApplyResources(this.panelHeader, "panelHeader");
            this.panelHeader.Name = "panelHeader";
            // 
            // tbSourceSchemaVersion
            // 
            resources.ApplyResources(this.tbSourceSchemaVersion, "tbSourceSchemaVersion");
            this.tbSourceSchemaVersion.Name = "tbSourceSchemaVersion";
            // 
            // label4
            // 
            resources.ApplyResources(this.label4, "label4");
            this.label4.Name = "label4";
            // 
            // label3
            // 
            resources.ApplyResources(this.label3, "label3");
            this.label3.Name = "label3";
            // 
            // cbShowClassesFrom
            // 
            resources.ApplyResources(this.cbShowClassesFrom, "cbShowClassesFrom");
            this.cbShowClassesFrom.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbShowClassesFrom.FormattingEnabled = true;
            this.cbShowClassesFrom.Name = "cbShowClassesFrom";
            this.cbShowClassesFrom.SelectedIndexChanged += new System.EventHandler(this.cbShowClassesFrom_SelectedIndexChanged);
            // 
            // label2
            // 
            resources.ApplyResources(this.label2, "label2");
            this.label2.Name = "label2";
            // 
            // tbTargetSchemaVersion
            // 
            resources.ApplyResources(this.tbTargetSchemaVersion, "tbTargetSchemaVersion");
            this.tbTargetSchemaVersion.Name = "tbTargetSchemaVersion";
            // 
            // labelCommonSchemas
            // 
            resources.ApplyResources(this.labelCommonSchemas, "labelCommonSchemas");
            this.labelCommonSchemas.Name = "labelCommonSchemas";
            // 
            // comboBoxCommonSchemas
            // 
            resources.ApplyResources(this.comboBoxCommonSchemas, "comboBoxCommonSchemas");
            this.comboBoxCommonSchemas.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.comboBoxCommonSchemas.FormattingEnabled = true;
            this.comboBoxCommonSchemas.Name = "comboBoxCommonSchemas";
            this.comboBoxCommonSchemas.SelectedIndexChanged += new System.EventHandler(this.comboBoxCommonSchemas_SelectedIndexChanged);
            // 
            // splitContainer
            // 
            resources.ApplyResources(this.splitContainer, "splitContainer");
            this.splitContainer.Name = "splitContainer";
            // 
            // splitContainer.Panel1
            // 
            this.splitContainer.Panel1.Controls.Add(this.label1);
            this.splitContainer.Panel1.Controls.Add(this.clbAssertionsToShow);
            this.splitContainer.Panel1.Controls.Add(this.listViewCommonClasses);
            this.splitContainer.Panel1.Controls.Add(this.labelCommonClasses);
            // 
            // splitContainer.Panel2
            // 
            this.splitContainer.Panel2.Controls.Add(this.labelPropertiesCompatibility);
            this.splitContainer.Panel2.Controls.Add(this.listViewPropertiesCompatibility);
            // 
            // label1
            // 
            resources.ApplyResources(this.label1, "label1");
            this.label1.Name = "label1";
            // 
            // clbAssertionsToShow
            // 
            this.clbAssertionsToShow.AllowDrop = true;
            resources.ApplyResources(this.clbAssertionsToShow, "clbAssertionsToShow");
            this.clbAssertionsToShow.ContextMenuStrip = this.cmForShownPolicies;
            this.clbAssertionsToShow.FormattingEnabled = true;
            this.clbAssertionsToShow.Name = "clbAssertionsToShow";
            this.clbAssertionsToShow.ItemCheck += new System.Windows.Forms.ItemCheckEventHandler(this.clbAssertionsToShow_ItemCheck);
            // 
            // cmForShownPolicies
            // 
            this.cmForShownPolicies.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.showAllToolStripMenuItem,
            this.hideAllToolStripMenuItem,
            this.toolStripMenuItem1,
            this.hideAllToolStripMenuItem1,
            this.invertSelectionToolStripMenuItem});
            this.cmForShownPolicies.Name = "cmForShownPolicies";
            resources.ApplyResources(this.cmForShownPolicies, "cmForShownPolicies");
            // 
            // showAllToolStripMenuItem
            // 
            this.showAllToolStripMenuItem.Name = "showAllToolStripMenuItem";
            resources.ApplyResources(this.showAllToolStripMenuItem, "showAllToolStripMenuItem");
            this.showAllToolStripMenuItem.Click += new System.EventHandler(this.showAllToolStripMenuItem_Click);
            // 
            // hideAllToolStripMenuItem
            // 
            this.hideAllToolStripMenuItem.Name = "hideAllToolStripMenuItem";
            resources.ApplyResources(this.hideAllToolStripMenuItem, "hideAllToolStripMenuItem");
            this.hideAllToolStripMenuItem.Click += new System.EventHandler(this.hideAllToolStripMenuItem_Click);
            // 
            // toolStripMenuItem1
            // 
            this.toolStripMenuItem1.Name = "toolStripMenuItem1";
            resources.ApplyResources(this.toolStripMenuItem1, "toolStripMenuItem1");
            // 
            // hideAllToolStripMenuItem1
            // 
            this.hideAllToolStripMenuItem1.Name = "hideAllToolStripMenuItem1";
            resources.ApplyResources(this.hideAllToolStripMenuItem1, "hideAllToolStripMenuItem1");
            this.hideAllToolStripMenuItem1.Click += new System.EventHandler(this.hideAllToolStripMenuItem1_Click);
            // 
            // invertSelectionToolStripMenuItem
            // 
            this.invertSelectionToolStripMenuItem.Name = "invertSelectionToolStripMenuItem";
            resources.ApplyResources(this.invertSelectionToolStripMenuItem, "invertSelectionToolStripMenuItem");
            this.invertSelectionToolStripMenuItem.Click += new System.EventHandler(this.invertSelectionToolStripMenuItem_Click);
            // 
            // listViewCommonClasses
            // 
            resources.ApplyResources(this.listViewCommonClasses, "listViewCommonClasses");
            this.listViewCommonClasses.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
            this.chdrClassName,
            this.chdrSupportedBy,
            this.chdrCompatibleProperties});
            this.listViewCommonClasses.FullRowSelect = true;
            this.listViewCommonClasses.GridLines = true;
            this.listViewCommonClasses.HideSelection = false;
            this.listViewCommonClasses.MultiSelect = false;
            this.listViewCommonClasses.Name = "listViewCommonClasses";
            this.listViewCommonClasses.SmallImageList = this.imageList;
            this.listViewCommonClasses.Sorting = System.Windows.Forms.SortOrder.Ascending;
            this.listViewCommonClasses.UseCompatibleStateImageBehavior = false;
            this.listViewCommonClasses.View = System.Windows.Forms.View.Details;
            this.listViewCommonClasses.SelectedIndexChanged += new System.EventHandler(this.listViewCommonClasses_SelectedIndexChanged);
            // 
            // chdrClassName
            // 
            resources.ApplyResources(this.chdrClassName, "chdrClassName");
            // 
            // chdrSupportedBy
            // 
            resources.ApplyResources(this.chdrSupportedBy, "chdrSupportedBy");
            // 
            // chdrCompatibleProperties
            // 
            resources.ApplyResources(this.chdrCompatibleProperties, "chdrCompatibleProperties");
            // 
            // imageList
            // 
            this.imageList.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("imageList.ImageStream")));
            this.imageList.TransparentColor = System.Drawing.Color.Transparent;
            this.imageList.Images.SetKeyName(0, "empty.png");
            this.imageList.Images.SetKeyName(1, "warning16x16.png");
            // 
            // labelCommonClasses
            // 
            resources.ApplyResources(this.labelCommonClasses, "labelCommonClasses");
            this.labelCommonClasses.Name = "labelCommonClasses";
            // 
            // labelPropertiesCompatibility
            // 
            resources.ApplyResources(this.labelPropertiesCompatibility, "labelPropertiesCompatibility");
            this.labelPropertiesCompatibility.Name = "labelPropertiesCompatibility";
            // 
            // listViewPropertiesCompatibility
            // 
            resources.ApplyResources(this.listViewPropertiesCompatibility, "listViewPropertiesCompatibility");
            this.listViewPropertiesCompatibility.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
            this.chdrPropertyName,
            this.chdrPropertySupportedBy,
            this.chdrSourceType,
            this.chdrTargetType,
            this.chdrUnitsSupportedBy,
            this.chdrSourceUnits,
            this.chdrTargetUnits});
            this.listViewPropertiesCompatibility.FullRowSelect = true;
            this.listViewPropertiesCompatibility.GridLines = true;
            this.listViewPropertiesCompatibility.HideSelection = false;
            this.listViewPropertiesCompatibility.MultiSelect = false;
            this.listViewPropertiesCompatibility.Name = "listViewPropertiesCompatibility";
            this.listViewPropertiesCompatibility.SmallImageList = this.imageList;
            this.listViewPropertiesCompatibility.Sorting = System.Windows.Forms.SortOrder.Ascending;
            this.listViewPropertiesCompatibility.UseCompatibleStateImageBehavior = false;
            this.listViewPropertiesCompatibility.View = System.Windows.Forms.View.Details;
            // 
            // chdrPropertyName
            // 
            resources.ApplyResources(this.chdrPropertyName, "chdrPropertyName");
            // 
            // chdrPropertySupportedBy
            // 
            resources.ApplyResources(this.chdrPropertySupportedBy, "chdrPropertySupportedBy");
            // 
            // chdrSourceType
            // 
            resources.ApplyResources(this.chdrSourceType, "chdrSourceType");
            // 
            // chdrTargetType
            // 
            resources.ApplyResources(this.chdrTargetType, "chdrTargetType");
            // 
            // chdrUnitsSupportedBy
            // 
            resources.ApplyResources(this.chdrUnitsSupportedBy, "chdrUnitsSupportedBy");
            // 
            // chdrSourceUnits
            // 
            resources.ApplyResources(this.chdrSourceUnits, "chdrSourceUnits");
            // 
            // chdrTargetUnits
            // 
            resources.ApplyResources(this.chdrTargetUnits, "chdrTargetUnits");
            // 
            // RepositoryCompatibilityAnalyzerControl
            // 
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.splitContainer);
            this.Controls.Add(this.panelHeader);
            this.MinimumSize = new System.Drawing.Size(800, 300);
            this.Name = "RepositoryCompatibilityAnalyzerControl";
            this.panelHeader.ResumeLayout(false);
            this.panelHeader.PerformLayout();
            this.splitContainer.Panel1.ResumeLayout(false);
            this.splitContainer.Panel1.PerformLayout();
            this.splitContainer.Panel2.ResumeLayout(false);
            this.splitContainer.Panel2.PerformLayout();
            this.splitContainer.ResumeLayout(false);
            this.cmForShownPolicies.ResumeLayout(false);
            this.ResumeLayout(false);

            }

        #endregion

        private System.Windows.Forms.Panel panelHeader;
        private System.Windows.Forms.Label labelCommonSchemas;
        private System.Windows.Forms.ComboBox comboBoxCommonSchemas;
        private System.Windows.Forms.SplitContainer splitContainer;
        private System.Windows.Forms.ListView listViewCommonClasses;
        private System.Windows.Forms.ColumnHeader chdrClassName;
        private Label labelCommonClasses;
        private Label labelPropertiesCompatibility;
        private ListView listViewPropertiesCompatibility;
        private ColumnHeader chdrPropertyName;
        private ColumnHeader chdrPropertySupportedBy;
        private ColumnHeader chdrSourceType;
        private ColumnHeader chdrTargetType;
        private ColumnHeader chdrUnitsSupportedBy;
        private ImageList imageList;
        private ColumnHeader chdrCompatibleProperties;
        private System.Windows.Forms.CheckedListBox clbAssertionsToShow;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.ContextMenuStrip cmForShownPolicies;
        private System.Windows.Forms.ToolStripMenuItem showAllToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem hideAllToolStripMenuItem;
        private System.Windows.Forms.ToolStripSeparator toolStripMenuItem1;
        private System.Windows.Forms.ToolStripMenuItem hideAllToolStripMenuItem1;
        private System.Windows.Forms.ToolStripMenuItem invertSelectionToolStripMenuItem;
        private System.Windows.Forms.TextBox tbTargetSchemaVersion;
        /// <summary>
        /// Index 0 selects the classes common to both schemas, and index i selects the query
        /// Queries[i - 1].
        /// </summary>
        private System.Windows.Forms.ComboBox cbShowClassesFrom;
        private System.Windows.Forms.Label label2;
        /// <summary>
        /// Kept as a field even while it is not in the list, so UpdateClassesListColumns can add it
        /// back and FillCommonClassesView can test for its presence.
        /// </summary>
        private ColumnHeader chdrSupportedBy;
        private ColumnHeader chdrSourceUnits;
        private ColumnHeader chdrTargetUnits;
        private System.Windows.Forms.TextBox tbSourceSchemaVersion;
        private System.Windows.Forms.Label label4;
        private System.Windows.Forms.Label label3;
        }
    }
