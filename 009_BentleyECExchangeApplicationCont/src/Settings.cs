/*
 * Saves and restores ListView column widths for named windows in a per-user XML config file under
 * the local application data folder. Widths are stored as a string array attribute "ColumnWidth"
 * at a path built from BASE_PATH, the window name and the list view's Name, so a save and a later
 * load only match when both use the same window name and control name. The Preferences property
 * reopens the config file on each access.
 */
using System;
using System.Windows.Forms;
using Bentley.ECExchangeApplication.Utilities;
using System.Globalization;

namespace Bentley.ECExchangeApplication.Controls
    {
    internal class Settings
        {
        /// <summary>
        /// For example, window "Main" and list view "lvItems" give the key
        /// "//appSettingsEx/WindowLayouts/Main/lvItems".
        /// </summary>
        private const string   BASE_PATH = "//appSettingsEx/WindowLayouts/";

        /// <summary>
        /// Private so the class is used only through its static members.
        /// </summary>
        private Settings()
            {
            } // Settings

        public static Preferences Preferences
            {
            get
                {
                String userConfig = Application.LocalUserAppDataPath + "\\ExchangeControls.cfg";

                return Preferences.GetXmlConfig (userConfig);
                }
            } // Preferences

        public static void SaveListViewColumnsWidths (string windowName, ListView listView)
            {
            String[] columnWidths = new String[listView.Columns.Count];

            for (int ii = 0;ii < columnWidths.Length; ii++)
                {
                // Invariant culture keeps the stored digits parseable under any user locale.
                columnWidths[ii] = listView.Columns[ii].Width.ToString(CultureInfo.InvariantCulture);
                }

            Preferences.SetStringArrayAttribute (BASE_PATH + windowName + "/" + listView.Name,
                                                 "ColumnWidth",
                                                 columnWidths);
            } // SaveListViewColumnsWidths

        public static void LoadListViewColumnsWidths (string windowName, ListView listView)
            {
            String[] columnWidths = Preferences.GetStringArrayAttribute (BASE_PATH + windowName + "/" + listView.Name,
                                                                         "ColumnWidth");

            // Null means nothing was saved, so the current widths stay as they are.
            if (null != columnWidths)
                {
                // Stops at the shorter count: with 5 saved widths and 3 columns, only the first 3
                // are applied.
                for (int ii = 0; ii < columnWidths.Length && ii < listView.Columns.Count; ii++)
                    {
                    int width = 0;

                    try
                        {
                        width = Int32.Parse(columnWidths[ii], CultureInfo.InvariantCulture);
                        }
                    catch {}

                    // An entry that fails to parse stays 0 and is skipped, as is any non-positive
                    // value, so that column keeps its current width.
                    if (0 < width)
                        {
                        listView.Columns[ii].Width = width;
                        }
                    }
                }
            } // LoadListViewColumnsWidths
        } // Settings
    }
