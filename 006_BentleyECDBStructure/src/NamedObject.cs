using System;
using System.Xml;
using System.ComponentModel;
using System.Drawing.Design;

namespace Bentley.EC.DBStructure
{
    /// <summary>
    /// Base structure element for database schemas. All schema objects that are identified by names 
    /// extend this class and also provide name change notification.
    /// </summary>
    /// @CompilerInternal@
    [CLSCompliant(false)]
    public class NamedObject
    {
        internal const string _NameAttr = "name";
        const string _DescriptionAttr = "description";

        string _name;       // name of the object - each name object within one parent should be uniquely identified by name
        string _description;
        bool _updating;

        /// <summary>
        /// Event triggered when the name of the NamedObject changes.
        /// </summary>
        public event NameChangedEventHandler NameChanged;

        /// <summary>
        /// Default contructor - gives the named object a name without a description.
        /// </summary>
        /// <param name="name">The name of the object. Must be string.Empty (but not null) for objects that are non-unique, identified by other parameters, or the
        /// parent object has only one child of this type.</param>
        public NamedObject(string name)
            : this(name, string.Empty)
        {
        }

        /// <summary>
        /// Constructor with description
        /// </summary>
        /// <param name="name">The name of the object. Must be string.Empty (but not null) for objects that are non-unique, identified by other parameters, or the
        /// parent object has only one child of this type.</param>
        /// <param name="description">A human-readable description of the object.</param>
        public NamedObject(string name, string description)
        {
            Description = description;
            // Names are stored upper-case so lookups in NamedObjectCollection, which also
            // upper-case the key, match regardless of the case the caller used. A null name throws
            // here, before the Name setter runs.
            Name = name.ToUpper();
        }

        /// <summary>
        /// The name of the object as defined by the XML.
        /// </summary>
        [CategoryAttribute("Object"), DescriptionAttribute("Full name of the object" )]
        public string Name 
        { 
            get { return _name; }
            set 
            {
                // The old name is captured before the assignment so NameChanged listeners, such as
                // a collection's name index, can find the entry under its previous key.
                string oldName = _name;
                _name = value;
                // Null is allowed through the setter; only the constructor rejects it.
                if (_name != null)
                    _name = _name.ToUpper();
                // NameChanged fires even when the new name equals the old one after upper-casing.
                if (NameChanged != null)
                    NameChanged(this, new NameChangedEventArgs(this, oldName, _name));
                NotifyModified();
            } 
        }

        /// <summary>
        /// A human-readable description of the object.
        /// </summary>
        [CategoryAttribute("Object"), DescriptionAttribute("User-defined description")]
        public string Description
        {
            get { return _description; }
            set { _description = value; NotifyModified(); }
        }

        /// <summary>
        /// Set this property to true to suppress NotifyModified until the object
        /// is completely updated.
        /// </summary>
        [Browsable(false)]
        public bool Updating
        {
            get { return _updating; }
            // Going from true to false triggers one NotifyModified, so a batch of edits made while
            // Updating is true is reported once at the end.
            set 
            { 
                _updating = value;
                if (!this.Updating)
                    NotifyModified();
            }
        }

        /// <summary>
        /// Does nothing here. Derived types override it to forward changes to their owner, and
        /// their overrides are expected to honour Updating.
        /// </summary>
        internal virtual void NotifyModified() { }

        /// <summary>
        /// Sets the persistent data for this NamedObject. Should only be used from 
        /// code calls that are not interactive (i.e. from the persistency layer).
        /// </summary>
        /// <param name="reader">XML Reader to read instance data from</param>
        protected internal virtual void ReadXml(XmlReader reader)
        {
            // The name is read as a required attribute and the description as an optional one.
            // Both go through the setters, so a read raises NameChanged and NotifyModified like
            // any other edit.
            Name = XmlHelper.GetAttribute(reader, _NameAttr, true);
            Description = XmlHelper.GetAttribute(reader, _DescriptionAttr, false);
        }

        /// <summary>
        /// Write the NamedObject to the xml stream.  Used by persistency writer
        /// and undo command history.
        /// </summary>
        /// <param name="writer">The xml writer to write to.</param>
        protected internal virtual void WriteXml(XmlWriter writer)
        {
            writer.WriteAttributeString(_NameAttr, Name);
            // An empty or null description is left out entirely. Reading it back gives whatever
            // XmlHelper returns for a missing attribute, not necessarily the original value.
            if (!string.IsNullOrEmpty( Description))
                writer.WriteAttributeString(_DescriptionAttr, Description);
        }
    }
}
