/*
 * Shows an ECQuery as XML in an embedded web browser. On its first read, QueryXML turns the
 * assigned Query into XML text and caches it. When the form loads, ShowQuery writes that text, or
 * an error element if the text is empty, to a fixed file in the temp folder and points the browser
 * at it. Dispose deletes that file. Query or QueryXML has to be set before the dialog is shown.
 */
namespace Bentley.ECExchangeApplication.Controls
{
    using System.IO;
    using System.Xml;
    using System.Windows.Forms;
    using System.ComponentModel;
    using System.Globalization;
    using Bentley.EC.Persistence.Query;

    /// <summary>
    /// Summary description for XmlViewDialog.
    /// </summary>
    /// <remarks>
    /// Summary description for XmlViewDialog.
    /// </remarks>
    public class QueryXmlViewDialog : Form
    {
        private Panel                   panel;
        private AxSHDocVw.AxWebBrowser  axWebBrowser;
        private Button                  buttonClose;
        private Container               components = null;
        private ECQuery                 _query = null;
        private string                  _queryXML = null;
        private string                  _tempQueryFile = null;

        /// <summary>
        /// Constructor.
        /// </summary>
        public QueryXmlViewDialog()
        {
            InitializeComponent();
        }

        public ECQuery Query
        {
            get 
            {
                return _query;
            }
            set
            {
                // Assigning a query does not clear XML that is already cached, so set Query before
                // QueryXML is first read.
                _query = value;
            }
        }

        public string QueryXML
        {
            get 
            {
                // Null means the text is not built yet. Setting it to empty first means a null
                // query or a failed write leaves an empty string cached, and the build is not
                // tried again. Assigning null through the setter forces a rebuild on the next
                // read.
                if (_queryXML == null)
                {
                    _queryXML = string.Empty;

                    if (_query != null)
                    {
                        StringWriter sw = new StringWriter(CultureInfo.InvariantCulture);
                        XmlWriter xmlWriter = new XmlTextWriter(sw);
                        try
                        {
                            // Any exception while writing is swallowed, which leaves QueryXML
                            // empty, so ShowQuery shows the error element instead.
                            _query.WriteXml(xmlWriter, Bentley.Collections.ExtendedParameters.Create());
                            _queryXML = sw.ToString();
                        }
                        catch (System.Exception)
                        {

                        }
                        finally
                        {
                            xmlWriter.Close();
                        }
                    }
                }

                return _queryXML;
            }
            set
            {
                _queryXML = value;
            }
        }

        private string TempQueryFile
        {
            get
            {
                if (_tempQueryFile == null)
                {
                    // The file name is fixed, so every instance of the dialog uses the same file
                    // in the temp folder.
                    _tempQueryFile = Path.GetTempPath() + @"QueryDlg.xml";
                }

                return _tempQueryFile;
            }
        }

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose( bool disposing )
        {
            if( disposing )
            {
                // The existence check covers a dialog that is disposed before its Load handler has
                // written the file.
                if (File.Exists(TempQueryFile))
                {
                    File.Delete(TempQueryFile);
                }

                if( components != null )
                    components.Dispose();
            }
            base.Dispose( disposing );
        }

        private void ShowQuery()
        {
            // FileMode.Create replaces any earlier contents of the temp file.
            using (FileStream fs = System.IO.File.Open(TempQueryFile, FileMode.Create, FileAccess.Write, FileShare.Write))
            {
                StreamWriter sw = new StreamWriter(fs);
                try
                {
                    if (!string.IsNullOrEmpty(QueryXML))
                    {
                        sw.Write(QueryXML);
                    }
                    else
                    {
                        //No query to write to file yet
                        XmlTextWriter xw = new XmlTextWriter(sw);
                        xw.WriteStartElement(LocalizedStrings.Error);
                        xw.WriteString(LocalizedStrings.QueryIsNotSpecified);
                        xw.WriteEndElement();
                    }
                }
                finally
                {
                    // Closing the writer flushes the text and closes fs too, so the file is
                    // complete before the browser reads it.
                    sw.Close();
                }

                this.axWebBrowser.Visible = true;

                object o = null;
                // All of the browser's optional arguments are passed as the same null reference.
                this.axWebBrowser.Navigate(TempQueryFile, ref o, ref o, ref o, ref o);
            }
        }

        private void InitializeComponent()
        {
            ComponentResourceManager resources = new ComponentResourceManager(typeof(QueryXmlViewDialog));
            this.panel = new System.Windows.Forms.Panel();
            this.axWebBrowser = new AxSHDocVw.AxWebBrowser();
            this.buttonClose = new System.Windows.Forms.Button();
            this.panel.SuspendLayout();
            ((ISupportInitialize)(this.axWebBrowser)).BeginInit();
            this.SuspendLayout();
            // 
            // panel
            // 
            resources.ApplyResources(this.panel, "panel");
            this.panel.Controls.Add(this.axWebBrowser);
            this.panel.Name = "panel";
            // 
            // axWebBrowser
            // 
            resources.ApplyResources(this.axWebBrowser, "axWebBrowser");
            this.axWebBrowser.OcxState = ((AxHost.State)(resources.GetObject("axWebBrowser.OcxState")));
            // 
            // buttonClose
            // 
            resources.ApplyResources(this.buttonClose, "buttonClose");
            this.buttonClose.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.buttonClose.Name = "buttonClose";
            // 
            // QueryXmlViewDialog
            // 
            this.AcceptButton = this.buttonClose;
            resources.ApplyResources(this, "$this");
            this.CancelButton = this.buttonClose;
            this.Controls.Add(this.buttonClose);
            this.Controls.Add(this.panel);
            this.MinimizeBox = false;
            this.Name = "QueryXmlViewDialog";
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide;
            this.Load += new System.EventHandler(this.QueryXmlViewDialog_Load);
            this.panel.ResumeLayout(false);
            ((ISupportInitialize)(this.axWebBrowser)).EndInit();
            this.ResumeLayout(false);

        }

        /// <summary>
        /// Writes and shows the query when the form loads, with a wait cursor in the meantime, then
        /// puts the owner's cursor back.
        /// </summary>
        private void QueryXmlViewDialog_Load(object sender, System.EventArgs e)
        {
            // Store current cursor, which is managed by an owner form
            Cursor ownerFormCursor = Cursor.Current;
            // Set wait cursor
            Cursor.Current = Cursors.WaitCursor;

            ShowQuery();

            // Restore cursor
            Cursor.Current = ownerFormCursor;
        }
    }
}
