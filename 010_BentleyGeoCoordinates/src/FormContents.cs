using System;
using System.Globalization;
using System.Windows.Forms;
using Bentley.GeoCoordinates.Cartographic;

namespace Bentley.GeoCoordinates
    {
    /// <summary>
    /// Fills a host form with labelled fields and OK/Cancel buttons. OK runs Accept, which may
    /// refuse (the form then stays open).
    /// </summary>
    public abstract class FieldFormContents
        {
        protected readonly Form m_form;
        readonly TableLayoutPanel m_table;

        protected FieldFormContents (Form form, string title)
            {
            m_form = form;
            form.Text = title;
            form.FormBorderStyle = FormBorderStyle.FixedDialog;
            form.StartPosition = FormStartPosition.CenterParent;
            form.ClientSize = new System.Drawing.Size (420, 60);
            m_table = new TableLayoutPanel { Dock = DockStyle.Fill, ColumnCount = 2, AutoSize = true, Padding = new Padding (8) };
            m_table.ColumnStyles.Add (new ColumnStyle (SizeType.Absolute, 140));
            m_table.ColumnStyles.Add (new ColumnStyle (SizeType.Percent, 100));

            FlowLayoutPanel buttons = new FlowLayoutPanel { Dock = DockStyle.Bottom, FlowDirection = FlowDirection.RightToLeft, Height = 36 };
            Button cancel = new Button { Text = GeoCoordinateLocalization.GetLocalizedString ("Cancel"), DialogResult = DialogResult.Cancel };
            Button ok = new Button { Text = GeoCoordinateLocalization.GetLocalizedString ("Ok") };
            ok.Click += delegate
                {
                if (Accept())
                    {
                    m_form.DialogResult = DialogResult.OK;
                    m_form.Close();
                    }
                };
            buttons.Controls.Add (cancel);
            buttons.Controls.Add (ok);
            form.AcceptButton = ok;
            form.CancelButton = cancel;
            form.Controls.Add (m_table);
            form.Controls.Add (buttons);
            }

        protected TextBox AddField (string labelKey, string value, bool editable)
            {
            TextBox box = new TextBox { Text = value ?? "", ReadOnly = !editable, Dock = DockStyle.Fill };
            m_table.Controls.Add (new Label { Text = GeoCoordinateLocalization.GetLocalizedString (labelKey), AutoSize = true, Anchor = AnchorStyles.Left });
            m_table.Controls.Add (box);
            m_form.ClientSize = new System.Drawing.Size (420, m_form.ClientSize.Height + 28);
            return box;
            }

        protected static bool ParseNumber (TextBox box, out double value)
            {
            return double.TryParse (box.Text, NumberStyles.Float, CultureInfo.InvariantCulture, out value);
            }

        /// <summary>Takes the fields' values; false keeps the form open.</summary>
        protected abstract bool Accept ();
        }

    /// <summary>The properties of a coordinate system, for showing or editing its name and description.</summary>
    public class PropertiesFormContents : FieldFormContents
        {
        BaseGeoCoordinateSystem m_gcs;
        TextBox m_name, m_description;
        bool m_editable;

        public PropertiesFormContents (Form form, BaseGeoCoordinateSystem gcs, bool editable, bool showLibrary, bool showGroup)
            : base (form, gcs.Name)
            {
            m_gcs = gcs;
            m_editable = editable && gcs.CanEdit;
            m_name = AddField ("KeyName", gcs.Name, m_editable);
            m_description = AddField ("Description", gcs.Description, m_editable);
            AddField ("Projection", gcs.Projection, false);
            AddField ("Units", gcs.Units, false);
            AddField ("Datum", gcs.DatumName, false);
            AddField ("Ellipsoid", gcs.EllipsoidName, false);
            int epsg = gcs.GetEPSGCode (true);
            AddField ("EPSG", 0 == epsg ? "" : epsg.ToString (CultureInfo.InvariantCulture), false);
            if (showGroup)
                AddField ("Group", gcs.Group, false);
            }

        protected override bool Accept ()
            {
            if (m_editable)
                {
                m_gcs.Name = m_name.Text.Trim();
                m_gcs.Description = m_description.Text;
                }
            return true;
            }
        }

    /// <summary>The name and description of a new group.</summary>
    public class GroupPropertiesFormContents : FieldFormContents
        {
        TextBox m_name, m_description;

        public GroupPropertiesFormContents (Form form) : base (form, GeoCoordinateLocalization.GetLocalizedString ("NewGroup"))
            {
            m_name = AddField ("Name", "", true);
            m_description = AddField ("Description", "", true);
            }

        public string Name { get { return m_name.Text.Trim(); } }
        public string Description { get { return m_description.Text; } }

        protected override bool Accept ()
            {
            return Name.Length > 0;
            }
        }

    /// <summary>The definition of an ellipsoid: name, description, source and radii.</summary>
    public class EditEllipsoidFormContents : FieldFormContents
        {
        GeoEllipsoid m_ellipsoid;
        TextBox m_name, m_description, m_source, m_equatorial, m_polar;

        public EditEllipsoidFormContents (Form form, GeoEllipsoid ellipsoid, bool editable) : base (form, ellipsoid.Name)
            {
            m_ellipsoid = ellipsoid;
            bool edit = editable && ellipsoid.CanEdit;
            m_name = AddField ("Name", ellipsoid.Name, edit);
            m_description = AddField ("Description", ellipsoid.Description, edit);
            m_source = AddField ("Source", ellipsoid.Source, edit);
            m_equatorial = AddField ("EquatorialRadius", ellipsoid.EquatorialRadius.ToString ("R", CultureInfo.InvariantCulture), edit);
            m_polar = AddField ("PolarRadius", ellipsoid.PolarRadius.ToString ("R", CultureInfo.InvariantCulture), edit);
            }

        protected override bool Accept ()
            {
            if (!m_ellipsoid.CanEdit)
                return true;
            double equatorial, polar;
            if (!ParseNumber (m_equatorial, out equatorial) || !ParseNumber (m_polar, out polar))
                {
                MessageBox.Show (m_form, GeoCoordinateLocalization.GetLocalizedString ("InvalidNumber"), m_form.Text, MessageBoxButtons.OK);
                return false;
                }
            m_ellipsoid.Name = m_name.Text.Trim();
            m_ellipsoid.Description = m_description.Text;
            m_ellipsoid.Source = m_source.Text;
            m_ellipsoid.EquatorialRadius = equatorial;
            m_ellipsoid.PolarRadius = polar;
            return true;
            }
        }

    /// <summary>Lists the datums of the libraries (name, ellipsoid) for the user library's file node.</summary>
    public class DatumEditingPanel : Panel
        {
        public unsafe DatumEditingPanel (Form hostForm, IHostFormProvider2 hostFormProvider, ImageList imageList, Library* library, string userOrganizationName)
            {
            hostForm.Text = GeoCoordinateLocalization.GetLocalizedString ("EditDatums");
            ListView list = new ListView { View = View.Details, Dock = DockStyle.Fill, SmallImageList = imageList };
            list.Columns.Add (GeoCoordinateLocalization.GetLocalizedString ("Datum"), 120);
            list.Columns.Add (GeoCoordinateLocalization.GetLocalizedString ("Library"), 200);
            foreach (IntPtr handle in new[] { (IntPtr)library, (IntPtr)Library.SystemLibrary })
                {
                Library* lib = (Library*)handle;
                foreach (string datum in Library.GetDatumNames (lib))
                    list.Items.Add (new ListViewItem (new[] { datum, Library.GetName (lib) }));
                }
            Button done = new Button { Text = GeoCoordinateLocalization.GetLocalizedString ("Done"), DialogResult = DialogResult.OK, Dock = DockStyle.Bottom };
            hostForm.AcceptButton = done;
            Dock = DockStyle.Fill;
            Controls.Add (list);
            Controls.Add (done);
            }

        /// <summary>Datums are only listed here, so no system needs reloading.</summary>
        public bool NeedGCSReload { get { return false; } }
        }

    /// <summary>
    /// The coordinate-system selector dialog: a GCSSelectionPanel (library tree, favorites and
    /// search) on a form of its own.
    /// </summary>
    public class BaseSelectorForm : Form
        {
        GCSSelectionPanel m_panel;

        public BaseSelectorForm (string dialogTitle, BaseGeoCoordinateSystem initialGCS, string favoritesFileList)
            {
            Text = dialogTitle;
            StartPosition = FormStartPosition.CenterScreen;
            m_panel = new GCSSelectionPanel (initialGCS, favoritesFileList, this, null, true, true, true, null, null);
            m_panel.Dock = DockStyle.Fill;
            ClientSize = m_panel.Size;
            Controls.Add (m_panel);
            }

        /// <summary>The system selected (a new wrapper the caller owns), or null.</summary>
        public BaseGeoCoordinateSystem SelectedGCS { get { return m_panel.SelectedGCS; } }

        /// <summary>Writes the favorites (organization) files that were changed.</summary>
        public void SaveFavorites ()
            {
            m_panel.WriteOrganizationFiles();
            }
        }
    }
