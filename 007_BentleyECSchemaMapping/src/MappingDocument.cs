/*
 * Writes and reads an XML document that holds an ECSchemaMap and, optionally, database structure
 * under a root element carrying a version attribute. Saving builds an indented writer on the
 * stream, opens the root with its version, writes the mapping and then the databases, and closes
 * the root and the writer. Loading builds a reader on the stream and walks its elements, acting by
 * name: the root checks the version, the mapping element reads and checks the schema name, and the
 * database element fills the caller's collection. The reader, writer and stream sit in fields
 * shared by the helper methods.
 */
using System;
using System.IO;
using System.Xml;
using System.Xml.Serialization;
using Bentley.EC.Persistence;
using Bentley.EC.Persistence.Operators;
using Bentley.EC.Persistence.Query;
using Bentley.EC.DBStructure;
using System.Globalization;
using Bentley.Exceptions;
using System.IO.Compression;
using ECSchemaMapping;


namespace Bentley.EC.SchemaMapping
{
    [System.CLSCompliant(false)]
    public class MappingDocument
    {
        private XmlTextWriter mWriter;
        private XmlTextReader mReader;
        private Stream mStream;

        /// <summary>
        /// These names are used both when writing and in the switch when reading, so changing one
        /// changes the file format and older files stop matching.
        /// </summary>
        private struct mXmlNodes
        {
            public const string XmlRoot = "MappingDocument";
            public const string ECSchemaMap = "ECSchemaMap";
            public const string DatabaseSchema = "DatabaseSchema";
        }

        private const string mVersionName = "version";

        /// <summary>
        /// CheckDocumentVersion demands exact string equality with this value, so any other version
        /// is rejected.
        /// </summary>
        private const string mVersionValue = "2.0";

        public void SaveDocument(Stream saveStream, ECSchemaMap schemaMap, DatabaseCollection databaseSchemas)
        {
            // The using block disposes the caller's stream once saving ends, so it cannot be
            // reused afterwards.
            using (saveStream)
            {
                InitWriter(saveStream);

                // StartDocument opens the root element that EndDocument closes, so the mapping and
                // database elements must be written between them.
                StartDocument();
                SaveMapping(schemaMap);
                SaveDatabaseSchema(databaseSchemas);
                EndDocument();
            }
        }


        private void SaveMapping(ECSchemaMap schemaMap)
        {
            mWriter.WriteStartElement(mXmlNodes.ECSchemaMap);
            schemaMap.WriteXml(mWriter);
            mWriter.WriteEndElement();
        }

       

        private void SaveDatabaseSchema(DatabaseCollection databaseSchemas)
        {
            // A null or empty collection writes no DatabaseSchema element, and loading such a file
            // leaves the caller's collection untouched.
            if (databaseSchemas != null && databaseSchemas.Count > 0)
            {
                mWriter.WriteStartElement(mXmlNodes.DatabaseSchema);

                foreach (Database database in databaseSchemas)
                {
                    // The serializer is built for each database's runtime type, so derived types
                    // are written with their own members.
                    XmlSerializer serializer = new XmlSerializer(database.GetType());
                    serializer.Serialize(this.mWriter, database);
                }
                mWriter.WriteEndElement();
            }
        }


        private void StartDocument()
        {
            mWriter.WriteStartDocument();
            mWriter.WriteStartElement(mXmlNodes.XmlRoot);
            mWriter.WriteStartAttribute(mVersionName, null);
            mWriter.WriteString(mVersionValue);
            mWriter.WriteEndAttribute();
        }

        private void EndDocument()
        {
            mWriter.WriteEndElement();
            // Closing the writer flushes it and also closes the underlying stream.
            mWriter.Close();
        }

        private void InitWriter(Stream stream)
        {
            // A null encoding makes the writer emit UTF-8.
            mWriter = new XmlTextWriter(stream, null);
            mWriter.Formatting = Formatting.Indented;
            mWriter.IndentChar = '\t';
            mWriter.Indentation = 1;
        }

        public void LoadDocument(Stream loadStream, string schemaName, string schemaVersion, out ECSchemaMap schemaMap, DatabaseCollection database)
        {
            // Stays null if the document has no ECSchemaMap element.
            schemaMap = null;
            using(loadStream)
            {   
                InitReader(loadStream);

                while (mReader.Read())
                {
                    // MoveToContent skips whitespace, comments and similar nodes so that the
                    // switch sees elements.
                    mReader.MoveToContent();
                    if (mReader.NodeType == XmlNodeType.Element)
                    {
                        switch (mReader.Name)
                        {
                            // Element names not listed here are ignored.
                            case mXmlNodes.XmlRoot:
                                CheckDocumentVersion();
                                break;
                            case mXmlNodes.ECSchemaMap:
                                LoadMapping(schemaName, out schemaMap);
                                break;
                            case mXmlNodes.DatabaseSchema:
                                LoadDatabaseSchema(database);
                                break;
                        }
                    }
                }
            }
        }

        private void CheckDocumentVersion()
        {
            string attribute = mReader.GetAttribute(mVersionName);
            // A missing attribute yields null, which also fails the comparison and shows as empty
            // in the message.
            if (attribute != mVersionValue)
            {
                throw new NotSupportedException(
                    string.Format(CultureInfo.InvariantCulture, LocalizedStrings.DocumentFormatIsNotSupportedCurrentlySupportedFormatIs0ButMappingDocumentFormatIs1, mVersionValue, attribute)
                    );
            }
        }


        private void LoadMapping(string schemaName, out ECSchemaMap schemaMap)
        {
            schemaMap = new ECSchemaMap();
            schemaMap.ReadXml(mReader);

            // Must match exactly, and the out value is reset to null before throwing.
            if (schemaMap.ECSchemaFullName != schemaName)
            {
                string error = string.Format(CultureInfo.InvariantCulture, LocalizedStrings.SchemaNameInMappingFileIsNotEqualToSchemaNameInFilenameSchemaNameInFile0SchemaNameInFilename1, schemaMap.ECSchemaFullName, schemaName);
                schemaMap = null;
                throw new Exception(error);
            }

        }

        private void LoadDatabaseSchema(DatabaseCollection databaseSchemas)
        {
            // With no collection, nothing is read here, and the main loop walks past the child
            // elements because their names match no case.
            if (databaseSchemas == null)
            {
                return;
            }
            try
            {
                // Steps past the DatabaseSchema start tag, then reads one Database per child until
                // the reader stops on the DatabaseSchema end tag; two children give two Add calls.
                mReader.Read();
                mReader.MoveToContent();
                while (mReader.Name != mXmlNodes.DatabaseSchema)
                {
                    Database database = new Database();
                    database.ReadXml(mReader);
                    databaseSchemas.Add(database);
                    mReader.Read();
                    mReader.MoveToContent();

                }
            }
            catch (Exception ex)
            {
                string error = string.Format(CultureInfo.InvariantCulture, LocalizedStrings.ExceptionOccuredWhileDeserializingMappingFromAFileItIsPossibleThatTheMappingContainsDatabaseStructureInOldFormatItIsNotPossibleToConvertItToNewFormatSoItWillBeClearedPleasePerformLoadingOfDatabaseStructureOnceAgainExceptionMessage0, ex.Message);
                // The file name is appended only when the stream is a FileStream.
                if (mStream != null && mStream is FileStream)
                {
                    error = error + LocalizedStrings.File + (mStream as FileStream).Name;
                }
                throw new OldDatabaseStructureException(error);
            }
        }


        private void InitReader(Stream stream)
        {
            mReader = new XmlTextReader(stream);
            // A null resolver keeps the reader from fetching external resources such as DTDs.
            mReader.XmlResolver = null;
            // Kept so the error path in LoadDatabaseSchema can name the file.
            mStream = stream;
        }
    }
}
