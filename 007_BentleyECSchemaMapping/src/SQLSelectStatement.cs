/*
 * Extends the SQL statement map with an auto-construction section made of inner-join pairs and an
 * optional where clause, and reads and writes that section as XML. The base class's WriteXml and
 * ReadXml call the two overridden hooks between the mode attribute and the Manual element, so the
 * Auto element always comes before Manual. Join names are upper-cased and trimmed when read, while
 * the where text is kept exactly as read.
 */
using Bentley.EC.DBStructure;
using System;
using System.Globalization;
using System.Xml;

namespace Bentley.EC.SchemaMapping
    {
    [CLSCompliant(false)]
    public class SQLSelectStatement : SQLStatementMap
        {
        private const string _csInnerJoin = "InnerJoin";
        private const string _csWhere = "Where";
        private const string _csFirst = "first";
        private const string _csSecond = "second";

        private readonly InnerJoinsCollection _innerJoinsCollection = new InnerJoinsCollection();

        private string _where;

#region Properties

        public InnerJoinsCollection InnerJoins
            {
            get
                {
                return _innerJoinsCollection;
                }
            }

        public string Where
            {
            get
                {
                return _where;
                }
            set
                {
                _where = value;
                }
            }

        public override bool Empty
            {
            get
                {
                // A statement counts as empty only when the base has Auto mode with no manual text
                // and there are also no joins and no where clause; any one of these makes it
                // non-empty.
                return base.Empty && InnerJoins.Count == 0 && string.IsNullOrEmpty(Where);
                }
            }

#endregion Properties

#region Methods

        public override void Clear()
            {
            base.Clear();
            InnerJoins.Clear();
            Where = null;
            }

        protected override void WriteAutoSectionXml(XmlWriter writer)
            {
            // With nothing to write, no Auto element is emitted at all, and the base ReadXml then
            // simply finds no Auto element and skips this section.
            if (InnerJoins.Count == 0 && String.IsNullOrEmpty(Where))
                return;

            writer.WriteStartElement(_csAuto);

            foreach (InnerJoinElement innerElement in _innerJoinsCollection)
                {
                writer.WriteStartElement(_csInnerJoin);
                writer.WriteAttributeString(_csFirst, innerElement.First.FullName);
                writer.WriteAttributeString(_csSecond, innerElement.Second.FullName);
                writer.WriteEndElement();
                }

            if (!String.IsNullOrEmpty(_where))
                {
                writer.WriteStartElement(_csWhere);
                writer.WriteString(_where);
                writer.WriteEndElement();
                }
            writer.WriteEndElement();
            }

        protected override void ReadAutoSectionXml(XmlReader reader)
            {
            // Each pass advances one node and skips whitespace; the loop ends on the closing Auto
            // tag or at end of input.
            while (!reader.EOF)
                {
                // skip past the auto element
                reader.Read();
                reader.MoveToContent();
                if (reader.NodeType == XmlNodeType.EndElement)
                    break;

                if (reader.LocalName == _csInnerJoin)
                    {
                    InnerJoinElement innerElement = new InnerJoinElement();

                    // Join names are normalized to invariant upper case and then trimmed, so "
                    // dbo.Parts " becomes "DBO.PARTS".
                    innerElement.First.FullName = XmlHelper.GetAttribute(reader, _csFirst, true).ToUpper(System.Globalization.CultureInfo.InvariantCulture).Trim();
                    innerElement.Second.FullName = XmlHelper.GetAttribute(reader, _csSecond, true).ToUpper(System.Globalization.CultureInfo.InvariantCulture).Trim();

                    _innerJoinsCollection.Add(innerElement);
                    }

                // Checked separately rather than with else, so the element name is re-examined
                // after the join branch.
                if (reader.LocalName == _csWhere)
                    {
                    _where = reader.ReadString();
                    }
                }
            // Steps past the closing Auto tag so the base ReadXml lands on the following Manual
            // element, if there is one.
            reader.Read();
            reader.MoveToContent();
            }
#endregion Methods
        }
    }
