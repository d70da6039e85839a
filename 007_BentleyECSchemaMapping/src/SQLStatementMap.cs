/*
 * Holds how a SQL statement is built, either automatically or from manually written text, and
 * serializes it as XML through IXmlSerializable. Subclasses supply the automatic part by
 * overriding the two virtual Auto hooks, which are empty here. Writing emits the mode attribute,
 * then the subclass Auto section, then a Manual element only when there is text. Reading clears
 * all state first, parses the mode, and then consumes an Auto element followed by a Manual
 * element, in that order.
 */
using Bentley.EC.DBStructure;
using System;
using System.Xml;
using System.Xml.Serialization;
using System.Xml.Schema;

namespace Bentley.EC.SchemaMapping
    {
    [CLSCompliant(false)]
    public class SQLStatementMap : IXmlSerializable
        {
        public enum ConstructMode
            {
            Auto,
            Manual
            }
        private const string _csMode = "mode";
        protected const string _csAuto = "Auto";
        private const string _csManual = "Manual";

        ConstructMode _mode;
        string _manualStatement;


#region Properties

        public ConstructMode Mode
            {
            get
                {
                return _mode;
                }
            set
                {
                _mode = value;
                }
            }

        public string ManualStatement
            {
            get
                {
                return _manualStatement;
                }
            set
                {
                _manualStatement = value;
                }
            }

        public virtual bool Empty
            {
            get
                {
                // A Manual-mode statement with no text is not empty, but an Auto one with no text
                // is.
                return Mode == ConstructMode.Auto && string.IsNullOrEmpty(_manualStatement);
                }
            }

#endregion Properties


#region methods

        public virtual void Clear()
            {
            _mode = ConstructMode.Auto;
            _manualStatement = null;
            }

        protected virtual void WriteAutoSectionXml(XmlWriter writer)
            {
            }

        protected virtual void ReadAutoSectionXml(XmlReader reader)
            {
            }

        public void WriteXml(XmlWriter writer)
            {
            // Writes the enum name, "Auto" or "Manual", which is the form that the Enum.Parse call
            // in ReadXml expects.
            writer.WriteAttributeString(_csMode, Mode.ToString());

            WriteAutoSectionXml(writer);

            if (!string.IsNullOrEmpty(_manualStatement))
                {
                writer.WriteStartElement(_csManual);
                writer.WriteString(_manualStatement);
                writer.WriteEndElement();
                }
            }

        public XmlSchema GetSchema()
            {
            return null;
            }

        public void ReadXml(XmlReader reader)
            {
            // Clear is virtual, so subclass content such as joins is reset too; without this call,
            // reading into an existing object would append to its old content.
            Clear();
            _mode = (ConstructMode)Enum.Parse(typeof(ConstructMode), XmlHelper.GetAttribute(reader, _csMode, true));

            // only the mode attribute is necessary for an empty statement..
            if (reader.IsEmptyElement)
                return;

            // Moves from the outer element onto its first child element.
            reader.Read();
            reader.MoveToContent();

            if (reader.LocalName == _csAuto)
                {
                ReadAutoSectionXml(reader);
                }

            if (reader.LocalName == _csManual)
                {
                // Reads the text, then steps past the closing Manual tag so the reader ends on the
                // following content.
                _manualStatement = reader.ReadString();
                reader.MoveToContent();
                reader.Read();
                reader.MoveToContent();
                }
            }

#endregion methods
        }
    }
