using System;
using System.Collections.Generic;
using System.Windows.Forms;

using Bentley.Desktop.Application;
using Bentley.ECObjects;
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
   /// <summary>
   /// A control to let the user select an EC plugin and to create and or associate additional properties
   /// with a connection (e.g. named queries or other configuration properties required by the plugin).
   /// </summary>
   public partial class NewRepositoryControl : UserControl
   {
      /// <summary>
      /// Set by SelectedECPluginID. Once a plugin is chosen it never returns to null, because the
      /// setter ignores null.
      /// </summary>
      string         _ecPluginID;
      ECSession      _ecSession;
      ECPropertyPane _propertyPane;
      int            panelComboHeight;

      /// <summary>
      /// Built lazily from the plugin's connection format. Both fields are cleared when the plugin
      /// changes, so the next access rebuilds them.
      /// </summary>
      IECClass       _connectionInfoClass;
      IECInstance    _connectionInfoInstance;

      /// <summary>
      /// The first creation class and its first property, recorded by UpdateView so
      /// NewRepositoryControl_Load can preselect that property.
      /// </summary>
      string         _creationClassName;
      string         _creationPropertyName;

      /// <summary>
      /// Create a new NewRepositoryControl
      /// </summary>
      public NewRepositoryControl()
      {
         InitializeComponent();

         // Starts with an empty instance list set, which UpdateView replaces once a plugin is
         // selected.
         _propertyPane = new ECPropertyPane(new ECInstanceListSet(), null, null, null, true, true, true, null, 200);
         _propertyPane.Dock = DockStyle.Fill;
         this.panel.Controls.Add(_propertyPane);

         // Captured after InitializeComponent so ShowRepositoryTypeSelectionCombo can restore the
         // row after collapsing it to 0.
         panelComboHeight = panelCombo.Height;
      }

      /// <summary>
      /// Gets or sets the id of the Repository plugin selected by the user.  null if no plugin is selected.
      /// </summary>
      public string SelectedECPluginID
      {
         get
         {
            return _ecPluginID;
         }
         set
         {
            // Null and repeated values are ignored, so the designer's null assignment does nothing
            // and the same plugin is never reloaded. ECSession must already be set, because the
            // lookup below and UpdateView both use it.
            if (null == value || value == _ecPluginID)
               return;

            _ecPluginID = value;

            // Find plugin identifier associated with the repository selected by the user
            ECPluginIdentifier ecPluginInfo = RepositoryConnectionServiceFactory.GetService().GetECPluginIdentifier(ECSession, value);
            if (null == ecPluginInfo)
               throw new Exception(LocalizedStrings.RepositoryIsNotAvailable);

            comboBoxRepositoryType.Items.Add(ecPluginInfo.DisplayLabel);
            comboBoxRepositoryType.SelectedIndex = 0;

            // Cleared before UpdateView so ConnectionInfoInstance is rebuilt from the new plugin's
            // connection format instead of keeping the old fields.
            _connectionInfoClass = null;
            _connectionInfoInstance = null;

            UpdateView();
            _propertyPane.Select();
         }
      }

      /// <summary>
      /// Gets or sets the ECSession associated with the SelectedECPluginIdentifier
      /// </summary>
      public ECSession ECSession
      {
         get { return _ecSession; }
         set { _ecSession = value; }
      }

      /// <summary>
      /// Whether or not to show the ’Select Repository Type’ combo box (the one containing the plugin identifiers registered with e-Exchange.
      /// </summary>
      public bool ShowRepositoryTypeSelectionCombo
      {
         get 
         {
               return panelCombo.Visible;
         }
         set
         {
            if (value != this.ShowRepositoryTypeSelectionCombo) 
            {
                panelCombo.Visible = value;
                // Collapsing the row to 0 height keeps the hidden combo out of GetPreferredSize.
                panelCombo.Height = value ? panelComboHeight : 0;
            }
         }
      }

      /// <summary>
      /// Return false if the ’Select Repository Type’ combo box is disabled.
      /// </summary>
      public bool AllowChangeECPlugin
      {
         get
         {
            return comboBoxRepositoryType.Enabled;
         }
         set
         {
            comboBoxRepositoryType.Enabled = value;
         }
      }

      /// <summary>
      /// Gets the additional creation properties owned by the user in an IECInstance.
      /// </summary>
      public IECInstance CreationProperties
      {
         get
         {
            // This logic assumes that the connection info property grid is the second one added to the instance list.
            // It also assumes that the user did not create any additional groups in the property pane.
            List<IECInstance> ecInstanceList = _propertyPane.InstanceListSet[0];
            // The creation instance is added ahead of the connection info instance. When the
            // plugin returns no creation class, index 0 holds the connection info instance
            // instead.
            return ecInstanceList[0];
         }
      }

      /// <summary>
      /// Gets the key-value pairs of additional properties associated with the repository.
      /// </summary>
      public Dictionary<string, string> CreationPropertiesAsKeyValue
      {
         get
         {
            Dictionary<string, string> list = new Dictionary<string, string>();
            foreach (IECPropertyValue pv in CreationProperties)
            {
               // Null and array values are left out, so a cleared field is absent from the result
               // rather than mapped to an empty string.
               if (!pv.IsNull && !pv.IsArray)
                  list.Add(pv.Property.Name, pv.StringValue);
            }
            return list;
         }
         set
         {
            // Null or empty input changes nothing.
            if (null == value || 0 == value.Count)
               return;

            foreach (KeyValuePair<string, string> kvp in value)
            {
               // Keys with no matching property are skipped.
               IECPropertyValue pv = CreationProperties.FindPropertyValue(kvp.Key, true, false, false);
               if (null != pv)
                  pv.StringValue = kvp.Value;
            }
         }
      }

      /// <summary>
      /// Gets connection info used in the Repository Connection service
      /// </summary>
      public ConnectionInfo ConnectionInfo
      {
         get
         {
            List<ConnectionFieldInfo> connectionInfoFieldList = new List<ConnectionFieldInfo>();
            foreach (IECPropertyValue pv in ConnectionInfoInstance)
            {
               // Null values stay null to match the setter, which maps a null Value back to
               // SetToNull.
               if (pv.IsNull)
                  connectionInfoFieldList.Add(new ConnectionFieldInfo(pv.Property.Name, null));
               else
                  connectionInfoFieldList.Add(new ConnectionFieldInfo(pv.Property.Name, pv.StringValue));
            }

            return new ConnectionInfo() { Fields = connectionInfoFieldList.ToArray() };
         }
         set
         {
            if (null == value || null == value.Fields || 0 == value.Fields.Length)
               return;

            foreach (ConnectionFieldInfo fieldInfo in value.Fields)
            {
               // Fields whose ID is not in the current plugin's format are skipped.
               IECPropertyValue pv = ConnectionInfoInstance.FindPropertyValue(fieldInfo.ID, true, false, false);
               if (null == pv)
                  continue;
               if (null == fieldInfo.Value)
                  pv.SetToNull();
               else
                  pv.StringValue = fieldInfo.Value;
            }
         }
      }

      private void UpdateView()
      {
         // Both the session and the plugin ID are preconditions. SelectedECPluginID stores the ID
         // before calling here.
         if (null == this.ECSession)
            throw new Exception(LocalizedStrings.ECSessionNotDefined);

         if (string.IsNullOrEmpty(this.SelectedECPluginID))
            throw new Exception(LocalizedStrings.ECPluginNotDefined);

         // initialize the property pane with both the creation properties and the connection info properties.
         if (Utility.SupportsCreation(this.SelectedECPluginID))
         {
            // get the create properties associated with the repository.
            ICollection<IECClass> creationProperties = RepositoryConnectionServiceFactory.GetService().GetCreationProperties(ECSession, this.SelectedECPluginID, null);

            // add the creation properties to the ECInstanceList
            ECInstanceList ecInstanceList = new ECInstanceList();
            // Only the first creation class and its first property are recorded, for
            // NewRepositoryControl_Load to preselect.
            if (creationProperties.Count > 0)
            {
               IEnumerator<IECClass> ecClassWalker = creationProperties.GetEnumerator();
               ecClassWalker.MoveNext();
               IECClass ecClass = ecClassWalker.Current;
               _creationClassName = ecClass.Name;
               IEnumerator<IECProperty> ecPropertyWalker = ecClass.GetEnumerator(true);
               ecPropertyWalker.MoveNext();
               IECProperty ecProperty = ecPropertyWalker.Current;
               if (null != ecProperty)
                  _creationPropertyName = ecProperty.Name;
            }
            foreach (IECClass ecClass in creationProperties)
            {
               // change the ECCategory for each property so that all creation properties are grouped together in the property pane.
               foreach (IECProperty ecProperty in ecClass)
               {
                  // Every creation property gets the same category, so the pane groups them apart
                  // from the connection info category set in CreateConnectionInfoClass.
                  ECPropertyPane.SetCategory(ecProperty, 
                     ECPropertyPane.CreateCategory(LocalizedStrings.CreationProperties, LocalizedStrings.CreationProperties, LocalizedStrings.CreationProperties, 1, true));
               }

               IECInstance creationProperty = ecClass.CreateInstance();
               ecInstanceList.Add(creationProperty);

               // Handlers go on the creation instance only, so edits to connection info fields
               // raise no events here.
               creationProperty.ECArrayCountChanged      += new ECArrayCountChangedHandler(OnArrayCountChanged);
               creationProperty.ECPropertyValueChanged   += new ECPropertyValueChangedHandler(OnPropertyValueChanged);

               break;   // only one IECClass should be returned
            }

            // add the connection info instance to the ECInstanceList
            ecInstanceList.Add(ConnectionInfoInstance);

            // create a new ECInstance list set holding the instance list with the creation and connection properties
            ECInstanceListSet propNames = new ECInstanceListSet();
            propNames.Add(ecInstanceList);

            // assign the instance list to the property grid.
            _propertyPane.SetInstanceListSet(propNames);
            _propertyPane.Visible = true;
         }
         else
         {
            // Plugins without creation support show no grid.
            _propertyPane.InstanceListSet.Clear();
            _propertyPane.Visible = false;
         }
      }

      /// <summary>
      /// Raised when the creation properties are updated
      /// </summary>
      public event EventHandler CreationPropertiesUpdated;

      /// <summary>
      /// Gets the preferred size for this usercontrol 
      /// </summary>
      public override System.Drawing.Size GetPreferredSize(System.Drawing.Size proposedSize)
      {
         System.Drawing.Size preferredSize = new System.Drawing.Size();
         // Example: a combo row of 30 and a pane of 400 give 30 + 400 + 20 = 450. A hidden combo
         // adds 0. proposedSize is not used.
         preferredSize.Height = (panelCombo.Height) + _propertyPane.PreferredSize.Height + 20;
         preferredSize.Width = Math.Max(this.AutoScrollMinSize.Width, _propertyPane.PreferredSize.Width);
         return preferredSize;
      }


      /// <summary>
      /// Create the connection info class
      /// </summary>
      private IECClass CreateConnectionInfoClass()
      {
         // query repository connection service for the required fields
         ConnectionFormatInfo connectionFormatInfo = RepositoryConnectionServiceFactory.GetService().GetConnectionFormat(ECSession, this.SelectedECPluginID, true, null);

         // create the connection info class used to create an instance
         ECClass connectionInfoClass = new ECClass("ConnectionInfo");
         foreach (ConnectionFormatFieldInfo fieldInfo in connectionFormatInfo.Fields)
         {
            // Every field is string-typed and named by its field ID, so ConnectionInfo maps
            // property names straight back to field IDs. The display name serves only as the
            // label.
            ECProperty property = new ECProperty(fieldInfo.ID, ECObjects.ECObjects.StringType);
            property.DisplayLabel = fieldInfo.DisplayName;            //Use the display name for the Property Label in the UI - for localization.
            ECPropertyPane.SetCategory( property, ECPropertyPane.CreateCategory(LocalizedStrings.ConnectionInfo, LocalizedStrings.ConnectionInfo, LocalizedStrings.ConnectionInfo, 0, true));
            connectionInfoClass.Add(property);
         }
         return connectionInfoClass;
      }

      private IECClass ConnectionInfoClass
      {
         get
         {
            if (null == _connectionInfoClass)
            {
               _connectionInfoClass = CreateConnectionInfoClass();
            }
            return _connectionInfoClass;
         }
      }

      private IECInstance ConnectionInfoInstance
      {
         get
         {
            if (null == _connectionInfoInstance)
            {
               _connectionInfoInstance = this.ConnectionInfoClass.CreateInstance();
            }
            return _connectionInfoInstance;
         }
      }

      /// <summary>
      /// Look up corresponding ECProperty name between creation properties instance
      /// and connection info instance.
      /// </summary>
      private string LookUpPairedConnectionField(IECProperty property)
      {
         foreach (IECProperty ecProperty in ConnectionInfoClass)
         {
            // Matches on name or display label. The first match in class order wins, and the
            // result is null when nothing matches.
            if (ecProperty.Name == property.Name || ecProperty.DisplayLabel == property.DisplayLabel)
               return ecProperty.Name;
         }
         return null;
      }

      /// <summary>
      /// Raise an event after the creation properties is updated
      /// </summary>
      private void RaiseUpdated()
      {
         if (null != CreationPropertiesUpdated)
            CreationPropertiesUpdated(this, EventArgs.Empty);
      }

      private void OnPropertyValueChanged(object sender, ECPropertyValueChangedEventArgs args)
      {
         // We collect the connection info from either the creation properties or the connection info
         // property pane fields.  We need to synchronize the two hence we find the matching connection
         // field for the updated property and update that field too.
         string matchingName = this.LookUpPairedConnectionField(args.PropertyValue.Property);
         if (null != matchingName)
         {
            IECPropertyValue pv = ConnectionInfoInstance[matchingName];
            // Copies only into empty fields, so a value already in the connection section is kept.
            // Example: setting creation field Server to "a" fills an empty Server connection
            // field, but one already holding "b" keeps "b".
            if (pv.IsNull || string.IsNullOrEmpty(pv.StringValue))   // don't change it if it is already set.
            {
               pv.StringValue = args.PropertyValue.StringValue;
               // Refreshes so the grid shows the copied value.
               _propertyPane.RefreshProperties();
            }
         }

         // Raised for every change, whether or not a paired field was found.
         RaiseUpdated();
      }

      private void OnArrayCountChanged(object sender, ECArrayCountChangedEventArgs args)
      {
         RaiseUpdated();
      }

      private void NewRepositoryControl_Load(object sender, EventArgs e)
      {
         // Set only when UpdateView ran with a creation class before the control loaded.
         if (_creationClassName != null && _creationPropertyName != null)
         {
            _propertyPane.SelectProperty(_creationClassName, _creationPropertyName);
         }
      }
   }
}
