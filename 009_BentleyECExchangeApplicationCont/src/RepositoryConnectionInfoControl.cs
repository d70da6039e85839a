/*
 * A WinForms control for choosing the EC plugin of a RepositoryConnectionInfo. It lists the
 * repository location, the creation properties and the unmasked connection fields, and it opens or
 * closes one repository connection or defines creation properties through dialogs. Assigning
 * RepositoryConnectionInfo runs RefreshContent, which rebuilds the combo, the list and the
 * creation panel while _suspendEvents is set, so these updates raise neither
 * RepositoryConnectionInfoUpdated nor ECPluginChanged. The combo, Browse and Create handlers edit
 * the assigned info object in place, redraw the list and then raise those events. The nested
 * PolicyCache fetches plugin, repository and connection policies in that dependent order and keeps
 * them until the plugin or info changes.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using System.Globalization;
using System.Reflection;
using System.IO;
using System.Diagnostics;

using Bentley.ECExchange;
using Bentley.ECExchange.Configuration;
using Bentley.ECSystem.Repository;
using Bentley.EC.Persistence;
using Bentley.EC.Persistence.Query;
using Bentley.EC.Persistence.Operations;
using Bentley.ECSystem.Session;
using Bentley.UI.Controls.WinForms;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;
using Bentley.ECExchangeApplication.Utilities;
using Bentley.EC.Common;
using Bentley.EC.Plugin;

namespace Bentley.ECExchangeApplication.Controls
{
    public class RepositoryConnectionInfoControl : UserControl
    {
        #region Private Data

        /// <summary>
        /// The info being edited. The handlers below change this object in place rather than
        /// replacing it, so whoever assigned it sees the edits directly.
        /// </summary>
        private RepositoryConnectionInfo _connectionInfo;
        /// <summary>
        /// Session passed through to every open call and to the dialogs; the control only stores
        /// it.
        /// </summary>
        private ECSession _session;

        /// <summary>
        /// The one connection the control currently holds, or null. When it is non-null
        /// OpenConnection throws; when it is null CloseConnection throws, so callers check it
        /// first.
        /// </summary>
        private RepositoryConnection _connection;
        /// <summary>
        /// Height reserved for panelCreate. It is measured once, as the gap between the control's
        /// bottom and the list view's bottom. UpdateCreationPanel subtracts it from the list view
        /// when the panel appears and adds it back when the panel hides.
        /// </summary>
        private int _listViewHeightDelta;
        /// <summary>
        /// Created lazily by the AllowedECPluginIDs getter. Entry i corresponds to combo item i +
        /// 1, because combo item 0 is always the undefined-plugin entry.
        /// </summary>
        private List<string> _allowedPluginIDs;

        /// <summary>
        /// Set while the control updates itself. RaiseUpdated, RaiseECPluginChanged and
        /// comboBox_SelectedIndexChanged check it, so changes made by code are not treated as user
        /// edits.
        /// </summary>
        private bool _suspendEvents;

        // Temporary - cached the policies so that user can view the policy without connecting to a bim. 
        private PolicyCache _policies = new PolicyCache();

        #endregion

        #region Constructor

        /// <summary>
        /// The height delta must be measured right after InitializeComponent, before RefreshContent
        /// lets UpdateCreationPanel resize the list view.
        /// </summary>
        public RepositoryConnectionInfoControl()
        {
            InitializeComponent();
            _listViewHeightDelta = this.Height - listView.Bottom;

            // ImageIndex values used in RefreshListView (11 and 19) are positions in this loaded
            // image list.
            UIHelper.LoadImages(imageList, "Bentley.ECExchangeApplication.Controls.Resources.SessionIcons.bmp");
            listView.SmallImageList = imageList;
            listView.ShowGroups = true;

            // At this point RepositoryConnectionInfo is still null. The combo ends up with only
            // the undefined entry, the list is empty, and Browse, Policy and the combo are
            // disabled.
            RefreshContent();
        }

        #endregion

        #region Public Properties

        public RepositoryConnectionInfo RepositoryConnectionInfo
        {
            get { return _connectionInfo; }
            set
            {
                // Assigning the same reference again does nothing: no refresh and no closing of
                // the open connection.
                if (_connectionInfo == value)
                {
                    return;
                }

                _connectionInfo = value;

                RefreshContent();

                // The connection belongs to the previous info, so it is closed after the refresh.
                // The null check is needed because CloseConnection throws when no connection is
                // held.
                if (null != _connection)
                {
                    CloseConnection();
                }
            }
        }

        public ECSession ECSession
        {
            get { return _session; }
            set { _session = value; }
        }

        /// <summary>
        /// ReadOnly is not stored; it is read back from checkBoxCreate.Enabled. In read-only mode
        /// the plugin appears in a read-only text box instead of the combo, and the Policy and
        /// Browse buttons are hidden.
        /// </summary>
        public bool ReadOnly
        {
            get { return !checkBoxCreate.Enabled; }
            set
            {
                if (value == this.ReadOnly)
                {
                    return;
                }

                textBox.Visible = value;
                comboBox.Visible = !value;
                buttonPolicy.Visible = !value;
                buttonBrowse.Visible = !value;
                checkBoxCreate.Enabled = !value;

                // The creation panel may appear only in editable mode, so its visibility must be
                // rechecked after the flag flips.
                UpdateCreationPanel();
            }
        }

        public RepositoryConnection Connection
        {
            get { return _connection; }
        }

        public string RoleLabel
        {
            get { return label.Text; }
            set { label.Text = value; }
        }

        /// <summary>
        /// Each policy getter calls PolicyCache.Retrieve only while its cached value is null and a
        /// plugin is resolved. A policy that still comes back null is requested again on the next
        /// access.
        /// </summary>
        public PersistenceServicePolicy ECPluginPolicy
        {
            get
            {
                if (null == _policies.ECPluginPolicy && null != this.ECPluginInfo)
                {
                    _policies.Retrieve(this.ECPluginInfo.ID);
                }
                return _policies.ECPluginPolicy;
            }
        }

        public PersistenceServicePolicy RepositoryPolicy
        {
            get
            {
                if (null == _policies.RepositoryPolicy && null != this.ECPluginInfo)
                {
                    // This overload fills the plugin policy first and then the repository policy,
                    // and only if the identifier has a location.
                    _policies.Retrieve(this.RepositoryConnectionInfo.RepositoryIdentifier);
                }
                return _policies.RepositoryPolicy;
            }
        }

        public PersistenceServicePolicy ConnectionPolicy
        {
            get
            {
                if (null == _policies.ConnectionPolicy && null != this.ECPluginInfo)
                {
                    // This overload walks all three levels and may open and close a temporary
                    // connection when none is held.
                    _policies.Retrieve(this.ECSession, this.RepositoryConnectionInfo, this.Connection);
                }
                return _policies.ConnectionPolicy;
            }
        }

        public bool SupportsCreation
        {
            get
            {
                // No resolved plugin, or an unavailable one, means no creation; otherwise the
                // answer comes from Utility.SupportsCreation by plugin ID.
                if (null == this.ECPluginInfo || !this.ECPluginInfo.IsAvailable)
                {
                    return false;
                }
                return Utility.SupportsCreation(this.ECPluginInfo.ID);
            }
        }

        public ECPluginInfo ECPluginInfo
        {
            get
            {
                // Resolved again on every access rather than cached, so it follows the
                // RepositoryIdentifier changes made by the combo handler.
                return Utility.GetECPluginInfo(this.RepositoryConnectionInfo);
            }
        }

        public bool Create
        {
            get { return checkBoxCreate.Checked; }
            set
            {
                // A request to check is honoured only for a plugin that supports creation and an
                // info that is a CreatableRepositoryConnectionInfo; otherwise the box is forced
                // off. Either assignment can fire checkBoxCreate_CheckedChanged.
                if (value && this.SupportsCreation && null != this.CreatableInfo)
                {
                    checkBoxCreate.Checked = true;
                }
                else
                {
                    checkBoxCreate.Checked = false;
                }
            }
        }

        public List<string> AllowedECPluginIDs
        {
            get
            {
                if (null == _allowedPluginIDs)
                {
                    _allowedPluginIDs = new List<string>();
                }

                // The current plugin ID is appended when missing, so the combo can always show the
                // current selection. Example: allowed {A, B} with current plugin C gives {A, B,
                // C}, and C stays in the stored list afterwards.
                string currentECPluginID = (null != this.RepositoryConnectionInfo && null != this.RepositoryConnectionInfo.RepositoryIdentifier && !String.IsNullOrEmpty(this.RepositoryConnectionInfo.RepositoryIdentifier.ECPluginID))
                                         ? this.RepositoryConnectionInfo.RepositoryIdentifier.ECPluginID : null;

                if (null != currentECPluginID && !_allowedPluginIDs.Contains(currentECPluginID))
                {
                    _allowedPluginIDs.Add(currentECPluginID);
                }
                return _allowedPluginIDs;
            }
            set
            {
                // The existing list object is refilled rather than replaced, so the caller's list
                // is copied element by element.
                _allowedPluginIDs.Clear();
                if (null != value)
                {
                    _allowedPluginIDs.AddRange(value);
                }

                // FillCombo changes SelectedIndex. Suspending events keeps
                // comboBox_SelectedIndexChanged from handling that as a user choice of plugin.
                _suspendEvents = true;
                FillCombo();
                _suspendEvents = false;
            }
        }

        #endregion

        #region Public Methods

        /// <summary>
        /// RefreshContent
        /// </summary>
        public void RefreshContent()
        {
            try
            {
                // While this is set the combo handler returns early and the raise helpers stay
                // silent. checkBoxCreate_CheckedChanged does not check the flag, but its
                // RaiseUpdated call is muted.
                _suspendEvents = true;
                // Cached policies describe the previous info, so they are dropped before any later
                // step can read them.
                _policies.Clear();

                UpdateCreationPanel();
                FillCombo();
                RefreshListView();

                // The checkbox mirrors the stored CreateOnExchange flag; it stays unchecked when
                // the info is not creatable or has no CreationInfo.
                checkBoxCreate.Checked = null != this.CreatableInfo &&
                                         null != this.CreatableInfo.CreationInfo &&
                                         this.CreatableInfo.CreationInfo.CreateOnExchange;

                string label = (null != this.ECPluginInfo ? this.ECPluginInfo.Label : LocalizedStrings.ECPluginUndefined);

                textBox.Text = label;
            }
            finally
            {
                // In finally, so the flag is reset and the enable state of the buttons and combo
                // is corrected even if a refresh step throws.
                _suspendEvents = false;
                UpdateControlsState();
            }
        }

        /// <summary>
        /// Explicitly open the connection to the repository.
        /// Reassigns the connection variable.
        /// </summary>
        /// <returns></returns>
        public RepositoryConnection OpenConnection()
        {
            // Only one connection is held at a time; opening again without closing first throws.
            if (null != _connection)
            {
                throw Bentley.Exceptions.ThrowingPolicy.Apply(new Exception(LocalizedStrings.ConnectionHasBeenAlreadyOpened));
            }
            // RepositoryConnectionInfo must be assigned. A missing identifier or empty plugin ID
            // is shown to the user and returns null instead of throwing.
            if (null == this.RepositoryConnectionInfo.RepositoryIdentifier ||
                string.IsNullOrEmpty(this.RepositoryConnectionInfo.RepositoryIdentifier.ECPluginID))
            {
                UIHelper.ShowError(LocalizedStrings.RepositoryIsNotSet);
                return null;
            }

            try
            {
                using (new WaitCursor())
                {
                    // The new connection is stored in _connection. It stays held until
                    // CloseConnection, a change of info or plugin, a Browse, or Dispose releases
                    // it.
                    _connection = RepositoryConnectionServiceFactory.GetService().Open(this.ECSession, this.RepositoryConnectionInfo.RepositoryIdentifier, this.RepositoryConnectionInfo.ConnectionInfo, Bentley.Collections.ExtendedParameters.Create());
                    return _connection;
                }
            }
            catch (Exception ex)
            {
                // The failure is shown to the user and null is returned. _connection stays null,
                // so another open can be tried.
                string str = string.Format(CultureInfo.InvariantCulture, LocalizedStrings.FailedToAuthenticateAgainst01,
                    this.RepositoryConnectionInfo.RepositoryIdentifier.ECPluginID,
                    ex.Message);
                UIHelper.ShowError(str);
                return null;
            } 
        }

        /// <summary>
        /// Explicitly close the connection to the repository.
        /// </summary>
        /// <returns></returns>
        public void CloseConnection()
        {
            if (null == _connection)
            {
                throw Bentley.Exceptions.ThrowingPolicy.Apply(new Exception(LocalizedStrings.ConnectionHasNotBeenOpened));
            }

            try
            {
                // The service is asked to close only when it reports the connection as opened; in
                // both cases the reference is then dropped.
                if (RepositoryConnectionState.Opened == RepositoryConnectionServiceFactory.GetService().GetState(_connection, null))
                {
                    RepositoryConnectionServiceFactory.GetService().Close(_connection, null);
                }
                _connection = null;
            }
            catch (Exception)
            {
            }
        }

        #region Events

        /// <summary>
        /// Raised after user-driven edits to the info: Browse, the Create checkbox and a plugin
        /// change. Silent while _suspendEvents is set.
        /// </summary>
        public event EventHandler RepositoryConnectionInfoUpdated;
        /// <summary>
        /// Raised only from the combo handler, and only when the chosen plugin differs from the
        /// current one.
        /// </summary>
        public event EventHandler ECPluginChanged;

        #endregion

        #region Helper Properties: CreatableInfo

        private CreatableRepositoryConnectionInfo CreatableInfo
        {
            // Null unless the assigned info is a CreatableRepositoryConnectionInfo; every creation
            // feature depends on it.
            get { return _connectionInfo as CreatableRepositoryConnectionInfo; }
        }

        #endregion

        #region Helper Methods

        /// <summary>
        /// RefreshListView
        /// </summary>
        private void RefreshListView()
        {
            // Group 0 holds the location and the connection fields, and group 1 holds the creation
            // properties. Both groups come from the designer resources in that order.
            listView.Items.Clear();
            if (null == this.RepositoryConnectionInfo)
            {
                return;
            }

            // add Repository

            if (null != this.ECPluginInfo)
            {
                string location = this.RepositoryConnectionInfo.RepositoryIdentifier.Location;
                // An empty location is shown with the localized empty-value text rather than as a
                // blank cell.
                if (string.IsNullOrEmpty(location))
                {
                    location = LocalizedStrings.EmptyValue;
                }

                ListViewItem item = new ListViewItem(
                    new string[] { LocalizedStrings.Location, location }
                    );
                item.Group = listView.Groups[0];
                item.ImageIndex = 11;

                listView.Items.Add(item);
            }

            // add creation info
            if (null != this.CreatableInfo && null != this.CreatableInfo.CreationInfo && this.CreatableInfo.CreationInfo.CreateOnExchange)
            {
                // Creation properties are listed only while CreateOnExchange is on.
                foreach (KeyValuePair<string, string> creationPair in this.CreatableInfo.CreationInfo.Properties)
                {
                    ListViewItem item = new ListViewItem(
                        new string[] { creationPair.Key, creationPair.Value }
                        );
                    item.Group = listView.Groups[1];
                    item.ImageIndex = 19;
                    listView.Items.Add(item);
                }
            }

            // add connection info

            ConnectionInfo connInfo = this.RepositoryConnectionInfo.ConnectionInfo;
            // The connection section is skipped when there is no ConnectionInfo or it has no
            // fields.
            if (null != connInfo && null != connInfo.Fields && connInfo.Fields.Length > 0)
            {
                ECPluginInfo pi = this.ECPluginInfo;
                ConnectionFormatInfo format = null;
                // When a format is available it supplies display names and mask flags. Without it,
                // because the plugin is missing or unavailable, every field is listed under its
                // raw ID, masked ones included.
                if (null != pi && pi.IsAvailable)
                {
                    format = pi.GetConnectionFormat();
                }

                foreach (ConnectionFieldInfo fieldInfo in connInfo.Fields)
                {
                    // Masked fields are not displayed
                    ListViewItem item;
                    ConnectionFormatFieldInfo cffi;
                    if (null != format)
                    {
                        cffi = format.GetField(fieldInfo.ID);
                        // Fields the format does not know are hidden as well, not only masked
                        // ones.
                        if (null == cffi || cffi.Masked)
                        {
                            continue;
                        }
                        item = new ListViewItem(cffi.DisplayName, 11);
                    }
                    else
                    {
                        item = new ListViewItem(fieldInfo.ID, 11);
                    }
                    item.SubItems.Add(fieldInfo.Value);
                    item.Group = listView.Groups[0];

                    listView.Items.Add(item);


                }
            }
        }

        private void UpdateCreationPanel()
        {
            // The panel is shown only for a creatable info whose plugin supports creation, in
            // editable mode. The Visible checks make the resize happen only on a real change, so
            // repeated calls do not keep shrinking or growing the list view.
            if (null != this.RepositoryConnectionInfo && null != this.CreatableInfo && this.SupportsCreation && !this.ReadOnly)
            {
                if (!panelCreate.Visible)
                {
                    panelCreate.Visible = true;
                    listView.Height -= _listViewHeightDelta;
                }
            }
            else if (panelCreate.Visible)
            {
                panelCreate.Visible = false;
                // Unchecking here can fire checkBoxCreate_CheckedChanged, which clears
                // CreateOnExchange on a creatable info.
                checkBoxCreate.Checked = false;
                listView.Height += _listViewHeightDelta;
            }
        }

        /// <summary>
        /// Lets the user define the properties of the repository to create.
        /// </summary>
        private bool DefineCreationProperties()
        {
            // Returns true only when the user confirms the dialog. Cancelling returns false and
            // leaves CreationInfo and ConnectionInfo as they were; an exception is shown to the
            // user and also returns false.
            NewRepositoryDialog dialog = null;
            try
            {
                dialog = new NewRepositoryDialog(this.ECSession, this.ECPluginInfo.ID, false);
                dialog.ConnectionInfo = ((RepositoryConnectionInfo)this.CreatableInfo).ConnectionInfo;
                if (null != this.CreatableInfo.CreationInfo)
                {
                    dialog.CreationPropertiesAsKeyValue = this.CreatableInfo.CreationInfo.Properties;
                }

                if (DialogResult.OK == dialog.ShowDialog(this))
                {
                    // CreationInfo is replaced by a new object rather than edited, so the existing
                    // CreateOnExchange value is saved first and carried over.
                    bool createOnExchange = false;
                    if (null != this.CreatableInfo.CreationInfo)
                    {
                        createOnExchange = this.CreatableInfo.CreationInfo.CreateOnExchange;
                    }

                    this.CreatableInfo.CreationInfo = new RepositoryCreationInfo();
                    this.CreatableInfo.CreationInfo.CreateOnExchange = createOnExchange;
                    foreach (KeyValuePair<string, string> creationPair in dialog.CreationPropertiesAsKeyValue)
                    {
                        // The new info gets exactly the dialog's properties; the previous property
                        // set is discarded.
                        this.CreatableInfo.CreationInfo.Properties.Add(creationPair.Key, creationPair.Value);
                    }
                    ((RepositoryConnectionInfo)this.CreatableInfo).ConnectionInfo = dialog.ConnectionInfo;

                    return true;
                }
            }
            catch (Exception ex)
            {
                UIHelper.ShowError(ex.Message);
            }
            finally
            {
                if (null != dialog)
                {
                    // The dialog is disposed on every path: OK, cancel and error.
                    dialog.Dispose();
                }
            }

            return false;
        }

        private void FillCombo()
        {
            // The getter may add the current plugin to the allowed list before it is turned into
            // combo text. Callers set _suspendEvents around this, because SetSelection changes
            // SelectedIndex.
            string[] items = FormAllowedValuesList(this.AllowedECPluginIDs);

            comboBox.Items.Clear();
            comboBox.Items.AddRange(items);
            SetSelection();
        }

        /// <summary>
        /// Set the selection
        /// </summary>
        private void SetSelection()
        {
            // Example: allowed {A, B, C} with current plugin B gives pluginIndex 1 and selects
            // combo item 2. No identifier or no match leaves -1 and selects item 0, the undefined
            // entry. IDs are compared with string ==, which is ordinal and case-sensitive.
            int pluginIndex = -1; // Undefined
            if (null != this.RepositoryConnectionInfo && null != this.RepositoryConnectionInfo.RepositoryIdentifier)
            {
                for (int i = 0; i < this.AllowedECPluginIDs.Count; i++)
                {
                    if (this.AllowedECPluginIDs[i] == this.RepositoryConnectionInfo.RepositoryIdentifier.ECPluginID)
                    {
                        pluginIndex = i;
                        break;
                    }
                }
            }

            comboBox.SelectedIndex = pluginIndex + 1; // The first index is always ECPluginUndefined, however the combobox undefined is -1;
        }

        /// <summary>
        /// Updates the button enable state and 
        /// </summary>
        private void UpdateControlsState()
        {
            if (null == this.RepositoryConnectionInfo)
            {
                // Browse and Policy need a plugin ID to act on, so they are enabled only when one
                // is set; the combo only needs an info object to write into.
                buttonBrowse.Enabled = buttonPolicy.Enabled = comboBox.Enabled = false;
            }
            else
            {
                buttonBrowse.Enabled = buttonPolicy.Enabled = ((null != RepositoryConnectionInfo.RepositoryIdentifier) && !String.IsNullOrEmpty(RepositoryConnectionInfo.RepositoryIdentifier.ECPluginID));
                comboBox.Enabled = true;
            }
        }

        /// <summary>
        /// RaiseUpdated
        /// </summary>
        private void RaiseUpdated()
        {
            // Has no effect when nobody subscribes or while the control refreshes itself.
            if (RepositoryConnectionInfoUpdated != null && !_suspendEvents)
            {
                RepositoryConnectionInfoUpdated(this, EventArgs.Empty);
            }
        }

        private void RaiseECPluginChanged()
        {
            if (ECPluginChanged != null && !_suspendEvents)
            {
                ECPluginChanged(this, EventArgs.Empty);
            }
        }

        private static string[] FormAllowedValuesList(List<string> allowedPluginIDs)
        {
            // Returns one more entry than the list: the localized undefined label at index 0, then
            // each plugin's label in list order. This keeps the i to i + 1 mapping that
            // SetSelection and the combo handler rely on.
            string[] itemsToRemove = new string[allowedPluginIDs.Count + 1]; // First item is the undefined ECPlugin
            itemsToRemove[0] = LocalizedStrings.ECPluginUndefined;
            for (int i = 0; i < allowedPluginIDs.Count; i++)
            {
                ECPluginInfo pi = ExchangeConfiguration.GetConfiguration().ECPluginRegistry[allowedPluginIDs[i]];
                if (null == pi)
                {
                    // A plugin that is not in the configured registry still gets an entry, built
                    // from its bare ID.
                    pi = new ECPluginInfo(allowedPluginIDs[i]);
                }
                try
                {
                    itemsToRemove[i + 1] = pi.Label;
                }
                catch
                {
                    // If reading Label throws, the raw ID is shown instead, so one failing plugin
                    // does not break the whole list.
                    itemsToRemove[i + 1] = pi.ID;
                }
            }
            return itemsToRemove;
        }

        #endregion

        #region Event Handlers

        /// <summary>
        /// Clear the selection after change so that it does not appear to be allowed to be selected.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void listView_SelectedIndexChanged(object sender, EventArgs e)
        {
            if (listView.SelectedItems.Count > 0)
            {
                // Deselecting raises SelectedIndexChanged again, but by then no item is selected,
                // so the handler stops there.
                listView.SelectedItems[0].Selected = false;
            }
        }

        /// <summary>
        /// On a Browse, the selection should be fixed if read only.  No other settings should be 
        /// changed.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void buttonBrowse_Click(object sender, EventArgs e)
        {
            // With Create checked, Browse edits the creation properties instead of opening a
            // connection. A cancelled dialog returns at once, without redrawing the list or
            // raising events.
            if (this.Create) // Create Dialog
            {
                if (false == DefineCreationProperties())
                {
                    return;
                }
            }
            else
            {
                // The held connection is closed first, so the connection from the dialog replaces
                // it instead of a second one being held alongside.
                if (null != _connection)
                {
                    CloseConnection();
                }

                PersistenceServicePolicy repoPolicy;
                PersistenceServicePolicy connPolicy;

                // An unregistered provider is reported, and nothing else changes.
                if (false == RepositoryConnectionServiceFactory.GetService().IsProviderRegistered(RepositoryConnectionInfo.RepositoryIdentifier.ECPluginID))
                {
                    string message = string.Format(CultureInfo.InvariantCulture, LocalizedStrings.PluginNotRegistered, RepositoryConnectionInfo.RepositoryIdentifier.ECPluginID);
                    UIHelper.ShowError(message);
                    return;
                }

                // Whatever the dialog returns becomes the held connection. When it is non-null,
                // the repository and connection policies returned with it are cached, so the
                // Policy button need not fetch them again.
                if (null != (_connection = Utility.OpenWithDialog(this.ECSession, this.RepositoryConnectionInfo, false, out repoPolicy, out connPolicy)))
                {
                    _policies.RepositoryPolicy = repoPolicy;
                    _policies.ConnectionPolicy = connPolicy;
                }
            }

            // Both branches may have changed the info, so both end by redrawing the list and
            // raising RepositoryConnectionInfoUpdated.
            RefreshListView();
            RaiseUpdated();
        }

        /// <summary>
        /// Handler for the policy button 
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void buttonPolicy_Click(object sender, EventArgs e)
        {
            if (null == RepositoryConnectionInfo)
            {
                return;
            }

            // Retrieve the three (3) policies.
            using (new WaitCursor())
            {
                // Only missing policies are fetched. An open _connection is reused for the
                // connection policy; otherwise a temporary connection may be opened and closed.
                _policies.Retrieve(this.ECSession, this.RepositoryConnectionInfo, _connection);
            }

            using (PolicyTableForm form = new PolicyTableForm())
            {
                // The form's layout is restored before it is shown and saved after it closes,
                // keyed by the form's name.
                Settings.Preferences.LoadControlState(form.Name, form, false, true);


                // Fill the table.
                form.Repository = this.ECPluginInfo.Label;
                // Any policy that could not be retrieved is passed to the table as null.
                form.Fill(_policies.ECPluginPolicy, _policies.RepositoryPolicy, _policies.ConnectionPolicy);

                form.ShowDialog(this);
                Settings.Preferences.SaveControlState(form.Name, form, false, true);
            }
        }

        /// <summary>
        /// Handler for the Create filestore check button.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void checkBoxCreate_CheckedChanged(object sender, EventArgs e)
        {
            if (null != this.CreatableInfo)
            {
                // If createOnExchange is selected, then we will not save the connection for future calls.
                if (this.Create)
                {
                    // Checking creates CreationInfo on demand and marks it for creation on
                    // exchange.
                    if (null == this.CreatableInfo.CreationInfo)
                    {
                        this.CreatableInfo.CreationInfo = new RepositoryCreationInfo();
                    }
                    if (null != this.CreatableInfo.CreationInfo)
                    {
                        this.CreatableInfo.CreationInfo.CreateOnExchange = true;
                    }
                }
                else
                {
                    // Unchecking while the info has no ConnectionInfo gives it an empty one. It
                    // also gives it a new identifier that keeps the plugin ID and the plugin's
                    // label, with empty strings for the other arguments.
                    if (null != this.RepositoryConnectionInfo && null == this.RepositoryConnectionInfo.ConnectionInfo)
                    {
                        this.RepositoryConnectionInfo.ConnectionInfo = new ConnectionInfo(0);

                        // Must recreate a new copy.  Settting _repositoryRef.EndpointInfo.FileStoreICL to "" will just use its old value.
                        var repositoryRef = this.RepositoryConnectionInfo.RepositoryIdentifier;
                        this.RepositoryConnectionInfo.RepositoryIdentifier = new RepositoryIdentifier(
                            repositoryRef.ECPluginID, "", this.ECPluginInfo.Label, "", "");
                    }

                    // An existing CreationInfo keeps its properties; only its flag is cleared.
                    if (null != this.CreatableInfo.CreationInfo)
                    {
                        this.CreatableInfo.CreationInfo.CreateOnExchange = false;
                    }
                }

                RefreshListView();
                RaiseUpdated();
            }

        }

        /// <summary>
        /// Handler for when the plugin selection changes
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void comboBox_SelectedIndexChanged(object sender, EventArgs e)
        {
            // Ignored while the control updates itself and while there is no info to write into.
            if (null == this.RepositoryConnectionInfo || _suspendEvents)
            {
                return;
            }

            try
            {
                string provider = string.Empty;
                // Example: with allowed {A, B}, combo item 2 maps to list index 1, which is plugin
                // B. Item 0 leaves provider empty, meaning undefined.
                if (comboBox.SelectedIndex > 0) // Index> 0 means a splugin has been selected
                {
                    provider = this.AllowedECPluginIDs[comboBox.SelectedIndex - 1];
                }
                // Choosing the plugin already in use changes nothing and raises no events.
                if (null == this.ECPluginInfo || this.ECPluginInfo.ID != provider)
                {
                    if (!String.IsNullOrEmpty(provider))
                    {
                        // A new plugin gets a new identifier, and any creation properties set up
                        // for the previous plugin are dropped.
                        this.RepositoryConnectionInfo.RepositoryIdentifier = new RepositoryIdentifier(provider, "", new ECPluginInfo(provider).Label, "", "");
                        if (null != this.CreatableInfo)
                        {
                            this.CreatableInfo.CreationInfo = null;
                        }
                    }
                    else
                    {
                        // Choosing the undefined entry removes the identifier altogether.
                        this.RepositoryConnectionInfo.RepositoryIdentifier = null;
                    }

                    // Connection fields, cached policies and the held connection all belong to the
                    // old plugin, so they are reset before the UI is refreshed.
                    this.RepositoryConnectionInfo.ConnectionInfo = new ConnectionInfo(0);
                    _policies.Clear();
                    if (null != _connection)
                    {
                        CloseConnection();
                    }

                    string label = (null != this.ECPluginInfo ? this.ECPluginInfo.Label : LocalizedStrings.ECPluginUndefined);

                    textBox.Text = label;
                    this.UpdateCreationPanel();
                    RefreshListView();
                    UpdateControlsState();
                    // ECPluginChanged is raised before RepositoryConnectionInfoUpdated, so the
                    // first handler sees the new plugin before the general update arrives.
                    RaiseECPluginChanged();
                    RaiseUpdated();
                }
            }
            catch (Exception)
            {
            }
        }

        #endregion

        #endregion

        #region Component Designer generated code

        protected override void Dispose(bool disposing)
        {
            // A held connection is closed whatever the value of disposing, before the child
            // components are released.
            if (null != _connection)
            {
                CloseConnection();
            }
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Designer-generated layout. listView receives two groups from resources, which
        /// RefreshListView addresses as Groups[0] and Groups[1].
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(RepositoryConnectionInfoControl));
            this.listView = new System.Windows.Forms.ListView();
            this.headerName = new System.Windows.Forms.ColumnHeader();
            this.headerValue = new System.Windows.Forms.ColumnHeader();
            this.imageList = new System.Windows.Forms.ImageList(this.components);
            this.buttonBrowse = new System.Windows.Forms.Button();
            this.comboBox = new System.Windows.Forms.ComboBox();
            this.label = new System.Windows.Forms.Label();
            this.buttonPolicy = new System.Windows.Forms.Button();
            this.textBox = new System.Windows.Forms.TextBox();
            this.panelCreate = new Bentley.UI.Controls.WinForms.BorderedPanel();
            this.checkBoxCreate = new System.Windows.Forms.CheckBox();
            this.panelCreate.SuspendLayout();
            this.SuspendLayout();
            // 
            // listView
            // 
            resources.ApplyResources(this.listView, "listView");
            this.listView.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
            this.headerName,
            this.headerValue});
            this.listView.FullRowSelect = true;
            this.listView.Groups.AddRange(new System.Windows.Forms.ListViewGroup[] {
            ((System.Windows.Forms.ListViewGroup)(resources.GetObject("listView.Groups"))),
            ((System.Windows.Forms.ListViewGroup)(resources.GetObject("listView.Groups1")))});
            this.listView.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable;
            this.listView.HideSelection = false;
            this.listView.MultiSelect = false;
            this.listView.Name = "listView";
            this.listView.ShowItemToolTips = true;
            this.listView.TabStop = false;
            this.listView.UseCompatibleStateImageBehavior = false;
            this.listView.View = System.Windows.Forms.View.Details;
            this.listView.SelectedIndexChanged += new System.EventHandler(this.listView_SelectedIndexChanged);
            // 
            // headerName
            // 
            resources.ApplyResources(this.headerName, "headerName");
            // 
            // headerValue
            // 
            resources.ApplyResources(this.headerValue, "headerValue");
            // 
            // imageList
            // 
            this.imageList.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("imageList.ImageStream")));
            this.imageList.TransparentColor = System.Drawing.Color.Magenta;
            this.imageList.Images.SetKeyName(0, "QueryIcon.png");
            // 
            // buttonBrowse
            // 
            resources.ApplyResources(this.buttonBrowse, "buttonBrowse");
            this.buttonBrowse.Name = "buttonBrowse";
            this.buttonBrowse.Click += new System.EventHandler(this.buttonBrowse_Click);
            // 
            // comboBox
            // 
            resources.ApplyResources(this.comboBox, "comboBox");
            this.comboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.comboBox.Name = "comboBox";
            this.comboBox.SelectedIndexChanged += new System.EventHandler(this.comboBox_SelectedIndexChanged);
            // 
            // label
            // 
            this.label.FlatStyle = System.Windows.Forms.FlatStyle.System;
            resources.ApplyResources(this.label, "label");
            this.label.Name = "label";
            // 
            // buttonPolicy
            // 
            resources.ApplyResources(this.buttonPolicy, "buttonPolicy");
            this.buttonPolicy.Name = "buttonPolicy";
            this.buttonPolicy.Click += new System.EventHandler(this.buttonPolicy_Click);
            // 
            // textBox
            // 
            resources.ApplyResources(this.textBox, "textBox");
            this.textBox.Name = "textBox";
            this.textBox.ReadOnly = true;
            // 
            // panelCreate
            // 
            this.panelCreate.BackColor = System.Drawing.SystemColors.Control;
            this.panelCreate.BorderBottomColor = System.Drawing.Color.FromArgb(127, 157, 185);
            this.panelCreate.BorderBottomWidth = 1;
            this.panelCreate.BorderLeftColor = System.Drawing.Color.FromArgb(127, 157, 185);
            this.panelCreate.BorderLeftWidth = 1;
            this.panelCreate.BorderRightColor = System.Drawing.Color.FromArgb(127, 157, 185);
            this.panelCreate.BorderRightWidth = 1;
            this.panelCreate.BorderTopColor = System.Drawing.Color.FromArgb(127, 157, 185);
            this.panelCreate.BorderTopWidth = 1;
            this.panelCreate.Controls.Add(this.checkBoxCreate);
            resources.ApplyResources(this.panelCreate, "panelCreate");
            this.panelCreate.Name = "panelCreate";
            // 
            // checkBoxCreate
            // 
            resources.ApplyResources(this.checkBoxCreate, "checkBoxCreate");
            this.checkBoxCreate.Name = "checkBoxCreate";
            this.checkBoxCreate.UseVisualStyleBackColor = true;
            this.checkBoxCreate.CheckedChanged += new System.EventHandler(this.checkBoxCreate_CheckedChanged);
            // 
            // RepositoryConnectionInfoControl
            // 
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None;
            this.Controls.Add(this.panelCreate);
            this.Controls.Add(this.buttonBrowse);
            this.Controls.Add(this.comboBox);
            this.Controls.Add(this.label);
            this.Controls.Add(this.buttonPolicy);
            this.Controls.Add(this.listView);
            this.Controls.Add(this.textBox);
            this.Name = "RepositoryConnectionInfoControl";
            resources.ApplyResources(this, "$this");
            this.panelCreate.ResumeLayout(false);
            this.panelCreate.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        #endregion

        #region Member Fields

        private System.ComponentModel.IContainer components;
        /// <summary>
        /// Internal rather than private, so other code in the same assembly can reach the list
        /// view.
        /// </summary>
        internal System.Windows.Forms.ListView listView;
        private System.Windows.Forms.ColumnHeader headerName;
        private System.Windows.Forms.ColumnHeader headerValue;
        private System.Windows.Forms.ImageList imageList;
        private System.Windows.Forms.Button buttonBrowse;
        private System.Windows.Forms.ComboBox comboBox;
        private System.Windows.Forms.Label label;
        private System.Windows.Forms.Button buttonPolicy;
        private System.Windows.Forms.TextBox textBox;
        private Bentley.UI.Controls.WinForms.BorderedPanel panelCreate;
        private System.Windows.Forms.CheckBox checkBoxCreate;

        #endregion

        #region Member Classes

        /// <summary>
        /// Caches the plugin, repository and connection policies. Each Retrieve overload fills only
        /// the entries that are still null, and each level depends on the one before: a repository
        /// policy is fetched only once a plugin policy exists, and a connection policy only once a
        /// repository policy exists.
        /// </summary>
        private class PolicyCache
        {
            #region Private Fields

            private PersistenceServicePolicy ecPluginPolicy;
            private PersistenceServicePolicy repositoryPolicy;
            private PersistenceServicePolicy connectionPolicy;

            #endregion


            #region Public Properties

            public PersistenceServicePolicy ECPluginPolicy
            {
                get { return ecPluginPolicy; }
                set { ecPluginPolicy = value; }
            }

            public PersistenceServicePolicy RepositoryPolicy
            {
                get { return repositoryPolicy; }
                set { repositoryPolicy = value; }
            }

            public PersistenceServicePolicy ConnectionPolicy
            {
                get { return connectionPolicy; }
                set { connectionPolicy = value; }
            }

            #endregion

            #region Public Methods

            public void Clear()
            {
                // Called when the info or plugin changes, so the next Retrieve starts again from
                // the plugin level.
                ECPluginPolicy = null;
                RepositoryPolicy = null;
                ConnectionPolicy = null;
            }

            public void Retrieve(string ecPluginID)
            {
                // An empty ID or an unavailable plugin leaves the policy null. A cached plugin
                // policy is kept as it is, whatever ID is passed.
                ECPluginInfo pi = !String.IsNullOrEmpty(ecPluginID) ? new ECPluginInfo(ecPluginID) : null;
                if (null != pi && pi.IsAvailable)
                {
                    if (null == this.ECPluginPolicy)
                    {
                        this.ECPluginPolicy = sService.GetProviderPolicy(ecPluginID, null);
                    }
                }
            }

            public void Retrieve(RepositoryIdentifier repositoryIdentifier)
            {
                Retrieve(repositoryIdentifier.ECPluginID);
                // The repository policy needs a plugin policy and a non-empty Location. Without
                // them it stays null, and that in turn blocks the connection policy.
                if (null != this.ECPluginPolicy && null == this.RepositoryPolicy &&
                    !String.IsNullOrEmpty(repositoryIdentifier.Location))
                {
                    this.RepositoryPolicy = sService.GetRepositoryPolicy(repositoryIdentifier, null);
                }
            }

            public void Retrieve(ECSession ecSession, RepositoryConnectionInfo connectionInfo, RepositoryConnection repositoryConnection)
            {
                Retrieve(connectionInfo.RepositoryIdentifier);
                // Returns early when no repository policy could be obtained, or when a connection
                // policy is already cached.
                if (null == this.RepositoryPolicy)
                {
                    return;
                }

                if (null != this.ConnectionPolicy)
                {
                    return;
                }

                // If a repository connection is left open, then we're gonna use that for the policy.
                if (null != repositoryConnection)
                {
                    // An open connection supplied by the caller is used directly and is left open.
                    this.ConnectionPolicy = PersistenceServiceFactory.GetService().GetRepositoryConnectionPolicy(repositoryConnection, null);
                    return;
                }
                else if (!String.IsNullOrEmpty(connectionInfo.RepositoryIdentifier.Location) ||
                         null != connectionInfo.ConnectionInfo && connectionInfo.ConnectionInfo.Fields.Length > 0)
                {
                    // The repository and connection information is fine founded on what we have
                    // let's open a temporary repository connection to retrieve the policy.
                    RepositoryConnection tempRepositoryConnection = null;
                    // A temporary connection is opened only when there is a location or at least
                    // one connection field. It is closed in finally, and a failure is only traced,
                    // leaving ConnectionPolicy null.
                    try
                    {
                        tempRepositoryConnection = RepositoryConnectionServiceFactory.GetService().Open(ecSession, connectionInfo.RepositoryIdentifier, connectionInfo.ConnectionInfo, null);
                        this.ConnectionPolicy = PersistenceServiceFactory.GetService().GetRepositoryConnectionPolicy(tempRepositoryConnection, null);
                    }
                    catch (Exception ex)
                    {
                        Trace.WriteLine(ex.Message);
                    }
                    finally
                    {
                        if (null != tempRepositoryConnection)
                        {
                            RepositoryConnectionServiceFactory.GetService().Close(tempRepositoryConnection, null);
                        }
                    }
                }
            }

            #endregion
            /// <summary>
            /// The service reference is taken once, when the cache is constructed; the cache itself
            /// is constructed together with the owning control.
            /// </summary>
            PersistenceService sService = PersistenceServiceFactory.GetService();
        }

        #endregion
    }
}
