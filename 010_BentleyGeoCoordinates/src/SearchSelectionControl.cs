/*
 * A WinForms panel for searching a coordinate-system library by words typed into a text box. The
 * search runs on a BackgroundWorker, and the matches fill a seven-column list view whose rows each
 * keep their GCS object in Tag. StartSearch locks the controls and hands the text to
 * DoSearchInBackground. ReportProgress marshals progress to the UI thread and passes the cancel
 * flag back to the searcher. SearchCompleted rebuilds the rows and unlocks the controls. Row GCS
 * objects are disposed by ClearResults, and column order and widths go through an optional
 * settings saver.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace Bentley.GeoCoordinates
    {
    public class SearchSelectionControl : Panel
        {
        private TextBox             m_searchTextField;
        private Label               m_searchLabel;
        private Button              m_searchButton;
        private Button              m_stopSearchButton;
        private ListView            m_listView;
        private ListViewSorter      m_listViewSorter;
        private Button              m_addFavoriteButton;
        private Button              m_propertiesButton;
        private GCSSelectionPanel   m_gcsSelectionPanel;
        private RadioButton         m_anyWordButton;
        private RadioButton         m_allWordsButton;
        private ProgressBar         m_progressBar;
        /// <summary>
        /// Mirrors the radio buttons and is read on the worker thread as the any-word/all-words
        /// flag passed to FindInLibrary.
        /// </summary>
        private bool                m_anyWord;
        private BackgroundWorker    m_backgroundWorker;
        /// <summary>
        /// Text of the most recently started search; EnableItems keeps the search button disabled
        /// while the field still equals it.
        /// </summary>
        private string              m_lastSearchText;
        /// <summary>
        /// One-shot timer used only to move focus into the text field shortly after the panel
        /// becomes visible; null when not running.
        /// </summary>
        private Timer               m_selectTimer;
        /// <summary>
        /// Created lazily on the worker thread and reused across searches. It is disposed either in
        /// RemoveUIIfSearchBasePopupVisible or, when a search was running at teardown, in
        /// SearchCompleted.
        /// </summary>
        private LibrarySearcher     m_librarySearcher;
        /// <summary>
        /// Optional row filter; when null, every search result is shown.
        /// </summary>
        private GCSFilterDelegate   m_gcsFilter;
        private ISearchSettingsSaver m_settingsSaver;

        /// <summary>
        /// Pixel layout constants. Some are overridden at runtime, since InitializeComponent
        /// right-aligns the search buttons and derives the field and progress-bar widths from
        /// PANEL_W.
        /// </summary>
        static int SPACING_Y        = 2;
        static int SPACING_X        = 8;
        static int LABEL_X          = 10;
        static int LABEL_H          = 20;
        static int LABEL_W          = 80;
        static int FIELD_X          = LABEL_X + LABEL_W + SPACING_X;
        static int FIELD_H          = 20;
        static int FIELD_W          = 340;
        static int SEARCHBUTTON_X   = FIELD_X  + FIELD_W + SPACING_X; //446
        static int SEARCHBUTTON_W   = 90;

        static int TOPBUTTON_H      = 20;
        static int STOPBUTTON_X     = SEARCHBUTTON_X + SEARCHBUTTON_W + SPACING_X;//544
        static int STOPBUTTON_W     = 70;


        static int SEARCH_Y         = 10;


        static int RADIOBUTTON_Y    = 34;
        static int ANYWORD_X        = FIELD_X;
        static int RADIOBUTTON_H    = 20;
        static int RADIOBUTTON_W    = 120;
        static int ALLWORDS_X       = ANYWORD_X  + RADIOBUTTON_W; //218

        static int LISTVIEW_Y       = RADIOBUTTON_Y + RADIOBUTTON_H + 2; //56
        static int LISTVIEW_X       = LABEL_X;
        static int LISTVIEW_W       = 600;
        static int LISTVIEW_H       = 500;

        static int ADDFAVORITE_X    = 20;

        static int BUTTON_Y         = LISTVIEW_Y + LISTVIEW_H + SPACING_Y; //558
        static int BUTTON_W         = 130;
        static int BUTTON_H         = 24;
        static int PROPERTIES_X     = ADDFAVORITE_X + BUTTON_W + SPACING_X;  //158
        static int RIGHT_PAD        = 10;
        static int PANEL_W          = LISTVIEW_X + LISTVIEW_W   + RIGHT_PAD; //620
        static int PANEL_H          = BUTTON_Y + BUTTON_H + SPACING_Y;  //584

        static int PROGRESSBAR_X    = PROPERTIES_X + BUTTON_W + SPACING_X; //296
        static int PROGRESSBAR_Y    = BUTTON_Y + 3;
        static int PROGRESSBAR_H    = 18;  
        static int PROGRESSBAR_W    = PANEL_W - SPACING_X - PROGRESSBAR_X; //316


        /// <summary>
        /// m_anyWord must be set before InitializeComponent, because that call copies it into the
        /// radio buttons' Checked states. The search button is supplied by the caller rather than
        /// created here.
        /// </summary>
        internal SearchSelectionControl (Button searchButton, GCSSelectionPanel selectionPanel, GCSFilterDelegate gcsFilter, ISearchSettingsSaver settingsSaver)
            {
            m_gcsSelectionPanel     = selectionPanel;
            m_lastSearchText        = null;
            m_selectTimer           = null;
            m_librarySearcher       = null;
            m_anyWord               = true;
            m_gcsFilter             = gcsFilter;
            m_settingsSaver         = settingsSaver;

            InitializeComponent (searchButton);
            }

        /*---------------------------------------------------------------------------------**//**
        * release the librarySearcher
        +---------------+---------------+---------------+---------------+---------------+------*/
        private void RemoveUIIfSearchBasePopupVisible()
            {
            // Dispose the searcher first, or once a running search completes, then the GCS objects held by the rows.
            if (null != m_librarySearcher)
                {
                // When a search is still running, it is only cancelled here; SearchCompleted later
                // sees m_listView as null and disposes the searcher then.
                if (m_backgroundWorker.IsBusy)
                    {
                    m_backgroundWorker.CancelAsync ();
                    }
                else
                    {
                    m_librarySearcher.Dispose();
                    m_librarySearcher = null;
                    }
                }

            this.ClearResults ();
            // Nulling the list view is the signal that SearchCompleted and ClearResults use to
            // detect teardown.
            m_listView = null;
            }

        /// <summary>
        /// Re-evaluates whether Find Now should be enabled after each edit.
        /// </summary>
        internal void TextChanged(object sender, EventArgs eventArgs)
            {
            EnableItems ();
            }

        internal void SearchButtonClicked(object sender, EventArgs eventArgs)
            {
            StartSearch ();
            }

        /// <summary>
        /// Cancellation is cooperative: ReportProgress returns CancellationPending to the searcher,
        /// and SearchCompleted discards cancelled results.
        /// </summary>
        internal void StopSearchButtonClicked(object sender, EventArgs eventArgs)
            {
            if (m_backgroundWorker.IsBusy)
                m_backgroundWorker.CancelAsync ();
            }

        /// <summary>
        /// Double-click chooses the row and closes the hosting form with OK; with no selection it
        /// does nothing.
        /// </summary>
        internal void ResultDoubleClicked (object sender, EventArgs eventArgs)
            {
            BaseGeoCoordinateSystem gcs = GetSelectedGCS ();
            if (null != gcs)
                {
                m_gcsSelectionPanel.SetSelectedGCS (gcs, this);
                Form form = this.FindForm ();
                if (null != form)
                    form.DialogResult = DialogResult.OK;
                }
            }

        /// <summary>
        /// Returns the first selected row's GCS, or null. The object stays owned by its row and is
        /// disposed by ClearResults, so callers must not dispose it.
        /// </summary>
        internal BaseGeoCoordinateSystem GetSelectedGCS ()
            {
            ListView.SelectedListViewItemCollection selection = m_listView.SelectedItems;
            if (null == selection || 0 == selection.Count)
                return null;

            return selection[0].Tag as BaseGeoCoordinateSystem;   // no need to clone, we've already got our own copy of the GCS from the library.
            }

        internal void PropertiesButtonClicked(object sender, EventArgs eventArgs)
            {
            BaseGeoCoordinateSystem gcs = GetSelectedGCS ();  // !!! Don't dispose it, it's needed by the properties dialog
            if (null != gcs)
                {
                // Only the properties form is disposed by the using block; the GCS stays with its
                // row.
                using (Form propertiesForm = m_gcsSelectionPanel.HostFormProvider.GetShowPropertiesForm ())
                    {
                    new PropertiesFormContents (propertiesForm, gcs, false, false, false);
                    m_gcsSelectionPanel.HostFormProvider.ShowModal (propertiesForm);
                    }
                }
            }

        /// <summary>
        /// Adds every selected row to favourites, not just the first.
        /// </summary>
        internal void AddFavoriteButtonClicked (object sender, EventArgs eventArgs)
            {
            ListView.SelectedListViewItemCollection selection = m_listView.SelectedItems;
            if (null != selection)
                {
                foreach (ListViewItem item in selection)
                    {
                    BaseGeoCoordinateSystem gcs = item.Tag as BaseGeoCoordinateSystem;
                    if (null != gcs)
                        m_gcsSelectionPanel.AddGCSToFavorites (gcs);
                    }
                }
            }
        
        internal void ListViewSelectionChanged(object sender, ListViewItemSelectionChangedEventArgs eventArgs)
            {
            ListView.SelectedListViewItemCollection selection = m_listView.SelectedItems;
            int selectionCount = (null != selection) ? selection.Count : 0;
            // Add to Favorites works on any selection size, while Properties needs exactly one
            // row.
            if (0 != selectionCount)
                {
                m_addFavoriteButton.Enabled = true;
                m_propertiesButton.Enabled  = (1 == selectionCount);
                }
            else
                {
                m_propertiesButton.Enabled  = false;
                m_addFavoriteButton.Enabled = false;
                }

            // Pass the URD on to the GCSSelectionPanel - but don't call the GCSSelectionPanel's changed hander for this change.
            BaseGeoCoordinateSystem gcs = GetSelectedGCS();     // Don't dispose the result - we aren't the owner of this object and GCSSelectionPanel needs it. 
            if (null != gcs)
                m_gcsSelectionPanel.SetSelectedGCS (gcs, this);
            }

        /// <summary>
        /// Stops and drops the one-shot timer before focusing, so the focus change happens once per
        /// show.
        /// </summary>
        internal void SelectTimerTimeout(object sender, EventArgs eventArgs)
            {
            m_selectTimer.Stop ();
            m_selectTimer = null;

            m_searchTextField.Select ();
            }

        /// <summary>
        /// Checks the panel's own Visible flag, not the text field's. The focus change is deferred
        /// by a 10 ms timer instead of selecting immediately.
        /// </summary>
        internal void TextFieldVisibleChanged(object sender, EventArgs eventArgs)
            {
            if (this.Visible)
                {
                EnableItems ();
                m_selectTimer   = new Timer ();
                m_selectTimer.Interval  = 10;
                m_selectTimer.Tick      += new EventHandler (SelectTimerTimeout);
                m_selectTimer.Start ();
                }
            }

        /// <summary>
        /// Switching modes re-runs the search only when the text splits on spaces into more than
        /// one token. For example, "utm zone" gives 2 tokens and searches again, while "utm" gives
        /// 1 token, where any and all match the same way.
        /// </summary>
        internal void RadioButtonClicked (object sender, EventArgs eventArgs)
            {
            RadioButton control = sender as RadioButton;
            if (m_anyWordButton == control)
                m_anyWord = m_anyWordButton.Checked;
            else
            if (m_allWordsButton == control)
                m_anyWord = (!m_allWordsButton.Checked);

            String text = m_searchTextField.Text;
            if (0 != text.Length)
                {
                char [] delimiters = new char[] {' '}; 
                String [] tokenList = text.Split (delimiters);
                if (tokenList.Length > 1)
                    this.StartSearch ();
                }
            }

        /// <summary>
        /// Each array is dropped if its length differs from expectedDimension. For example, 6 saved
        /// widths with 7 expected gives null, so the hard-coded default widths are used instead.
        /// </summary>
        internal void GetSettings(out int [] columnOrder, out int [] columnWidths, int expectedDimension)
            {
            columnOrder = null;
            columnWidths = null;

            if (null != m_settingsSaver)
                {
                m_settingsSaver.ReadState ();
                columnOrder     = m_settingsSaver.GetColumnOrder ();
                columnWidths    = m_settingsSaver.GetColumnWidths ();

                if (null != columnOrder && columnOrder.Length != expectedDimension)
                    columnOrder = null;

                if (null != columnWidths && columnWidths.Length != expectedDimension)
                    columnWidths = null;
                }
            }

        /// <summary>
        /// Stores DisplayIndex and Width per column in collection order, which is the same order
        /// GetSettings feeds back into headers[0..6].
        /// </summary>
        internal void SaveSettings()
            {
            if (null != m_settingsSaver)
                {
                ListView.ColumnHeaderCollection columns = m_listView.Columns;
                int dimension = columns.Count;
                int [] columnOrder = new int [dimension];
                int [] columnWidths = new int [dimension];

                for (int iii = 0; iii < dimension; ++iii)
                    {
                    columnOrder[iii]    = columns[iii].DisplayIndex;
                    columnWidths[iii]   = columns[iii].Width;
                	}

                m_settingsSaver.SaveColumnOrder (columnOrder);
                m_settingsSaver.SaveColumnWidths (columnWidths);

                m_settingsSaver.SaveState ();
                }
            }

        /// <summary>
        /// Builds and positions all child controls. The stop button is right-aligned at 620-8-70 =
        /// 542, the search button at 542-8-90 = 444, and the text field width becomes 444-8-98 =
        /// 338. The progress bar starts at 20+130+8+130+8 = 296 with width 620-8-296 = 316, never
        /// less than 4. Saved column widths and order replace the defaults only when both arrays
        /// have 7 entries.
        /// </summary>
        internal void InitializeComponent(Button searchButton)
            {
            int [] columnWidths = null, columnOrder = null;

            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(SearchSelectionControl));
            //
            // m_searchLabel
            //
            m_searchLabel       = new Label ();
            m_searchLabel.Text  = GeoCoordinateLocalization.GetLocalizedString ("SearchText");
            m_searchLabel.TextAlign = ContentAlignment.MiddleRight;
            m_searchLabel.Size  = new Size (LABEL_W, LABEL_H);
            m_searchLabel.Location = new Point (LABEL_X, SEARCH_Y);
            m_searchLabel.TabIndex = 0;
            resources.ApplyResources(m_searchLabel, "SearchLabel");

            // m_searchButton
            //
            m_searchButton = searchButton;
            m_searchButton.Text = GeoCoordinateLocalization.GetLocalizedString ("FindNow");
            m_searchButton.Size = new Size (SEARCHBUTTON_W, TOPBUTTON_H);
            m_searchButton.Location = new Point (SEARCHBUTTON_X, SEARCH_Y);
            m_searchButton.Anchor   = AnchorStyles.Top | AnchorStyles.Right;
            m_searchButton.TabIndex = 3;
            m_searchButton.Click += new System.EventHandler(SearchButtonClicked);
            resources.ApplyResources(m_searchButton, "SearchButton");
            
            // m_stopSearchButton
            //
            m_stopSearchButton = new Button ();
            m_stopSearchButton.Text = GeoCoordinateLocalization.GetLocalizedString ("StopSearch");
            m_stopSearchButton.Size = new Size (STOPBUTTON_W, TOPBUTTON_H);
            m_stopSearchButton.Location = new Point (STOPBUTTON_X, SEARCH_Y);
            m_stopSearchButton.Anchor   = AnchorStyles.Top | AnchorStyles.Right;
            m_stopSearchButton.Enabled  = false;
            m_stopSearchButton.TabIndex = 4;
            m_stopSearchButton.Click += new System.EventHandler(StopSearchButtonClicked);
            resources.ApplyResources(m_stopSearchButton, "StopSearchButton");

            int     stopSearchLeft = PANEL_W - SPACING_X - m_stopSearchButton.Size.Width;
            Point   stopSearchLocation = m_stopSearchButton.Location;
            stopSearchLocation.X = stopSearchLeft;
            Point   searchLocation = m_searchButton.Location;
            searchLocation.X = stopSearchLocation.X  - SPACING_X - m_searchButton.Size.Width;

            m_searchButton.Location = searchLocation;
            m_stopSearchButton.Location = stopSearchLocation;

            // m_searchTextField
            //
            Point       fieldLocation = new Point ();
            fieldLocation.X = m_searchLabel.Location.X   +   m_searchLabel.Size.Width    + SPACING_X;
            fieldLocation.Y = m_searchLabel.Location.Y;

            Size        fieldSize = new Size ();
            fieldSize.Width = m_searchButton.Location.X - SPACING_X - fieldLocation.X;
            fieldSize.Height = FIELD_H;

            m_searchTextField = new TextBox ();
            m_searchTextField.TextChanged += new System.EventHandler(TextChanged);
            m_searchTextField.Size = fieldSize;
            m_searchTextField.Location = fieldLocation;
            m_searchTextField.TabIndex = 2;
            m_searchTextField.Anchor   = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
            m_searchTextField.VisibleChanged += new System.EventHandler(TextFieldVisibleChanged);
            //
            // m_anyWordButton
            //
            m_anyWordButton  = new RadioButton ();
            m_anyWordButton.Text = GeoCoordinateLocalization.GetLocalizedString ("AnyWord");
            m_anyWordButton.Size = new Size (RADIOBUTTON_W, RADIOBUTTON_H);
            m_anyWordButton.Location = new Point (ANYWORD_X, RADIOBUTTON_Y);
            m_anyWordButton.Anchor   = AnchorStyles.Top | AnchorStyles.Left;
            m_anyWordButton.Checked = m_anyWord;
            m_anyWordButton.Click += new System.EventHandler(RadioButtonClicked);
            resources.ApplyResources(m_anyWordButton, "AnyWord");

            Point       allWordsLocation    = m_anyWordButton.Location;
            Size        anyWordSize         = m_anyWordButton.Size;
            allWordsLocation.X = allWordsLocation.X + anyWordSize.Width + SPACING_X;

            // m_allWordsButton
            //
            m_allWordsButton = new RadioButton ();
            m_allWordsButton.Text = GeoCoordinateLocalization.GetLocalizedString ("AllWords");
            m_allWordsButton.Size = new Size (RADIOBUTTON_W, RADIOBUTTON_H);
            m_allWordsButton.Location = allWordsLocation;
            m_allWordsButton.Anchor   = AnchorStyles.Top | AnchorStyles.Left;
            Byte m_allWordsChecked = (Byte) ((m_anyWord) ? 0 : 1);
            m_allWordsButton.Checked = (m_allWordsChecked != 0);
            m_allWordsButton.Click += new System.EventHandler(RadioButtonClicked);
            resources.ApplyResources(m_allWordsButton, "AnyWord");

            // m_addFavoriteButton
            //
            m_addFavoriteButton  = new Button ();
            m_addFavoriteButton.Text = GeoCoordinateLocalization.GetLocalizedString ("AddToFavorites");
            m_addFavoriteButton.Size = new Size (BUTTON_W, BUTTON_H);
            m_addFavoriteButton.Location = new Point (ADDFAVORITE_X, BUTTON_Y);
            m_addFavoriteButton.Anchor   = AnchorStyles.Bottom | AnchorStyles.Left;
            m_addFavoriteButton.Click += new System.EventHandler (AddFavoriteButtonClicked);
            m_addFavoriteButton.TabIndex = 5;
            m_addFavoriteButton.Enabled = false;
            resources.ApplyResources(m_addFavoriteButton, "AddToFavoritesButton");


            // m_propertiesButton
            //
            Point       propertiesLocation  = m_addFavoriteButton.Location;
            Size        addFavoriteSize     = m_addFavoriteButton.Size;
            propertiesLocation.X = propertiesLocation.X + addFavoriteSize.Width + SPACING_X;

            m_propertiesButton  = new Button ();
            m_propertiesButton.Text = GeoCoordinateLocalization.GetLocalizedString ("Properties");
            m_propertiesButton.Size = new Size (BUTTON_W, BUTTON_H);
            m_propertiesButton.Location = propertiesLocation;
            m_propertiesButton.Anchor   = AnchorStyles.Bottom | AnchorStyles.Left;
            m_propertiesButton.Click += new System.EventHandler (PropertiesButtonClicked);
            m_propertiesButton.TabIndex = 6;
            m_propertiesButton.Enabled = false;
            resources.ApplyResources(m_propertiesButton, "PropertiesButton");

            // m_progressBar
            //
            Point   progressLocation = m_propertiesButton.Location;
            Size    propertiesSize   = m_propertiesButton.Size;
            progressLocation.X = progressLocation.X + propertiesSize.Width + SPACING_X;
            progressLocation.Y = progressLocation.Y;

            Size    progressSize = new Size ();
            progressSize.Width = PANEL_W - SPACING_X - progressLocation.X;
            if (progressSize.Width < 4)
                progressSize.Width = 4;
            progressSize.Height = PROGRESSBAR_H;

            m_progressBar   = new ProgressBar ();
            m_progressBar.Size = progressSize;
            m_progressBar.Location = progressLocation;
            m_progressBar.Anchor   = AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
            m_progressBar.Visible = false;

            // m_listView
            //
            m_listView = new ListView ();
            m_listView.Dock             = DockStyle.Fill;
            m_listView.View             = View.Details;
            m_listView.Location         = new Point (LISTVIEW_X, LISTVIEW_Y);
            m_listView.Size             = new Size (LISTVIEW_W, LISTVIEW_H);
            m_listView.Anchor           = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
            m_listView.TabIndex         = 4;
            m_listView.ItemSelectionChanged += new ListViewItemSelectionChangedEventHandler (ListViewSelectionChanged);
            m_listView.HideSelection    = false;
            m_listView.DoubleClick += new EventHandler (ResultDoubleClicked);

            m_listView.View         = View.Details;
            m_listView.AllowColumnReorder = true;
            m_listViewSorter        = new ListViewSorter (m_listView);

            // m_backgroundWorker
            m_backgroundWorker = new BackgroundWorker();
            m_backgroundWorker.DoWork += new DoWorkEventHandler (DoSearchInBackground);
            m_backgroundWorker.RunWorkerCompleted   += new RunWorkerCompletedEventHandler (SearchCompleted);
            m_backgroundWorker.WorkerSupportsCancellation = true;

            GetSettings (out columnOrder, out columnWidths, 7);

            // Get the column headers
            ListView.ColumnHeaderCollection columns = m_listView.Columns;

            ColumnHeader [] headers = new ColumnHeader[7];
            headers[0] = new ColumnHeader();
            headers[0].Text = GeoCoordinateLocalization.GetLocalizedString ("KeyName");
            headers[0].Width = (null != columnWidths)   ? columnWidths[0]   : 130;

            headers[1] = new ColumnHeader();
            headers[1].Text = GeoCoordinateLocalization.GetLocalizedString ("Description");
            headers[1].Width = (null != columnWidths)   ? columnWidths[1]   : 200;

            headers[2] = new ColumnHeader();
            headers[2].Text = GeoCoordinateLocalization.GetLocalizedString ("Units");
            headers[2].Width = (null != columnWidths)   ? columnWidths[2]   : 60;

            headers[3] = new ColumnHeader();
            headers[3].Text = GeoCoordinateLocalization.GetLocalizedString ("Projection");
            headers[3].Width = (null != columnWidths)   ? columnWidths[3]   : 80;

            headers[4] = new ColumnHeader();
            headers[4].Text = GeoCoordinateLocalization.GetLocalizedString ("EPSG");
            headers[4].Width = (null != columnWidths)   ? columnWidths[4]   : 80;

            headers[5] = new ColumnHeader();
            headers[5].Text = GeoCoordinateLocalization.GetLocalizedString ("Datum");
            headers[5].Width = (null != columnWidths)   ? columnWidths[5]   : 80;

            headers[6] = new ColumnHeader();
            headers[6].Text = GeoCoordinateLocalization.GetLocalizedString ("Ellipsoid");
            headers[6].Width = (null != columnWidths)   ? columnWidths[6]   : 80;

            if (null != columnOrder)
                {
                for (int iii = 0; iii < headers.Length; ++iii)
                    headers[iii].DisplayIndex = columnOrder[iii];
                }

            // Add the columns to the list view
            columns.AddRange(headers);

            SuspendLayout ();

            this.Dock = DockStyle.Fill;
            Size = new Size (PANEL_W, PANEL_H);

            this.Controls.Add (m_listView);
            this.Controls.Add (m_propertiesButton);
            this.Controls.Add (m_addFavoriteButton);
            this.Controls.Add (m_allWordsButton);
            this.Controls.Add (m_anyWordButton);
            this.Controls.Add (m_searchLabel);
            this.Controls.Add (m_searchTextField);
            this.Controls.Add (m_searchButton);
            this.Controls.Add (m_stopSearchButton);
            this.Controls.Add (m_progressBar);
            ResumeLayout ();
            }

        internal void EnableItems()
            {
            String text = m_searchTextField.Text;
            // Enabled only for non-empty text that differs from the last search. For example,
            // after searching "utm" the button stays disabled until the text changes.
            Byte searchButtonEnabled = ((null != text) && 0 < text.Length && !text.Equals(m_lastSearchText)) ? (Byte) 1 : (Byte)0;
            m_searchButton.Enabled = (searchButtonEnabled != 0);
            }

        internal void StartSearch()
            {
            // A request made while a search is running is ignored, not queued.
            if (!m_backgroundWorker.IsBusy)
                {
                String text = m_searchTextField.Text;
                m_lastSearchText = text;

                // The controls locked here stay locked until SearchCompleted restores them,
                // including after a cancel.
                if (null != text && 0 != m_lastSearchText.Length)
                    {
                    m_stopSearchButton.Enabled  = true;
                    m_stopSearchButton.Focus ();
                    m_progressBar.Visible       = true;
                    Cursor.Current              = Cursors.WaitCursor;
                    m_searchTextField.Cursor    = Cursors.WaitCursor;
                    m_anyWordButton.Enabled     = false;
                    m_allWordsButton.Enabled    = false;
                    m_searchButton.Enabled      = false;
                    m_backgroundWorker.RunWorkerAsync (m_lastSearchText);   // Do the actual searching in a background thread
                    }
                else
                    {
                    // Empty text clears the rows without starting the worker.
                    m_listView.Items.Clear ();                              // If the search text is empty, just clear the list.
                    }
                }
            }

        /// <summary>
        /// Signature matches ShowProgress so that Control.Invoke can call it on the UI thread.
        /// </summary>
        internal delegate void ShowProgressDelegate (uint percentComplete, Object userObject);
        internal void ShowProgress (uint percentComplete, Object arg)
            {
            m_progressBar.Value = (Int32) percentComplete;
            }

        /// <summary>
        /// Progress callback given to FindInLibrary; the bool return is marshalled as a one-byte
        /// value.
        /// </summary>
        [return: MarshalAsAttribute(UnmanagedType.U1)]
        internal bool ReportProgress (uint percentComplete, Object arg)
            {
            // Because this function is called in a background thread we need to use Invoke to call the function that actually updates the progress control.
            // I suspect that the progress control is almost always invisible (since the search runs so quickly), so the update probably isn't needed in most cases.
            if (m_progressBar.InvokeRequired)
                {
                Object [] args = {percentComplete, arg};
                m_progressBar.Invoke (new ShowProgressDelegate (ShowProgress), args);
                }
            else
                {
                ShowProgress (percentComplete, arg);
                }

            // Carries any pending cancel request back to FindInLibrary.
            return m_backgroundWorker.CancellationPending;
            }

        /// <summary>
        /// Runs on the worker thread. The text is split on single spaces, and the returned list
        /// travels through args.Result to SearchCompleted.
        /// </summary>
        internal void DoSearchInBackground (Object sender, DoWorkEventArgs args)
            {
            if (null == m_librarySearcher)
                m_librarySearcher = new LibrarySearcher();
            
            String text = (String) args.Argument;
            char [] delimiters = new char[] {' '}; 
            String [] tokenList = text.Split (delimiters);
            List<BaseGeoCoordinateSystem> result = m_librarySearcher.FindInLibrary (tokenList, m_anyWord, ReportProgress, null);
            args.Result = result;
            }

        internal void ClearResults ()
            {
            ListView listView = m_listView; // m_listView may be NULL if the preference dialog is torn down while a search is in progress

            if (null != listView)
                {
                // Each row's GCS is disposed and its Tag cleared before the rows are removed, so
                // objects from the previous search are released.
                foreach (ListViewItem item in listView.Items)
                    {
                    BaseGeoCoordinateSystem gcs = item.Tag as BaseGeoCoordinateSystem;
                    if (null != gcs)
                        {
                        gcs.Dispose();
                        item.Tag = null;
                        }
                    }

                // Get rid of the old URD's
                this.m_listView.Items.Clear();
                }
            }

        /// <summary>
        /// BackgroundWorker raises this on the thread that started the work; here, that is the one
        /// that called StartSearch.
        /// </summary>
        internal void SearchCompleted (Object sender, RunWorkerCompletedEventArgs args)
            {
            // A null list view means the control was torn down mid-search, so only the deferred
            // searcher disposal remains.
            if (null == m_listView)
                {
                if (null != m_librarySearcher)
                    {
                    m_librarySearcher.Dispose ();
                    m_librarySearcher = null;
                    }
                return;
                }

            // Cancelled or empty runs leave the previous rows in place.
            if (!args.Cancelled && null != args.Result)
                {
                List<BaseGeoCoordinateSystem> list = (List<BaseGeoCoordinateSystem>) args.Result;

                this.m_listView.BeginUpdate ();
                ClearResults();

                foreach (BaseGeoCoordinateSystem gcs in list)
                    {
                    // Results rejected by the filter get no row.
                    if (null != m_gcsFilter && !m_gcsFilter (gcs))
                        continue;

                    int epsgCode = gcs.GetEPSGCode (true);
                    ListViewItem item = new ListViewItem (gcs.Name);
                    // Name plus these six sub-items fill the seven headers in order: key name,
                    // description, units, projection, EPSG, datum, ellipsoid.
                    ListViewItem.ListViewSubItem [] subItems = new ListViewItem.ListViewSubItem[6];
                    subItems[0] = new ListViewItem.ListViewSubItem (item, gcs.Description);
                    subItems[1] = new ListViewItem.ListViewSubItem (item, gcs.Units);
                    subItems[2] = new ListViewItem.ListViewSubItem (item, gcs.Projection);
                    String epsgString;
                    // An EPSG code of 0 is shown as a blank cell.
                    if (0 != epsgCode)
                        epsgString = String.Format("{0}", epsgCode);
                    else
                        epsgString = String.Empty;
                    subItems[3] = new ListViewItem.ListViewSubItem (item, epsgString);
                    subItems[4] = new ListViewItem.ListViewSubItem (item, gcs.DatumName);
                    subItems[5] = new ListViewItem.ListViewSubItem (item, gcs.EllipsoidName);
                    // From here the row owns the GCS, and ClearResults disposes it.
                    item.Tag = gcs;
                    item.SubItems.AddRange (subItems);
                    this.m_listView.Items.Add (item);
                    }
                this.m_listView.EndUpdate ();
                }

            // cleanup
            Cursor.Current = Cursors.Default;
            // This cleanup runs for completed, cancelled and empty runs alike.
            m_searchTextField.Cursor    = Cursors.Default;
            m_anyWordButton.Enabled     = true;
            m_allWordsButton.Enabled    = true;
            m_searchButton.Enabled      = true;
            m_searchButton.Focus ();
            m_stopSearchButton.Enabled  = false;
            m_progressBar.Visible       = false;
            // Re-checks the button enabled just above; because the text still equals
            // m_lastSearchText, Find Now ends up disabled until the user edits the text.
            EnableItems();
            }

        protected override void Dispose ([MarshalAsAttribute(UnmanagedType.U1)] bool isDisposing)
            {
            if (isDisposing)
                {
                try
                    {
                    RemoveUIIfSearchBasePopupVisible ();
                    }
                finally
                    {
                    // base.Dispose runs in finally, so the panel is torn down even if releasing
                    // the searcher or rows throws.
                    base.Dispose (true);
                    }
                }
            else
                {
                base.Dispose (false);
                }
            }
        }
    }
