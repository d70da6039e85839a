using System;
using System.IO;
using System.Xml;
using System.Resources;
using System.Globalization;
using System.Windows.Forms;

using Bentley.ECObjects;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;
using Bentley.ECObjects.ECObjectsException;
using Bentley.EC.Persistence;
using Bentley.EC.Persistence.Query;

namespace Bentley.EC.ReportingServices
{
    /// <summary>
    /// Utility for reading in a Query which is specified as a string
    /// </summary>
    internal static class XMLQueryReader
    {
        /// <summary>
        /// Reads in and returns a query from the xml string specified in the query_
        /// </summary>
        /// <param name="xmlQuery">xml string which specifies the query</param>
        /// <param name="reason">if the method returns null, reason may be set with an error msg</param>
        /// <returns>An  ECQuery if can parse xml specified</returns>
        public static ECQuery ReadQuery (string xmlQuery, out string reason)
        {
            ECQuery query = null;
            // The reason starts empty, so a caller that gets a query back also gets an empty
            // reason rather than null.
            reason = "";

            // The session may not be available, so use the CurrentCulture for string formatting
            CultureInfo culture = ECReportServer.Instance.Connection.Session != null ? ECReportServer.Instance.Connection.Session.Culture : CultureInfo.CurrentCulture;
            // LocalizedStrings.Culture is static, so this choice also applies to every later
            // lookup through LocalizedStrings, not just to the messages built here.
            LocalizedStrings.Culture = culture;

            // The caller must pass a non-null string. An empty one skips parsing, returns null and
            // sets the empty-query reason.
            if (xmlQuery.Length > 0)
            {
                // ReadXml fills this instance in place. Every failure path below replaces it with
                // null, so a partly read query is never returned.
                query = new ECQuery();

                StringReader stringReader = new StringReader(xmlQuery);
                XmlReader reader = XmlReader.Create (stringReader);

                Bentley.Collections.IExtendedParameters parameters = Bentley.Collections.ExtendedParameters.Create();

                // ReadXml receives the server's current connection through this parameter bag.
                Bentley.Collections.NamedValueAccessor<Bentley.ECSystem.Repository.RepositoryConnectionAccessor, Bentley.ECSystem.Repository.RepositoryConnection>.SetIn(parameters, ECReportServer.Instance.Connection);                    
                
                // The specific exceptions must be caught before Exception, or they would never be
                // reached. Each one picks a different localized prefix for the reason.
                try
                {
                    query.ReadXml(reader, parameters);
                }
                catch (XmlException ex)
                {
                    query = null;
                    // The reason is the prefix, a blank line, then the exception message, as in
                    // "<prefix>\n\n<message>".
                    reason = string.Format(culture, "{0}\n\n{1}", 
                                                        LocalizedStrings.InvalidXMLQuery, 
                                                        ex.Message);
                }
                catch (Bentley.Serialization.XmlFormatError ex)
                {
                    query = null;
                    reason = string.Format(culture, "{0}\n\n{1}",
                                                        LocalizedStrings.InvalidXMLQuery,
                                                        ex.Message);
                }
                catch (SchemaNotFound ex)
                {
                    query = null;
                    reason = string.Format(culture, "{0}\n\n{1}",
                                                        LocalizedStrings.InvalidQuery,
                                                        ex.Message);
                }
                catch (Exception ex)
                {
                    query = null;
                    reason = string.Format(culture, "{0}\n\n{1}",
                                                        LocalizedStrings.InvalidQueryCaption,
                                                        ex.Message);
                }

            }
            else
            {
                reason = string.Format(culture, "{0}\n\nQuery is empty.", 
                                                    LocalizedStrings.InvalidXMLQuery);
            }

            // A null result always comes with a non-empty reason, and a query always comes with an
            // empty one.
            return query;
        }
    }
}
