/*
 * Lets a user edit, in a modal dialog, an EC property value that holds a query as XML text.
 * EditValue parses the stored text with stringToECQuery and opens a QueryForm on
 * ECReportServer.Instance.Connection, seeded with that query or blank when there is none. On OK it
 * turns a select-all flag into explicit properties, then writes the query back to XML with
 * ecQueryToString. On any other result the stored text is returned as it was.
 */
using System;
using System.ComponentModel;
using System.Drawing.Design;
using System.IO;
using System.Security.Permissions;
using System.Windows.Forms;
using System.Globalization;
using System.Xml;

using Bentley.EC.Controls;
using Bentley.EC.Persistence;
using Bentley.EC.Persistence.Query;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;
using Bentley.ECObjects.UI;

namespace Bentley.EC.ReportingServices.UI
{
    public class EditQuery : ECPropertyUITypeEditor
    {
        public override Object EditValue (ITypeDescriptorContext context, IServiceProvider provider, Object value,
                                          IECPropertyValue propertyValue, ECEnumerablePropertyDescriptor propertyDescriptor)
        {
            // Without an owning instance no dialog opens and the incoming value is returned
            // unchanged.
            if (propertyValue.Instance != null)
            {
                string queryString = string.Empty;
                ECQuery query = null;
                
                // convert stored string to query object
                if (!propertyValue.IsNull)
                {
                    queryString = propertyValue.StringValue;
                    string errorMessage = string.Empty;
                    // The error message is dropped here, so text that fails to parse just opens an
                    // empty form.
                    query = stringToECQuery(queryString, out errorMessage);
                }

                QueryForm queryForm = null;
                if (query != null)
                {
                    queryForm = new QueryForm(ECReportServer.Instance.Connection, query);
                }
                else
                {
                    queryForm = new QueryForm(ECReportServer.Instance.Connection);
                }

                DialogResult result = queryForm.ShowDialog();

                if (result == DialogResult.OK)
                {
                    // check editor for Select All Propeties.                   
                    ECQuery queryToStringify = queryForm.Query;
                    
                    //For selectAllProperties checked
                    ClearSelectAllPropertiesCheck(ref queryToStringify);

                    value = (object)ecQueryToString(queryToStringify);
                }
                else
                {
                    // Cancelling restores the stored text, and a null value stays null instead of
                    // becoming an empty string.
                    value = propertyValue.IsNull ? null : queryString;
                }
            }

            return value;
        }

        public override Boolean GetPaintValueSupported (ITypeDescriptorContext context, IECPropertyValue propertyValue,
                                                          ECEnumerablePropertyDescriptor propertyDescriptor)
        {
            // No preview is drawn in the property grid, which is why PaintValue below does
            // nothing.
            return false;
        }

        public override void PaintValue (PaintValueEventArgs args, IECPropertyValue propertyValue, ECEnumerablePropertyDescriptor propertyDescriptor)
        {
        }

        [PermissionSet(SecurityAction.LinkDemand, Name = "FullTrust")]
        public override UITypeEditorEditStyle GetEditStyle(ITypeDescriptorContext context)
        {
            // Modal style makes the property grid show a button that opens the editor through
            // EditValue.
            return UITypeEditorEditStyle.Modal;
        }

        private static string ecQueryToString(ECQuery query)
        {
            string ecQueryAsString = string.Empty;
            
            if (query != null)
            {
                // Invariant culture keeps the written XML the same whatever the user's locale; a
                // null query skips this and yields an empty string.
                StringWriter stringWriter = new StringWriter(CultureInfo.InvariantCulture);
                XmlTextWriter xmlTextWriter = new XmlTextWriter(stringWriter);
                query.WriteXml(xmlTextWriter, null);

                ecQueryAsString = stringWriter.ToString();
            }
            return ecQueryAsString;
        }

        private static ECQuery stringToECQuery(string queryString, out string errorMessage)
        {
            ECQuery ecQuery = null;

            errorMessage = string.Empty;
            try
            {
                // Null or empty text returns null without an error message.
                if (!String.IsNullOrEmpty(queryString))
                {
                    ecQuery = new ECQuery();

                    StringReader stringReader = new StringReader(queryString);
                    XmlReader reader = XmlReader.Create (stringReader);

                    Bentley.Collections.IExtendedParameters parameters = Bentley.Collections.ExtendedParameters.Create();

                    // Puts the report server connection into the parameters handed to the
                    // deserializer.
                    Bentley.Collections.NamedValueAccessor<Bentley.ECSystem.Repository.RepositoryConnectionAccessor, Bentley.ECSystem.Repository.RepositoryConnection>.SetIn(parameters, ECReportServer.Instance.Connection);

                    // This replaces the ECQuery created above; if the result is not an ECQuery the
                    // cast throws and the catch below returns null.
                    ecQuery =  (ECQuery) Bentley.Serialization.DynamicXmlSerializer.Deserialize(reader, parameters);
                }
            }
            catch (Exception e)
            {
                // Any failure, whether XML, deserialization or cast, becomes a null result with
                // the exception text as the message.
                errorMessage = e.Message;
                return null;
            }
            return ecQuery;
        }

        /// <summary>
        /// UI Editors do not have control of how the query was initially built, and thus must 
        /// set flags that are important to the UI back to their original states. 
        /// </summary>
        private static void ClearSelectAllPropertiesCheck (ref ECQuery query)
        {          
            // When the flag is already false the query is left untouched.
            if (query.SelectClause.SelectAllProperties)
            {
                //Clear SelectAllProperties and show only required explicit property to be selected.
                query.SelectClause.SelectAllProperties = false;
                
                //Add class properties as required explicit property.
                for (int count = 0; count < query.SearchClasses.Count; count++)
                {

                    IECClass searchClass = query.SearchClasses[count].Class;
                    // Relationship classes are skipped, so only properties of the other search
                    // classes get added.
                    if (!(searchClass is IECRelationshipClass))
                    {
                        foreach (IECProperty prop in searchClass)
                        {
                            // The Contains check prevents duplicates: if a class has properties A
                            // and B and A is already selected, only B is added.
                            if (!query.SelectClause.SelectedProperties.Contains(prop))
                            {
                                query.SelectClause.SelectedProperties.Add(prop);
                            }
                        }
                    }
                }
            }
        }
    }
}
