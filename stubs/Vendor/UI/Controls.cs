// Stand-in for the maker's WinForms libraries (Bentley.UI.Controls.WinForms, Bentley.ECObjects.UI,
// Bentley.EC.Controls): a panel with per-side borders, a property pane that edits the values of EC
// instances, the generic query dialog over a repository's classes, and the open-repository dialog
// that asks for a plug-in's connection fields.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using Bentley.EC.Persistence.Query;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;
using Bentley.ECSystem.Repository;
using Bentley.ECSystem.Session;

namespace Bentley.UI.Controls.WinForms
    {
    public struct NMHDR
        {
        public IntPtr hwndFrom;
        public IntPtr idFrom;
        public int code;
        }

    public class BorderedPanel : Panel
        {
        public Color BorderTopColor { get; set; }
        public Color BorderBottomColor { get; set; }
        public Color BorderLeftColor { get; set; }
        public Color BorderRightColor { get; set; }
        public uint BorderTopWidth { get; set; }
        public uint BorderBottomWidth { get; set; }
        public uint BorderLeftWidth { get; set; }
        public uint BorderRightWidth { get; set; }

        protected override void OnPaint (PaintEventArgs e)
            {
            base.OnPaint (e);
            Rectangle r = ClientRectangle;
            Draw (e.Graphics, BorderTopColor, BorderTopWidth, new Rectangle (r.Left, r.Top, r.Width, (int)BorderTopWidth));
            Draw (e.Graphics, BorderBottomColor, BorderBottomWidth, new Rectangle (r.Left, r.Bottom - (int)BorderBottomWidth, r.Width, (int)BorderBottomWidth));
            Draw (e.Graphics, BorderLeftColor, BorderLeftWidth, new Rectangle (r.Left, r.Top, (int)BorderLeftWidth, r.Height));
            Draw (e.Graphics, BorderRightColor, BorderRightWidth, new Rectangle (r.Right - (int)BorderRightWidth, r.Top, (int)BorderRightWidth, r.Height));
            }

        private static void Draw (Graphics g, Color color, uint width, Rectangle area)
            {
            if (width > 0)
                using (Brush brush = new SolidBrush (color))
                    g.FillRectangle (brush, area);
            }
        }
    }

namespace Bentley.ECObjects.UI
    {
    public class ECPropertyValueChangedEventArgs : EventArgs
        {
        public ECPropertyValueChangedEventArgs (IECPropertyValue value) { PropertyValue = value; }
        public IECPropertyValue PropertyValue { get; private set; }
        }

    public class ECArrayCountChangedEventArgs : EventArgs { }

    public class PropertyCategory
        {
        public PropertyCategory (string name, string displayLabel, string description, int priority, bool expand)
            {
            Name = name;
            DisplayLabel = displayLabel;
            Priority = priority;
            }
        public string Name { get; private set; }
        public string DisplayLabel { get; private set; }
        public int Priority { get; private set; }
        }

    /// <summary>A grid of the properties of the instances in its set (one row a property), their values editable.</summary>
    public class ECPropertyPane : UserControl
        {
        private static readonly Dictionary<IECProperty, PropertyCategory> s_categories = new Dictionary<IECProperty, PropertyCategory> ();
        private readonly DataGridView m_grid = new DataGridView ();
        private readonly List<IECPropertyValue> m_rows = new List<IECPropertyValue> ();

        public ECPropertyPane (ECInstanceListSet instanceListSet, object arg1, object arg2, object arg3, bool arg4, bool arg5, bool arg6, object arg7, int labelWidth)
            {
            m_grid.Dock = DockStyle.Fill;
            m_grid.AllowUserToAddRows = m_grid.AllowUserToDeleteRows = false;
            m_grid.RowHeadersVisible = false;
            m_grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill;
            m_grid.Columns.Add ("Property", "Property");
            m_grid.Columns.Add ("Value", "Value");
            m_grid.Columns[0].ReadOnly = true;
            m_grid.Columns[0].Width = labelWidth;
            m_grid.CellEndEdit += OnCellEndEdit;
            Controls.Add (m_grid);
            SetInstanceListSet (instanceListSet);
            }

        public ECInstanceListSet InstanceListSet { get; private set; }

        public static PropertyCategory CreateCategory (string name, string displayLabel, string description, int priority, bool expand)
            {
            return new PropertyCategory (name, displayLabel, description, priority, expand);
            }

        public static void SetCategory (IECProperty property, PropertyCategory category) { s_categories[property] = category; }

        public void SetInstanceListSet (ECInstanceListSet set)
            {
            InstanceListSet = set ?? new ECInstanceListSet ();
            RefreshProperties ();
            }

        public void RefreshProperties ()
            {
            m_grid.Rows.Clear ();
            m_rows.Clear ();
            foreach (IECInstance instance in InstanceListSet.SelectMany (l => l))
                foreach (IECProperty property in instance.ClassDefinition)
                    {
                    IECPropertyValue value = instance.FindPropertyValue (property.Name, true, true, false);
                    PropertyCategory category;
                    string label = property.DisplayLabel ?? property.Name;
                    if (s_categories.TryGetValue (property, out category))
                        label = category.DisplayLabel + ": " + label;
                    m_rows.Add (value);
                    m_grid.Rows.Add (label, value.StringValue);
                    }
            }

        public void SelectProperty (string className, string propertyName)
            {
            int index = m_rows.FindIndex (v => v.Instance.ClassDefinition.Name == className && v.Property.Name == propertyName);
            if (index >= 0)
                m_grid.CurrentCell = m_grid.Rows[index].Cells[1];
            }

        private void OnCellEndEdit (object sender, DataGridViewCellEventArgs e)
            {
            if (e.RowIndex >= 0 && e.RowIndex < m_rows.Count)
                m_rows[e.RowIndex].StringValue = Convert.ToString (m_grid.Rows[e.RowIndex].Cells[1].Value);
            }
        }
    }

namespace Bentley.EC.Controls
    {
    /// <summary>The generic query dialog: pick classes of the repository's schemas to search.</summary>
    public class QueryForm : Form
        {
        private readonly CheckedListBox m_classes = new CheckedListBox ();
        private readonly CheckBox m_polymorphic = new CheckBox ();

        public QueryForm (RepositoryConnection connection) : this (connection, null, null) { }

        public QueryForm (RepositoryConnection connection, ECQuery initialQuery) : this (connection, initialQuery, null) { }

        public QueryForm (RepositoryConnection connection, ECQuery initialQuery, IECClass[] allowedClasses)
            {
            Text = "Query";
            Size = new Size (360, 420);
            IEnumerable<IECClass> classes = allowedClasses ?? ((Bentley.EC.Persistence.SchemaContext)Bentley.EC.Persistence.PersistenceServiceFactory.GetService ().GetSchemaContext (connection)).Schemas.SelectMany (s => s.GetClasses ()).Where (c => !(c is IECRelationshipClass));
            foreach (IECClass ecClass in classes)
                m_classes.Items.Add (new ClassItem (ecClass), null != initialQuery && initialQuery.Classes.Any (c => c.Name == ecClass.Name));
            m_classes.SetBounds (10, 10, 320, 290);
            m_classes.CheckOnClick = true;
            m_polymorphic.Text = "Polymorphic";
            m_polymorphic.SetBounds (10, 305, 200, 24);
            m_polymorphic.Checked = null != initialQuery && initialQuery.SearchClasses.Any (s => s.IsPolymorphic);
            Button ok = new Button { Text = "OK", DialogResult = DialogResult.OK };
            ok.SetBounds (170, 340, 75, 25);
            Button cancel = new Button { Text = "Cancel", DialogResult = DialogResult.Cancel };
            cancel.SetBounds (255, 340, 75, 25);
            Controls.AddRange (new Control[] { m_classes, m_polymorphic, ok, cancel });
            AcceptButton = ok;
            CancelButton = cancel;
            }

        public CheckedListBox ClassList { get { return m_classes; } }

        /// <summary>The query over the checked classes; null when none is checked.</summary>
        public ECQuery Query
            {
            get
                {
                if (0 == m_classes.CheckedItems.Count)
                    return null;
                ECQuery query = new ECQuery ();
                foreach (ClassItem item in m_classes.CheckedItems)
                    query.SearchClasses.Add (new SearchClass (item.Class, m_polymorphic.Checked));
                return query;
                }
            }

        private class ClassItem
            {
            public ClassItem (IECClass ecClass) { Class = ecClass; }
            public IECClass Class { get; private set; }
            public override string ToString () { return (null == Class.Schema ? "" : Class.Schema.Name + ":") + Class.Name; }
            }
        }

    /// <summary>Opens a repository of a plug-in, asking for its connection fields when needed.</summary>
    public class OpenRepositoryControl : IDisposable
        {
        public ECSession Session { get; set; }

        public RepositoryConnection Open (string ecPluginID, bool readOnly, string location, ConnectionInfo connectionInfo, bool attemptOpenBeforeDialog, bool showOnlyAccessDeniedErrors)
            {
            RepositoryIdentifier identifier = new RepositoryIdentifier (ecPluginID, location, null, "", "");
            RepositoryConnectionService service = RepositoryConnectionServiceFactory.GetService ();
            if (attemptOpenBeforeDialog)
                {
                try { return service.Open (Session, identifier, connectionInfo, null); }
                catch (Exception) { }
                }
            ConnectionFormatInfo format = service.GetConnectionFormat (Session, ecPluginID, true, null);
            if (null == format)
                return null;
            using (Form form = new Form { Text = "Open repository", Size = new Size (380, 90 + 30 * format.Fields.Length), FormBorderStyle = FormBorderStyle.FixedDialog })
                {
                List<TextBox> boxes = new List<TextBox> ();
                for (int ii = 0; ii < format.Fields.Length; ii++)
                    {
                    ConnectionFormatFieldInfo field = format.Fields[ii];
                    Label label = new Label { Text = field.DisplayName };
                    label.SetBounds (10, 12 + 30 * ii, 110, 20);
                    string value = null == connectionInfo ? null : connectionInfo.GetFieldValue (field.ID);
                    TextBox box = new TextBox { Text = value ?? (field.ID == "Location" ? location : ""), UseSystemPasswordChar = field.Masked };
                    box.SetBounds (125, 10 + 30 * ii, 230, 20);
                    form.Controls.Add (label);
                    form.Controls.Add (box);
                    boxes.Add (box);
                    }
                Button ok = new Button { Text = "OK", DialogResult = DialogResult.OK };
                ok.SetBounds (200, 15 + 30 * format.Fields.Length, 75, 25);
                Button cancel = new Button { Text = "Cancel", DialogResult = DialogResult.Cancel };
                cancel.SetBounds (280, 15 + 30 * format.Fields.Length, 75, 25);
                form.Controls.Add (ok);
                form.Controls.Add (cancel);
                form.AcceptButton = ok;
                form.CancelButton = cancel;
                if (DialogResult.OK != form.ShowDialog ())
                    return null;
                ConnectionInfo entered = new ConnectionInfo
                    {
                    Fields = format.Fields.Select ((f, i) => new ConnectionFieldInfo (f.ID, boxes[i].Text)).ToArray ()
                    };
                return service.Open (Session, new RepositoryIdentifier (ecPluginID, entered.GetFieldValue ("Location") ?? location, null, "", ""), entered, null);
                }
            }

        public void Dispose () { }
        }
    }

namespace Bentley.EC.Controls.Diff
    {
    internal static class NsMarker { }
    }
