/*
 * Hosts a NewRepositoryControl in a dialog with OK and Cancel buttons, and forwards every public
 * property straight to that control, so the control holds all state. The constructor gives the
 * control its session before any plugin ID, because choosing a plugin makes the control ask the
 * connection service about it through that session. On load, the form resizes itself to fit the
 * control's preferred size, up to a fixed height limit.
 */
using System;
using System.Collections.Generic;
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
   /// <summary>
   /// A modeless dialog to let the user select an EC plugin and to create and or associate additional properties
   /// with a connection (e.g. named queries or other configuration properties required by the plugin).
   /// </summary>
   public partial class NewRepositoryDialog : Form
   {
       /// <summary>
       /// Upper bound in pixels on the form height set by the load handler; the user can still
       /// resize the form beyond it afterwards.
       /// </summary>
       private int iMaxInitilaHeight = 600;
      /// <summary>
      /// Create a new NewRepositoryDialog
      /// </summary>
      public NewRepositoryDialog(ECSession ecSession)
         : this(ecSession, null, true)
      {
      }

      /// <summary>
      /// Create a new NewRepositoryDialog
      /// </summary>
      public NewRepositoryDialog(ECSession ecSession, string ecPluginID, bool allowChangeECPlugin)
      {
         if (null == ecSession)
            throw new ArgumentNullException("ecSession");

         InitializeComponent();
         // Must come before SelectedECPluginID: the control's setter looks the plugin up through
         // this session and throws if the session is missing.
         newRepositoryControl.ECSession = ecSession;      // pass along the ECSession
         // A null or empty ID leaves no plugin selected, so the control builds no property view.
         if (!string.IsNullOrEmpty(ecPluginID))
            this.SelectedECPluginID = ecPluginID;
         newRepositoryControl.ShowRepositoryTypeSelectionCombo = true;

         buttonCancel.Select();
         this.AllowChangeECPlugin = allowChangeECPlugin;
      }

      public string SelectedECPluginID
      {
         get
         {
            return newRepositoryControl.SelectedECPluginID;
         }
         set
         {
            newRepositoryControl.SelectedECPluginID = value;
         }
      }

      public ECSession ECSession
      {
         get { return newRepositoryControl.ECSession; }
      }

      public bool AllowChangeECPlugin
      {
         get
         {
            return newRepositoryControl.AllowChangeECPlugin;
         }
         set
         {
            newRepositoryControl.AllowChangeECPlugin = value;
         }
      }

      public IECInstance CreationProperties
      {
         get
         {
            return newRepositoryControl.CreationProperties;
         }
      }

      public Dictionary<string, string> CreationPropertiesAsKeyValue
      {
         get
         {
            return newRepositoryControl.CreationPropertiesAsKeyValue;
         }
         set
         {
            newRepositoryControl.CreationPropertiesAsKeyValue = value;
         }
      }

      public ConnectionInfo ConnectionInfo
      {
         get
         {
            return newRepositoryControl.ConnectionInfo;
         }
         set
         {
            newRepositoryControl.ConnectionInfo = value;
         }
      }

      private void NewRepositoryDialog_Load(object sender, EventArgs e)
      {
         Size preferredSize = newRepositoryControl.PreferredSize;
         // Width only grows, but height may shrink; for example, preferred 500x400 on a 450x450
         // panel adds 50 to the width and takes 50 from the height.
         int deltaWidth = preferredSize.Width - panelControl.Width;
         int deltaHeight = preferredSize.Height - panelControl.Height;
         if (deltaWidth > 0)
            this.Width += deltaWidth;
         this.Height += deltaHeight;
         // A tall property pane would otherwise push the form past the screen, so the height is
         // capped here.
         if (this.Height > iMaxInitilaHeight)
            this.Height = iMaxInitilaHeight;
      }
   }
}
