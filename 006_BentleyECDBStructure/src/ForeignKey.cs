using System;
using System.Collections;
using System.Xml;
using System.Collections.Specialized;


namespace Bentley.EC.DBStructure {
    /// <summary>
    /// Foreign key is conceptually an index on another table.
    /// Fk rule in this library is special branch of index - means there is often another index that covers fk rule but query
    /// on fk table is optimized on that index that is defined on child table of this fk
    /// </summary>
    [CLSCompliant(false)]
    public class ForeignKey : Key {

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="parentTable">Parent table this fk references</param>
        /// <param name="childTable">Table that holds the fk</param>
        /// <param name="name">Foreign key name</param>
        public ForeignKey(Table parentTable, Table childTable, string name) : base(childTable, name) {
            // The parent key shares the foreign key name with a "_PARENT" suffix, for example
            // "FK1" gives "FK1_PARENT".
            _parentKey = new Key(parentTable, name + "_PARENT");
            // Both rules start as RESTRICT until they are set or read.
            _updateRule = ForeignKeyRule.RESTRICT;
            _deleteRule = ForeignKeyRule.RESTRICT;
        }
        
        private Key _parentKey;

        /// <summary>
        /// Parent table referenced
        /// </summary>
        public Table ParentTable {
            get { return _parentKey.Table; }
            set { _parentKey.SetTable(value); }
        }
        /// <summary>
        /// Columns in the parent key
        /// </summary>
        public ColumnReferencesCollection ParentColumns {
            get {
                return _parentKey.Columns;
            }
        }
        /// <summary>
        /// Parent table reference.
        /// </summary>
        public Key PrentKey {
            get { return _parentKey; }
        }

        private ForeignKeyRule _updateRule;
        /// <summary> /// Rule on update on this fk </summary>
        public ForeignKeyRule UpdateRule {
            get {return _updateRule;}
            // Each set raises a change on the owning table, including the sets made while reading
            // XML.
            set { _updateRule = value; NotifyModified(); }
        }

        private ForeignKeyRule _deleteRule;
        /// <summary> /// Rule on delete on this fk </summary>
        public ForeignKeyRule DeleteRule {
            get { return _deleteRule; }
            set { _deleteRule = value; NotifyModified(); }
        }
        internal override void NotifyModified() {
            // A key without a table raises nothing.
            if (Table != null)
                Table.RaiseForeignKeyChanged(this);
        }

        protected internal override void WriteXml(XmlWriter writer) {
            // ParentTable and Table must both be set, or writing throws on the null name.
            writer.WriteAttributeString(_ParentTableAttr, ParentTable.Name);
            writer.WriteAttributeString(_ChildTableAttr, this.Table.Name);
            base.WriteXml(writer);
            if (ParentColumns.Count > 0) {
                writer.WriteStartElement(_ParentColumnReferencesTag);
                foreach (Column col in ParentColumns) {
                    writer.WriteStartElement(_ParentColumnRefTag);
                    writer.WriteAttributeString(_NameAttr, col.Name);
                    writer.WriteEndElement();
                }
                writer.WriteEndElement();
            }
            // The Rule element is always written, because reading requires it.
            writer.WriteStartElement(_RuleTag);
            writer.WriteAttributeString(_UpdateRuleAttr, UpdateRule.ToString());
            writer.WriteAttributeString(_DeleteRuleAttr, DeleteRule.ToString());
            writer.WriteEndElement();
        }
        private void ReadParentColumnReference(XmlReader reader) {
            _parentColumnNames.Add(XmlHelper.GetAttribute(reader, _NameAttr, true));
        }
        private void ReadParentColumnReferences(XmlReader reader) {
            XmlHelper.ReadConsecutiveOneNameTags(reader, _ParentColumnRefTag, new XmlHelper.ReadXmlDelegate(ReadParentColumnReference));
        }
        protected internal override void ReadXml(XmlReader reader) {
            // Only names are stored during the read; columns are resolved later in
            // BuildParentReferences, once every table is loaded.
            _parentTableName = XmlHelper.GetAttribute(reader, _ParentTableAttr, true);
            _parentColumnNames = new ArrayList(1);
            base.ReadXml(reader);
            XmlHelper.ReadOptionalTag(reader, _ParentColumnReferencesTag, new XmlHelper.ReadXmlDelegate(ReadParentColumnReferences), true);
            XmlHelper.CheckNodeName(reader, _RuleTag);
            // Enum.Parse takes enum names such as SET_NULL, not the SQL text that String2Rule
            // handles.
            UpdateRule = (ForeignKeyRule)Enum.Parse(typeof(ForeignKeyRule), XmlHelper.GetAttribute(reader, _UpdateRuleAttr, true));
            DeleteRule = (ForeignKeyRule)Enum.Parse(typeof(ForeignKeyRule), XmlHelper.GetAttribute(reader, _DeleteRuleAttr, true));
            XmlHelper.GoToNextTag(reader);
        }


        internal void BuildParentReferences() {
            // The lookup runs only after ReadXml has stored the parent table name and column
            // names.
            ParentTable = Table.Database.Tables[_parentTableName];
            StringCollection missingColumns = new StringCollection();

            // Every name is checked before throwing, so the exception lists all missing columns at
            // once.
            foreach (string name in _parentColumnNames) {
                if (ParentTable.Columns.Contains(name))
                    ParentColumns.Add(ParentTable.Columns[name]);
                else
                    missingColumns.Add(name);
            }
            if (missingColumns.Count > 0)
                throw new ForeignKeyBrokenParentColumnReferenceException(this, missingColumns);
        }

        private string _RuleTag = "Rule";
        private string _ParentTableAttr = "parentTable";
        private string _ParentColumnRefTag = "ParentColumnReference";
        private string _ParentColumnReferencesTag = "ParentColumnReferences";
        private string _ChildTableAttr = "childTable";
        private string _DeleteRuleAttr = "onDelete";
        private string _UpdateRuleAttr = "onUpdate";
        private string _parentTableName;
        private ArrayList _parentColumnNames;

        /// <summary>
        /// Validates if columns contained in this index are the same as the ones in parent table
        /// </summary>
        public void Validate() {
            if (_parentKey == null)
                throw new ForeignKeyException(this);
            if (ParentTable == null)
                throw new FKParentTalbeNotSetException(this);
            // Columns are matched by position, so both lists must be the same length and in the
            // same order.
            if (Columns.Count != ParentColumns.Count)
                throw new ForeignKeyCollectionsDifferentSizeException(this);
            ArrayList errors = new ArrayList();
            // Each mismatch records the position of that column, for example 1 when the second
            // pair differs.
            for (int ii = 0; ii < Columns.Count; ii++) {
                if (!ColumnType.Compare(Columns[ii].Type, ParentColumns[ii].Type))
                    errors.Add(ii);
            }
            if (errors.Count > 0)
                throw new ForeignKeyColumnTypeMismatchException(this, errors);
        }
        /// <summary>
        /// Converts string representing enum to enum. 
        /// </summary>
        /// <param name="sRule">string representing enum value as string</param>
        /// <returns></returns>
        public static ForeignKeyRule String2Rule(string sRule) {
            // Any text that is not matched, including null, gives RESTRICT.
            switch (sRule) {
            case "SET NULL": return ForeignKeyRule.SET_NULL;
            case "CASCADE": return ForeignKeyRule.CASCADE;
            default: return ForeignKeyRule.RESTRICT;
            }  
        }
    }
}
