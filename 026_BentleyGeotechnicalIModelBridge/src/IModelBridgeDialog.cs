/*
 * A WPF dialog that collects the settings for a bridge run and hands them to the static
 * IModelBridgeNET layer. The constructor signs in and fills the choice lists. Setting
 * CONNECTProjectGuid loads that project's iModels. Choosing a hosted iModel, or opening a local
 * .bim file, connects to it. On OK the coordinate system is applied, then the data file and then
 * the script are generated. The m_isConnectedtoImodel flag is shared by every handler to decide
 * whether OK may be enabled. OnClosed undoes the sign-in made in the constructor.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Microsoft.Win32;
using System.IO;

namespace Bentley.Geotechnical.IModelBridge
{
    /// <summary>
    /// Interaction logic for IModelBridgeDialog.xaml
    /// </summary>
    public partial class IModelBridgeDialog : Window
    {
        /// <summary>
        /// These untranslated values are what GenerateScript passes to the bridge, while the combo
        /// box shows the localized labels. The two lists are matched only by position.
        /// </summary>
        static public string OverwriteOption_Never = "Never";
        static public string OverwriteOption_EmptyFields = "Empty Fields";
        static public string OverwriteOption_NamedFields = "Named Fields";
        static public string OverwriteOption_Records = "Records";
        static public string OverwriteOption_DataSets = "Data Sets";
        static public string LocalImodelFilter = "iModel file (*.bim)|*.bim|All files (*.*)|*.*";

        /// <summary>
        /// Must stay in the same order as the localized array assigned in the constructor, because
        /// OverwriteOption looks up this array by the combo box's SelectedIndex.
        /// </summary>
        static public string[] OverwriteOptions = {OverwriteOption_Never,
                                                   OverwriteOption_EmptyFields,
                                                   OverwriteOption_NamedFields,
                                                   OverwriteOption_Records,
                                                   OverwriteOption_DataSets};

        /// <summary>
        /// Set by a local or hosted connection attempt. The OK button is only re-enabled by the
        /// coordinate system handlers while this is true.
        /// </summary>
        private bool m_isConnectedtoImodel;
        /// <summary>
        /// Only when true does the CONNECTProjectGuid setter query the iModel list and the project
        /// name.
        /// </summary>
        private bool m_isSignedIn;
        private string m_CONNECTProjectGuid;
        private string m_coordinateSystem;
        /// <summary>
        /// Filled once in the constructor and never narrowed. CoordinateSystemComboBox_KeyUp
        /// replaces the combo box's ItemsSource with filtered subsets, so this field keeps the full
        /// list for filtering and case matching.
        /// </summary>
        private List<string> m_allCoordinateSystems;

        public IModelBridgeDialog()
        {
            InitializeComponent();

            DataContext = this;
            m_isConnectedtoImodel = false;
            // Paired with IModelBridgeNET.UnInitialize in OnClosed. The hosted iModel picker stays
            // disabled when sign-in fails, leaving only the local file route.
            m_isSignedIn = IModelBridgeNET.Initialize();
            if (m_isSignedIn)
                iModelComboBox.IsEnabled = true;

            // Each ManagedIModel item is shown by its iModelName property.
            iModelComboBox.DisplayMemberPath = "iModelName";

            overwriteOptionComboBox.ItemsSource = new string[] {LocalizableStrings.OverwriteOption_Never,
                                                                LocalizableStrings.OverwriteOption_EmptyFields,
                                                                LocalizableStrings.OverwriteOption_NamedFields,
                                                                LocalizableStrings.OverwriteOption_Records,
                                                                LocalizableStrings.OverwriteOption_DataSets};
            // Index 2 is the third entry, so the default maps to OverwriteOption_NamedFields
            // ("Named Fields").
            overwriteOptionComboBox.SelectedIndex = 2;

            m_allCoordinateSystems = IModelBridgeNET.GetListOfCoordSystems();
            coordinateSystemComboBox.ItemsSource = m_allCoordinateSystems;
        }

        protected override void OnClosed(EventArgs e)
        {
            IModelBridgeNET.UnInitialize();
            base.OnClosed(e);
        }

        private string OverwriteOption
        {
            // Maps the visible localized choice back to its English value by position. For
            // example, SelectedIndex 3 gives "Records".
            get { return OverwriteOptions[overwriteOptionComboBox.SelectedIndex]; }
        }

        public ValidProjectType ProjectType { get; set; }
        public string ProjectFile { get; set; }

        /// <summary>
        /// The setter has side effects, so assigning it after construction is what populates the
        /// iModel picker and the project name text. When the list is empty or an error string comes
        /// back, the list is still assigned and the error text is shown in a message box.
        /// </summary>
        public string CONNECTProjectGuid {
            get
            {
                return m_CONNECTProjectGuid;
            }
            set
            {
                m_CONNECTProjectGuid = value;
                if (m_isSignedIn)
                {
                    string errorMsg = "";
                    List<ManagedIModel> imodelList = IModelBridgeNET.GetIModels(m_CONNECTProjectGuid, ref errorMsg);
                    if (0 == imodelList.Count || !string.IsNullOrEmpty(errorMsg))
                    {
                        iModelComboBox.ItemsSource = imodelList;
                        MessageBoxResult result = System.Windows.MessageBox.Show(errorMsg, "Error",
                                                                         MessageBoxButton.OK, MessageBoxImage.Error);
                    }
                    else
                        iModelComboBox.ItemsSource = imodelList;
                    connectProjectNameTextBlock.Text = IModelBridgeNET.GetProjectNameFromGuid(m_CONNECTProjectGuid);
                }
            }
        }

        public string ProjectID { get; set; }
        public string DataFilename { get; set; }
        public string DialogCaption { get; set; }

        /// <summary>
        /// Empty or unknown names are ignored, and the previous value is kept. A match is found
        /// without regard to case and stored in the list's own casing. For example, "utm83-10"
        /// becomes "UTM83-10" if the list holds that entry. Until a valid value is set, the getter
        /// returns null, which lets IModelComboBox_SelectionChanged take the system from the iModel
        /// instead.
        /// </summary>
        public string CoordinateSystem
        {
            get
            {
                return m_coordinateSystem;
            }
            set
            {
                if (0 != value.Length && IModelBridgeNET.GetListOfCoordSystems().Contains(value, StringComparer.OrdinalIgnoreCase))
                {
                    m_coordinateSystem = GetCaseSenstiveCoordSystem(value);
                    coordinateSystemComboBox.SelectedItem = m_coordinateSystem;
                }          
            }

        }

        public string Script { get; set; }

        private bool GenerateScript(string fileName)
        {
            // A GPJ project produces an Access script with no ProjectID, and an SQL project
            // produces a script that includes ProjectID. Any other project type returns false,
            // which okButton_Click reports as a script failure.
            if (ProjectType == ValidProjectType.GPJ)
                return IModelBridgeNET.GenerateScriptAccess(fileName, ProjectFile,
                    DataFilename, OverwriteOption);
            else if (ProjectType == ValidProjectType.SQL)
                return IModelBridgeNET.GenerateScriptSQL(fileName, ProjectFile,
                    ProjectID, DataFilename, OverwriteOption);

            return false;
        }
        private bool GenerateCsvFile(string fileName)
        {
            return IModelBridgeNET.GenerateCsvFile(fileName);
        }
        private void cancelButton_Click(object sender, RoutedEventArgs e)
        {
            DialogResult = false;
            this.Close();
        }
        /// <summary>
        /// Opens a local .bim file instead of a hosted iModel. Any current connection is dropped
        /// first. If that disconnect fails, DialogResult is set to false, which ends a dialog shown
        /// with ShowDialog.
        /// </summary>
        private void iModelSelectButton_Click(object sender, RoutedEventArgs e)
        {
            OpenFileDialog dialog = new Microsoft.Win32.OpenFileDialog();
            dialog.Filter = LocalImodelFilter;
            dialog.Title = LocalizableStrings.OpenLocaliModel;
            if (dialog.ShowDialog() == true)
            {
                if (m_isConnectedtoImodel)
                {
                    if (false == IModelBridgeNET.DisconnectFromIModel())
                    {
                        DialogResult = false;
                        return;
                    }
                    
                }

                string errorMsg = "";
                m_isConnectedtoImodel = IModelBridgeNET.ConnectToLocalIModel(dialog.FileName, ref errorMsg);
                if (m_isConnectedtoImodel)
                {
                    // Locks the hosted picker so its SelectionChanged handler cannot replace the
                    // local connection. The file name stands in for the project name.
                    iModelComboBox.IsEnabled = false;
                    string localImodelName = System.IO.Path.GetFileName(dialog.FileName);
                    connectProjectNameTextBlock.Text = localImodelName;
                    okButton.IsEnabled = true;
                }
                else
                {
                    okButton.IsEnabled = false;
                    System.Windows.MessageBox.Show(errorMsg, LocalizableStrings.Error_Title,
                                                   MessageBoxButton.OK, MessageBoxImage.Error);
                }
            }
        }
        /// <summary>
        /// Steps run in a fixed order: sync the typed text to a selection, apply the coordinate
        /// system, write the data file, then write the script. The script is attempted only after
        /// the data file succeeds. Each failure sets DialogResult to false, and the window closes
        /// explicitly only on full success.
        /// </summary>
        private void okButton_Click(object sender, RoutedEventArgs e)
        {
            
            if (null != coordinateSystemComboBox.Text)  // CoordinateSystemComboBox_SelectionChanged doesn't always change before OkButton_Click, if so set selected item to text
            {
                // Items.Contains compares exactly, so typed text in a different case from the list
                // entry is not turned into a selection here.
                if (coordinateSystemComboBox.Items.Contains(coordinateSystemComboBox.Text))
                    coordinateSystemComboBox.SelectedItem = coordinateSystemComboBox.Text;
            }

            // With nothing selected, no coordinate system is sent, and generation goes ahead with
            // whatever the bridge already holds.
            if (!(null == coordinateSystemComboBox.SelectedItem))
            {
                string currentSelectedCoordinateSystem = coordinateSystemComboBox.SelectedItem as string;
                if (!IModelBridgeNET.SetCoordSystem(currentSelectedCoordinateSystem))
                {
                    MessageBoxResult csMsgResult = System.Windows.MessageBox.Show("The coordinate system is invalid", "Error",
                                                                         MessageBoxButton.OK, MessageBoxImage.Error);
                    DialogResult = false;
                    return;
                }
            }
                

            if (!GenerateCsvFile(DataFilename))
            {
                MessageBoxResult result = System.Windows.MessageBox.Show("Failed to generate data file", "Error",
                                                                         MessageBoxButton.OK, MessageBoxImage.Error);
                DialogResult = false;
            }
            else if (!GenerateScript(Script))
            {
                MessageBoxResult result = System.Windows.MessageBox.Show("Failed to generate script", "Error",
                                                                        MessageBoxButton.OK, MessageBoxImage.Error);
                DialogResult = false;
            }
            else
            {
                DialogResult = true;
                Close();
            }
        }
        /// <summary>
        /// Connects to the chosen hosted iModel. If no coordinate system was preset through the
        /// property, the iModel's own system is adopted and the combo box is locked. An empty
        /// result leaves it editable. A "PromptUpgrade" error offers an upgrade; any other error is
        /// just shown.
        /// </summary>
        private void IModelComboBox_SelectionChanged(object sender, System.Windows.Controls.SelectionChangedEventArgs e)
        {
            string errorMsg = "";
            ManagedIModel selectedIModel = iModelComboBox.SelectedItem as ManagedIModel;
            m_isConnectedtoImodel = IModelBridgeNET.ConnectToIModel(CONNECTProjectGuid, selectedIModel.Id, ref errorMsg);
            okButton.IsEnabled = m_isConnectedtoImodel;

            if (m_isConnectedtoImodel)
            {
                if (string.IsNullOrEmpty(this.CoordinateSystem) || string.IsNullOrWhiteSpace(this.CoordinateSystem))
                {
                    string coordSystemFromMapiModel = IModelBridgeNET.GetCoordSystem();
                    if (0 != coordSystemFromMapiModel.Length)
                    {
                        // Locking the box keeps the user from choosing a system that conflicts
                        // with the one already stored in the iModel.
                        coordinateSystemComboBox.SelectedItem = GetCaseSenstiveCoordSystem(coordSystemFromMapiModel);
                        coordinateSystemComboBox.IsEnabled = false;
                    }
                    else
                    {
                        coordinateSystemComboBox.IsEnabled = true;
                    }           
                }
                    
            }
            else
            {
                if (errorMsg.Equals("PromptUpgrade"))
                {
                    MessageBoxResult iModelUpgradePromptResult = System.Windows.MessageBox.Show(LocalizableStrings.IModel_Upgrade_Prompt, 
                        LocalizableStrings.IModel_Upgrade_Title,
                        MessageBoxButton.YesNo, MessageBoxImage.Warning);
                    if (iModelUpgradePromptResult == MessageBoxResult.Yes)
                    {
                        string upgradeErrorMessage = null;
                        // Connects and upgrades in one call. Only the connection flag and the OK
                        // button follow the result. The coordinate system is not read back on this
                        // path.
                        bool upgradeSucceeded = IModelBridgeNET.ConnectAndUpgradeIModel(ref upgradeErrorMessage, CONNECTProjectGuid, selectedIModel.Id);
                        m_isConnectedtoImodel = upgradeSucceeded;
                        okButton.IsEnabled = upgradeSucceeded;
                        if (!upgradeSucceeded)
                        {
                            System.Windows.MessageBox.Show(upgradeErrorMessage, LocalizableStrings.Error_Title, MessageBoxButton.OK, MessageBoxImage.Error);
                        }
                    }
                }
                else
                {
                    MessageBoxResult result = System.Windows.MessageBox.Show(errorMsg, LocalizableStrings.Error_Title,
                                                             MessageBoxButton.OK, MessageBoxImage.Error);
                }

                
            }

        }
        /// <summary>
        /// Filters as the user types. For example, "utm" narrows the list to entries starting with
        /// "UTM" or "utm". OK is disabled unless the text exactly matches an entry, ignoring case,
        /// or is empty. Even then, OK is only re-enabled while an iModel is connected.
        /// </summary>
        private void CoordinateSystemComboBox_KeyUp(object sender, KeyEventArgs e)
        {
            string enteredText = this.coordinateSystemComboBox.Text;
            List<string> filteredCoordinateSystems = m_allCoordinateSystems.Where(
                    x => x.StartsWith(enteredText, StringComparison.OrdinalIgnoreCase)).ToList();
            this.coordinateSystemComboBox.ItemsSource = filteredCoordinateSystems;

            if (filteredCoordinateSystems.Contains(enteredText, StringComparer.OrdinalIgnoreCase) || 0 == enteredText.Length)
            {
                if (m_isConnectedtoImodel)
                    okButton.IsEnabled = true;
            }
            else
                okButton.IsEnabled = false;
        }

        private void CoordinateSystemComboBox_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // A null or non-string selection is not in the list, so it disables OK.
            if (m_allCoordinateSystems.Contains(coordinateSystemComboBox.SelectedItem as string, StringComparer.OrdinalIgnoreCase))
            {
                if (m_isConnectedtoImodel)
                    okButton.IsEnabled = true;
            }
            else
                okButton.IsEnabled = false;
        }
        /// <summary>
        /// Returns the list's spelling of a name matched without regard to case, or "" when nothing
        /// matches.
        /// </summary>
        private string GetCaseSenstiveCoordSystem(string insensitiveCoordSystem)
        {
            foreach (string caseSensitiveCoordSystem in m_allCoordinateSystems)
            {
                if (string.Equals(insensitiveCoordSystem, caseSensitiveCoordSystem, StringComparison.OrdinalIgnoreCase))
                    return caseSensitiveCoordSystem;
            }
            return "";
        }
    }
}
