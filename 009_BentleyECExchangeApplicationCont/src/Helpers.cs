using System;
using System.Drawing;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using Bentley.EC.Controls;
using Bentley.EC.Persistence;
using Bentley.ECExchange.Configuration;
using Bentley.ECSystem.Configuration;
using Bentley.ECSystem.Repository;
using Bentley.UI.Forms;
using Bentley.ECExchange;
using Bentley.ECSystem.Session;
using Bentley.ECSystem;

namespace Bentley.ECExchangeApplication.Controls
    {
    internal abstract class Utility
        {
        /// <summary>
        /// App key to read from config file to check whether we need to use multithreading to improve preformance
        /// </summary>
        private const string cMultiThreadAppKey = "ECExchangeControlsMultithreading";
        private static bool _multiThreaded = true;
        private static bool _multiThreadedProcessed = false;

        /// <summary>
        /// Gets the <see cref="ECPluginInfo"/> associated with given <see cref="RepositoryConnectionInfo"/>
        /// </summary>
        /// <param name="connectionInfo">ConnectionInfo to be accessed</param>
        /// <returns>Associated <see cref="ECPluginInfo"/></returns>
        public static ECPluginInfo GetECPluginInfo (RepositoryConnectionInfo connectionInfo)
            {
            if (connectionInfo == null || connectionInfo.RepositoryIdentifier == null)
                return null;

            // Unregistered plugin IDs still produce an ECPluginInfo built from the ID, so callers
            // get null only when no identifier is set.
            ECPluginInfo ecPluginInfo = ExchangeConfiguration.GetConfiguration ().ECPluginRegistry[connectionInfo.RepositoryIdentifier.ECPluginID];
            if (ecPluginInfo == null)
                ecPluginInfo = new ECPluginInfo (connectionInfo.RepositoryIdentifier.ECPluginID);

            return ecPluginInfo;
            }

        /// <summary>
        /// Gets the label of ECPlugin, if ECPlugin is not registered returns ID of plugin
        /// </summary>
        /// <param name="connectionInfo">Connection info to access ECPlugin id from</param>
        /// <returns>Label of ECPlugin</returns>
        public static string GetECPluginLabel (RepositoryConnectionInfo connectionInfo)
            {
            ECPluginInfo info = GetECPluginInfo (connectionInfo);
            if (info == null)
                return LocalizedStrings.ECPluginUndefined;
            return info.Label;
            }


        /// <summary>
        /// Checks if model based on given provider can be created through new link wizard
        /// </summary>
        /// <param name="ecPluginID"></param>
        /// <returns></returns>
        public static bool SupportsCreation (string ecPluginID)
            {
            // Asks only for the Creatable assertion.
            RepositoryConnectionServicePolicy policy = RepositoryConnectionServiceFactory.GetService ().GetProviderPolicy (ecPluginID, null, RepositoryConnectionServicePolicy.PolicyAssertionNames.Creatable);

            return policy.Creatable.Supported;
            }

        /// <summary>
        /// Opens the rep connection using dialog box
        /// </summary>
        /// <param name="session">Session to which we need to connect</param>
        /// <param name="rcInfo">Repository connection info to get connection info from</param>
        /// <param name="attemptOpenBeforeDialog">Flag indicates if we need to attempt to open dialog at first or immediately show dialog to provide connection info</param>
        /// <param name="repositoryPolicy">PersistenceServicePolicyRepository data to be returned</param>
        /// <param name="connectionPolicy">PersistenceServicePolicy data to be returned</param>
        /// <returns>Opened RepositoryConnnection object</returns>
        public static RepositoryConnection OpenWithDialog (ECSession session, RepositoryConnectionInfo rcInfo, bool attemptOpenBeforeDialog, out PersistenceServicePolicy repositoryPolicy, out PersistenceServicePolicy connectionPolicy)
            {
            repositoryPolicy = null;
            connectionPolicy = null;

            // Without a plugin ID no dialog can be built, so the user is warned and both policies
            // stay null.
            if (rcInfo.RepositoryIdentifier == null || string.IsNullOrEmpty (rcInfo.RepositoryIdentifier.ECPluginID))
                {
                UIHelper.ShowWarning (LocalizedStrings.RepositoryIsNotSet);
                return null;
                }

            // build repository open dialog with default info
            OpenRepositoryControl dialog = new OpenRepositoryControl ();
            dialog.Session = session;

            // open no more then once
            RepositoryConnection connection;
            try
                {
                // The final argument limits the dialog's own error messages to access-denied
                // errors.
                connection = dialog.Open (rcInfo.RepositoryIdentifier.ECPluginID, false, rcInfo.RepositoryIdentifier.Location, rcInfo.ConnectionInfo, attemptOpenBeforeDialog, true /*show only access denied erros*/);
                if (connection != null)
                    {
                    PersistenceService ss = PersistenceServiceFactory.GetService ();
                    connectionPolicy = ss.GetRepositoryConnectionPolicy (connection, null);
                    repositoryPolicy = ss.GetRepositoryPolicy (connection.RepositoryIdentifier, null);

                    // The definition's connection info is overwritten with what the user actually
                    // opened, so edits made in the dialog persist.
                    rcInfo.ConnectionInfo = connection.ConnectionInfo;
                    rcInfo.RepositoryIdentifier = connection.RepositoryIdentifier;
                    return connection;
                    }
                return null;
                }
            catch
                {
                // Any failure while opening or fetching policies yields null; policies set before
                // the failure are kept in the out parameters.
                return null;
                }
            finally
                {
                // The dialog is disposed on every path, including success.
                dialog.Dispose ();
                }
            }

        /// <summary>
        /// Read from application configuration once and cached. A missing or unparsable value keeps
        /// the default of true.
        /// </summary>
        public static bool UseThreading
            {
            get
                {
                if (_multiThreadedProcessed)
                    return _multiThreaded;

                string value = ConfigurationRoot.GetAppSetting (cMultiThreadAppKey);
                bool multithread;
                if (!string.IsNullOrEmpty (value) && bool.TryParse (value, out multithread))
                    _multiThreaded = multithread;

                // Marked processed even when the setting is absent, so the configuration is not
                // read again.
                _multiThreadedProcessed = true;

                return _multiThreaded;
                }
            }
        }

    internal abstract class UIHelper
        {
        private const uint SHGFI_ICON = 0x100;
        private const uint SHGFI_LARGEICON = 0x0;

        [DllImport ("shell32.dll", EntryPoint = "SHGetFileInfo")]
        private static extern IntPtr SHGetFileInfo (string pszPath, uint dwFileAttributes, ref SHFILEINFO psfi, uint cbSizeFileInfo,
                                                    uint uFlags);

        [DllImport ("user32.dll", EntryPoint = "DestroyIcon")]
        private static extern bool DestroyIcon (IntPtr hIcon);

        #region ... Images ...

        /// <summary>
        /// Loads images stored in SessionIcons.bmp
        /// </summary>
        /// <param name="imageList">Image list to load into</param>
        /// <param name="resourceIdentifier">Identifier</param>
        public static void LoadImages (ImageList imageList, string resourceIdentifier)
            {
            Assembly assembly = Assembly.GetExecutingAssembly ();

            try
                {
                Bitmap bitmap = new Bitmap (assembly.GetManifestResourceStream (resourceIdentifier), false);
                // The top-left pixel's colour is treated as transparent for the whole strip.
                bitmap.MakeTransparent (bitmap.GetPixel (0, 0));
                // AddStrip splits the bitmap into images of the list's ImageSize, so the bitmap
                // width must be a multiple of that width.
                imageList.Images.AddStrip (bitmap);
                }
            catch (Exception e)
                {
                // Load failures are only traced, leaving the image list unchanged.
                System.Diagnostics.Trace.WriteLine (e.Message);
                System.Diagnostics.Trace.WriteLine (e.StackTrace);
                }
            }

        /// <summary>
        /// Loads images stored in SessionIcons.bmp
        /// </summary>
        /// <param name="resourceIdentifier">Image identifier</param>
        public static Bitmap LoadImage (string resourceIdentifier)
            {
            Assembly assembly = Assembly.GetExecutingAssembly ();
            Bitmap image = new Bitmap (assembly.GetManifestResourceStream (resourceIdentifier));
            image.MakeTransparent (image.GetPixel (0, 0));
            return image;
            }
        #endregion ... Images ...

        #region ... Message boxes ...
        /// <summary>
        /// Displays error message with OK button
        /// </summary>
        /// <param name="message">Message to be displayed</param>
        public static void ShowError (string message)
            {
            MessageBox.Show (message, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error);
            }

        /// <summary>
        /// Displays question with Yes/No buttons
        /// </summary>
        /// <param name="message">Message to be displayed</param>
        /// <returns>Yes/No</returns>
        public static DialogResult ShowQuestion (string message)
            {
            return ShowQuestion (message, MessageBoxButtons.YesNo);
            }

        /// <summary>
        /// Displays question with Yes/No buttons
        /// </summary>
        /// <param name="message">Message to be displayed</param>
        /// <param name="buttons">Which buttons need to be displayed</param>
        /// <returns>Yes/No</returns>
        public static DialogResult ShowQuestion (string message, MessageBoxButtons buttons)
            {
            return MessageBox.Show (null, message, Application.ProductName,
                                    buttons, MessageBoxIcon.Question);
            }

        /// <summary>
        /// Displays info with OK button
        /// </summary>
        /// <param name="message">Message to be displayed</param>
        public static void ShowInfo (string message)
            {
            MessageBox.Show (message, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Information);
            }

        /// <summary>
        /// Displays warning message with OK button
        /// </summary>
        /// <param name="message">Message to be displayed</param>
        public static void ShowWarning (string message)
            {
            MessageBox.Show (message, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
        #endregion ... Message boxes ...

        public static Icon GetFileIcon (string fileName)
            {
            try
                {
                SHFILEINFO sfi;
                sfi = new SHFILEINFO ();
                // Asks only for the icon handle; if the call fails the handle stays zero.
                SHGetFileInfo (fileName, 0,
                               ref sfi, (uint) Marshal.SizeOf (sfi), SHGFI_ICON);

                // The icon is a copy of the native handle, which is then destroyed; any exception yields null.
                Icon icon = (Icon) Icon.FromHandle (sfi.hIcon).Clone ();
                DestroyIcon (sfi.hIcon);
                return icon;
                }
            catch (Exception)
                {
                }
            return null;
            }
        }
    }
