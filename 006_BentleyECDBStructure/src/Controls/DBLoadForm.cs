/*
 * Shows a small modal progress window while a DBSchemaProvider loads a database's schema on a
 * worker thread. LoadDatabase sets up the provider, wires its progress events, creates the thread
 * and then blocks in ShowDialog. The form's Load handler starts the thread with the target
 * Database. Each provider event arrives on the worker thread and is marshalled to the UI thread
 * with Invoke, where UpdateControls changes the labels and the progress bar. The end event closes
 * the form, while the failure event first stores the exception, which LoadDatabase rethrows on the
 * caller's thread once the dialog has returned.
 */
using System;
using System.Drawing;
using System.Collections;
using System.ComponentModel;
using System.Windows.Forms;
using System.Threading;
using System.Collections.Generic;

using Bentley.DBStructure.Properties;
using Bentley.Exceptions;

namespace Bentley.EC.DBStructure.Controls
{
    /// <summary>
    /// Form which is displayed while loading the schema.
    /// </summary>
    [CLSCompliant(false)]
    public class DBLoadForm : System.Windows.Forms.Form
    {
        #region Delegates

        /// <summary>
        /// Signature for Invoke calls into UpdateControls; count and move are objects so that null
        /// can mean leave the progress bar alone.
        /// </summary>
        delegate void UpdateControlsDelegate(string curText, string nowText, object count, object move);

        delegate void CloseDelegate();

        delegate void CloseOnErrorDelegate(Exception ex);

        #endregion

        #region Fields

        private DBSchemaProvider dbsProvider;

        private System.Windows.Forms.ProgressBar progressBar;

        private System.Windows.Forms.Label currentTableLabel;

        private System.Windows.Forms.Label nowLabel;

        private Database m_database;

        /// <summary>
        /// The thread in whom the fetching is done.
        /// </summary>
        private Thread m_thread;

        /// <summary>
        /// Written by CloseMeOnError on the UI thread before the form closes and read by
        /// LoadDatabase after ShowDialog returns; null means the load ended without failure.
        /// </summary>
        private Exception m_occuredException;

        private System.ComponentModel.IContainer components;

        #endregion

        #region Construction

        /// <summary>
        /// Constructs a new instance of the <see cref="DBLoadForm"/> class.
        /// </summary>
        public DBLoadForm()
        {
            // Besides building the controls, this hooks DBLoadForm_Load to Load, and that handler
            // is what starts the worker thread.
            InitializeComponent();
        }

        #endregion

        #region Operations

        /// <summary>
        /// Loads the database.
        /// </summary>
        /// <param name="db">The database to load.</param>
        /// <param name="connectionString">The connection string. To be passed to the data provider.
        /// Determines what database to browse.</param>
        public void LoadDatabase(Database db, string connectionString)
        {
            // Loads with a null table filter and with indexes and foreign keys requested.
            LoadDatabase(db, connectionString, null, true);
        }

        /// <summary>
        /// Loads the database.
        /// </summary>
        /// <param name="db">The database to load.</param>
        /// <param name="connectionString">The connection string. To be passed to the data provider.
        /// Determines what database to browse.</param>
        /// <param name="tablesFilter">The tables names to load. 
        /// <see cref="DBSchemaProvider.TablesFilter"/> for more information.</param>
        /// <param name="fillTableConstraints"> Indicates whether to load indexes and foreign keys.
        /// <see cref="DBSchemaProvider.FillTableConstraints"/> for more information.</param>
        public void LoadDatabase(Database db, string connectionString, IList<string> tablesFilter, bool fillTableConstraints)
        {
            this.dbsProvider = new DBSchemaProvider(connectionString);
            this.dbsProvider.TablesFilter = tablesFilter;
            this.dbsProvider.FillTableConstraints = fillTableConstraints;
            this.m_database = db;

            // Every handler below runs on the worker thread and goes through Invoke, so each event
            // waits until the UI thread has applied its update. Table names and foreign key names
            // share OnGotName.
            this.dbsProvider.OnStartedConnecting += new EventHandler(OnStartedConnecting);
            this.dbsProvider.OnFetchingTablesInformation += new EventHandler(OnFetchingTablesInformation);
            this.dbsProvider.OnGotTablesCount += new DBSchemaProvider.ItemCountEvent(OnGotTablesCount);
            this.dbsProvider.OnGotTable += new DBSchemaProvider.ItemNameEvent(OnGotName);
            this.dbsProvider.OnItemFetched += new EventHandler(OnItemFetched);
            this.dbsProvider.OnFetchingForeignKeysInformation += new EventHandler(OnFetchingFKsInfo);
            this.dbsProvider.OnGotForeignKeysCount += new DBSchemaProvider.ItemCountEvent(OnGotFKsCount);
            this.dbsProvider.OnGotForeignKey += new DBSchemaProvider.ItemNameEvent(OnGotName);
            this.dbsProvider.OnLoadingEnd += new EventHandler(OnLoadingEnd);
            this.dbsProvider.OnLoadingFailed += new DBSchemaProvider.LoadingFailedEvent(OnLoadingFailed);

            // The thread is only created here; it is started from the Load handler, once
            // ShowDialog has created the window that Invoke needs.
            this.m_thread = new Thread(new ParameterizedThreadStart(dbsProvider.LoadDatabase));

            this.CenterToScreen();
            // Blocks until CloseMe or CloseMeOnError closes the form.
            this.ShowDialog();

            if (m_occuredException != null)
            {
                // A load failure therefore surfaces as an exception from this method on the
                // calling thread, not inside the worker.
                throw m_occuredException;
            }
        }

        private void CloseMe()
        {
            dbsProvider.Close();
            Close();
        }

        private void CloseMeOnError(Exception ex)
        {
            if (m_thread != null)
            {
                m_thread.Abort();
            }

            // Stored before closing, so the value is already set when ShowDialog returns in
            // LoadDatabase.
            m_occuredException = ex;

            CloseMe();
        }

        private void UpdateControls(string curText, string nowText, object count, object move)
        {
            // A null text leaves a label unchanged, while an empty string blanks it; the phase
            // handlers pass empty strings to clear the previous item name.
            if (curText != null)
            {
                this.currentTableLabel.Text = curText;
            }

            if (nowText != null)
            {
                this.nowLabel.Text = nowText;
            }

            if (count != null && count is int)
            {
                // A new count starts a fresh phase. For example, OnGotTablesCount with 12 sets
                // Maximum 12 and Value 0, and twelve OnItemFetched calls then walk the bar to 12.
                // The fetching-information phases pass 1, which shows an empty bar.
                this.progressBar.Maximum = (int)count;
                this.progressBar.Value = 0;
            }

            if (move != null)
            {
                // Any non-null move advances the bar by exactly one step; its value is never read.
                this.progressBar.Value += 1;
            }

            // Forces a synchronous repaint, so each step shows even when updates arrive in quick
            // succession.
            this.Refresh();
        }

        private void OnStartedConnecting(object sender, EventArgs args)
        {
            this.Invoke(new UpdateControlsDelegate(UpdateControls), "", LocalizedStrings.Connecting, null, null);
        }

        private void OnFetchingTablesInformation(object sender, EventArgs args)
        {
            this.Invoke(new UpdateControlsDelegate(UpdateControls),
                "",
                LocalizedStrings.FetchingTablesInformation,
                1,
                null);
        }

        private void OnGotTablesCount(object sender, int count)
        {
            this.Invoke(new UpdateControlsDelegate(UpdateControls),
                "",
                LocalizedStrings.LoadingTable,
                count,
                null);
        }

        private void OnGotName(object sender, string name)
        {
            this.Invoke(new UpdateControlsDelegate(UpdateControls), name, null, null, null);
        }

        private void OnItemFetched(object sender, EventArgs args)
        {
            this.Invoke(new UpdateControlsDelegate(UpdateControls), null, null, null, 1);
        }

        private void OnFetchingFKsInfo(object sender, EventArgs args)
        {
            this.Invoke(new UpdateControlsDelegate(UpdateControls),
                "",
                LocalizedStrings.FetchingForeignKeysInformation,
                1,
                null);
        }

        private void OnGotFKsCount(object sender, int count)
        {
            this.Invoke(new UpdateControlsDelegate(UpdateControls),
                "",
                LocalizedStrings.LoadingForeignKey,
                count,
                null);
        }

        private void OnLoadingEnd(object sender, EventArgs args)
        {
            // Marshalled like the progress updates; closing the form ends ShowDialog in
            // LoadDatabase.
            this.Invoke(new CloseDelegate(CloseMe));
        }

        private void OnLoadingFailed(object sender, Exception ex)
        {
            // The exception is handed to the UI thread, where CloseMeOnError records it for
            // LoadDatabase to rethrow.
            this.Invoke(new CloseOnErrorDelegate(CloseMeOnError), ex);
        }

        private void DBLoadForm_Load(object sender, System.EventArgs e)
        {
            // Starts the load, passing the Database given to LoadDatabase as the thread parameter
            // for DBSchemaProvider.LoadDatabase.
            m_thread.Start(m_database);
        }

        #endregion

        #region Dispose

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose( bool disposing )
        {
            if( disposing )
            {
                if(components != null)
                {
                    components.Dispose();
                }
            }
            base.Dispose( disposing );
        }

        #endregion

        #region Windows Form Designer generated code
        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
		{
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(DBLoadForm));
            this.nowLabel = new System.Windows.Forms.Label();
            this.progressBar = new System.Windows.Forms.ProgressBar();
            this.currentTableLabel = new System.Windows.Forms.Label();
            this.SuspendLayout();
            // 
            // nowLabel
            // 
            this.nowLabel.FlatStyle = System.Windows.Forms.FlatStyle.System;
            resources.ApplyResources(this.nowLabel, "nowLabel");
            this.nowLabel.Name = "nowLabel";
            // 
            // progressBar
            // 
            resources.ApplyResources(this.progressBar, "progressBar");
            this.progressBar.Name = "progressBar";
            // 
            // currentTableLabel
            // 
            this.currentTableLabel.FlatStyle = System.Windows.Forms.FlatStyle.System;
            resources.ApplyResources(this.currentTableLabel, "currentTableLabel");
            this.currentTableLabel.Name = "currentTableLabel";
            // 
            // DBLoadForm
            // 
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.currentTableLabel);
            this.Controls.Add(this.progressBar);
            this.Controls.Add(this.nowLabel);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow;
            this.Name = "DBLoadForm";
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.Load += new System.EventHandler(this.DBLoadForm_Load);
            this.ResumeLayout(false);
		}

        #endregion
    }
}
