using System;
using System.Xml;

namespace Bentley.EC.DBStructure {
    /// <summary>
    /// An index of a table: a key over some of its columns, unique or not.
    /// </summary>
    [CLSCompliant(false)]
    public class Index : Key {

        private const string _UniqueAttr = "unique";
        private bool _unique;

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="table">Parent table</param>
        /// <param name="name">Name of the index</param>
        public Index(Table table, string name) : base(table, name) {
        }

        /// <summary>
        /// True when no two rows may hold the same values in the index columns.
        /// </summary>
        public virtual bool Unique {
            get { return _unique; }
            set { _unique = value; NotifyModified(); }
        }

        internal override void NotifyModified() {
            if (Table != null && !Updating)
                Table.RaiseIndexChanged(this);
        }

        protected internal override void WriteXml(XmlWriter writer) {
            // The attribute goes before the base writes the column list.
            writer.WriteAttributeString(_UniqueAttr, XmlConvert.ToString(Unique));
            base.WriteXml(writer);
        }

        protected internal override void ReadXml(XmlReader reader) {
            string unique = XmlHelper.GetAttribute(reader, _UniqueAttr, false);
            Unique = unique != null && XmlConvert.ToBoolean(unique);
            base.ReadXml(reader);
        }
    }
}
