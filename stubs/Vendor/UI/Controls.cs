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

namespace Bentley.ECObjects.Instance
    {
    public class ECArrayCountChangedEventArgs : EventArgs { }

    public delegate void ECArrayCountChangedHandler (object sender, ECArrayCountChangedEventArgs args);
    }

namespace Bentley.EC.Controls
    {
    public partial class QueryForm
        {
        /// <summary>The dialog offering only the allowed classes (a child query's related classes).</summary>
        public QueryForm (RepositoryConnection connection, ECQuery query, IECClass[] allowedClasses)
            : this (connection, query)
            {
            for (int ii = m_classList.Count - 1; ii >= 0; ii--)
                if (!allowedClasses.Any (c => c.Name == m_classList[ii].Name && (c.Schema == null || c.Schema.Name == m_classList[ii].Schema.Name)))
                    {
                    m_classList.RemoveAt (ii);
                    m_classes.Items.RemoveAt (ii);
                    }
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
                string connectionString = entered.GetFieldValue ("ConnectionString");
                try { return service.Open (Session, new RepositoryIdentifier (ecPluginID, entered.GetFieldValue ("Location") ?? (null != connectionString ? LocationOf (connectionString) : location), null, "", ""), entered, null); }
                catch (Exception e) { MessageBox.Show (e.Message, form.Text, MessageBoxButtons.OK, MessageBoxIcon.Error); return null; }
                }
            }

        /// <summary>The location a SQL plug-in's connection control shows for a connection string: the values of its server, database and user keys joined by ":".</summary>
        private static string LocationOf (string connectionString)
            {
            System.Data.Common.DbConnectionStringBuilder builder = new System.Data.Common.DbConnectionStringBuilder { ConnectionString = connectionString };
            string[] keys = { "Dsn", "Server", "Dbq", "HostName", "data source", "initial catalog", "Database", "user id", "Uid" };
            return String.Join (":", keys.Where (builder.ContainsKey).Select (k => builder[k].ToString ()).ToArray ()).ToLowerInvariant ();
            }

        public void Dispose () { }
        }
    }

namespace Bentley.ECObjects.UI
    {
    public partial class ECPropertyPane
        {
        private static readonly System.Collections.Generic.Dictionary<IECProperty, ECCategory> s_categories = new System.Collections.Generic.Dictionary<IECProperty, ECCategory> ();

        /// <summary>Puts the property under the category in every pane.</summary>
        public static void SetCategory (IECProperty property, ECCategory category) { s_categories[property] = category; }

        public void SetInstanceListSet (ECInstanceListSet instanceListSet)
            {
            m_instanceListSet = instanceListSet;
            RefreshAllPropertyGrids ();
            }
        }
    }
