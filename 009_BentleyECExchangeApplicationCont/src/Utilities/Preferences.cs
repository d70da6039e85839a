using System;
using System.Globalization;
using System.IO;
using System.Windows.Forms;
using System.Xml;

namespace Bentley.ECExchangeApplication.Utilities
    {
    /// <summary>
    /// Per-user settings kept in an XML file: attributes on elements addressed by a path such as
    /// "//appSettingsEx/WindowLayouts/Name", and the state (bounds, splitter distances) of controls.
    /// </summary>
    public class Preferences
        {
        private const string ROOT = "appSettingsEx";
        private const string SEPARATOR = ";";
        private readonly string m_path;
        private readonly XmlDocument m_document = new XmlDocument ();

        private Preferences (string path)
            {
            m_path = path;
            try
                {
                if (File.Exists (path))
                    m_document.Load (path);
                }
            catch (XmlException)
                {
                }
            if (null == m_document.DocumentElement)
                m_document.AppendChild (m_document.CreateElement (ROOT));
            }

        public static Preferences GetXmlConfig (string path)
            {
            return new Preferences (path);
            }

        private XmlElement GetElement (string xpath, bool create)
            {
            XmlElement element = m_document.DocumentElement;
            foreach (string part in xpath.Split (new char[] { '/' }, StringSplitOptions.RemoveEmptyEntries))
                {
                if (part == ROOT && element == m_document.DocumentElement)
                    continue;
                string name = XmlConvert.EncodeLocalName (part);
                XmlElement child = element[name];
                if (null == child)
                    {
                    if (!create)
                        return null;
                    child = (XmlElement)element.AppendChild (m_document.CreateElement (name));
                    }
                element = child;
                }
            return element;
            }

        public string GetAttribute (string xpath, string attribute)
            {
            XmlElement element = GetElement (xpath, false);
            return (null == element || !element.HasAttribute (attribute)) ? null : element.GetAttribute (attribute);
            }

        public void SetAttribute (string xpath, string attribute, string value)
            {
            GetElement (xpath, true).SetAttribute (attribute, value);
            Save ();
            }

        public string[] GetStringArrayAttribute (string xpath, string attribute)
            {
            string value = GetAttribute (xpath, attribute);
            return null == value ? null : value.Split (new string[] { SEPARATOR }, StringSplitOptions.None);
            }

        public void SetStringArrayAttribute (string xpath, string attribute, string[] values)
            {
            SetAttribute (xpath, attribute, string.Join (SEPARATOR, values));
            }

        public void LoadControlState (string name, Control control)
            {
            LoadControlState (name, control, false, false);
            }

        public void SaveControlState (string name, Control control)
            {
            SaveControlState (name, control, false, false);
            }

        /// <summary>Restores the location and/or size saved for the control, and a splitter's distance.</summary>
        public void LoadControlState (string name, Control control, bool location, bool size)
            {
            string xpath = name + "/" + control.Name;
            int value;
            if (location && TryGet (xpath, "X", out int x) && TryGet (xpath, "Y", out int y))
                control.Location = new System.Drawing.Point (x, y);
            if (size && TryGet (xpath, "Width", out int w) && TryGet (xpath, "Height", out int h) && w > 0 && h > 0)
                control.Size = new System.Drawing.Size (w, h);
            SplitContainer split = control as SplitContainer;
            if (null != split && TryGet (xpath, "SplitterDistance", out value) && value > 0)
                {
                try { split.SplitterDistance = value; }
                catch (InvalidOperationException) { }
                }
            }

        public void SaveControlState (string name, Control control, bool location, bool size)
            {
            XmlElement element = GetElement (name + "/" + control.Name, true);
            Form form = control as Form;
            System.Drawing.Rectangle bounds = (null != form && form.WindowState != FormWindowState.Normal) ? form.RestoreBounds : control.Bounds;
            if (location)
                {
                element.SetAttribute ("X", bounds.X.ToString (CultureInfo.InvariantCulture));
                element.SetAttribute ("Y", bounds.Y.ToString (CultureInfo.InvariantCulture));
                }
            if (size)
                {
                element.SetAttribute ("Width", bounds.Width.ToString (CultureInfo.InvariantCulture));
                element.SetAttribute ("Height", bounds.Height.ToString (CultureInfo.InvariantCulture));
                }
            SplitContainer split = control as SplitContainer;
            if (null != split)
                element.SetAttribute ("SplitterDistance", split.SplitterDistance.ToString (CultureInfo.InvariantCulture));
            Save ();
            }

        private bool TryGet (string xpath, string attribute, out int value)
            {
            return Int32.TryParse (GetAttribute (xpath, attribute), NumberStyles.Integer, CultureInfo.InvariantCulture, out value);
            }

        private void Save ()
            {
            try
                {
                Directory.CreateDirectory (Path.GetDirectoryName (Path.GetFullPath (m_path)));
                m_document.Save (m_path);
                }
            catch (IOException)
                {
                }
            catch (UnauthorizedAccessException)
                {
                }
            }
        }
    }
