using System;
using System.Collections.Generic;
using System.Globalization;
using Bentley.ECObjects.Schema;
using Bentley.ECObjects.Instance;
using Bentley.EC.SQLAdapter;
using Bentley.ECObjects;
using Bentley.EC.SchemaMapping;

namespace Bentley.SQLECPlugin
{
	/// <summary>
	/// This class implements methods to convert SQLInstances to IECInstances and vice-versa.
	/// It also implments the ISQLInstanceConverter interface, which allows it to be used in
	/// those situations where an ISQLInstanceConverter is needed.
	/// </summary>
    public class SQLInstanceConverter : ISQLInstanceConverter
    {
        const string _relationshipInstanceIdDelimiter = ".";
        private readonly IECSchema _schema;
        private ModifyInstanceAfterSelect m_modifyInstanceAfterSelect;
        private ModifyInstanceBeforeCommit m_modifyInstanceBeforeCommit;

        public SQLInstanceConverter(IECSchema schema)
        {
            _schema = schema;
        }

        // Summary:
        //     Creates a new ECInstance from an SQLInstance.  This method is very similar to the
        //     non-query convert method, but never sets the instance propery on the SQLInstance.
        //     The Query processor should clone the SQLInstance and pass the clone to this 
        //     method. Then the SQLInstance.Instance method is set after the instantiation is 
        //     complete.
        //
        // Parameters:
        //   sqlInstance:
        //     Not null.
        //
        // Returns:
        //     Not null.
        //
        // Exceptions:
        //   System.ArgumentNullException:
        //     Thrown when a required parameter is null.
        //
        //   System.Exception:
        //     Thrown when the conversion failed.
        public virtual object FromSQLInstance(SQLInstance sqlInstance)
        {
            if (null == sqlInstance)
            {
                throw new System.ArgumentNullException("sqlInstance", "SQLInstance should not be null.");
            }

            if (null != m_modifyInstanceAfterSelect)
            {
                m_modifyInstanceAfterSelect(sqlInstance);
            }

            IECInstance instance = null;
            // A record with no class name yields null rather than an instance, so callers must
            // handle a null return.
            if (!string.IsNullOrEmpty(sqlInstance.ClassName))
            {
                IECClass ecClass = ECClassMap.GetClassByFullName(_schema, sqlInstance.SchemaName, sqlInstance.ClassName);
                if (null == ecClass)
                {
                    throw new System.Exception(
                        string.Format(CultureInfo.InvariantCulture, LocalizedStrings.Class0NotFoundInSchema, sqlInstance.ClassName));
                }
                instance = ecClass.CreateInstance();

                // A null ID stays null; a 33 to 40 character ID is rewritten in braced upper-case
                // GUID form, so IDs compare as strings.
                instance.InstanceId = FromSQLInstanceID(sqlInstance.ID);
                // An enabler is attached only when the record carries a name or label; otherwise
                // the instance keeps whatever enabler the class created.
                if (null != sqlInstance.Name || null != sqlInstance.Label)
                {
                    instance.Enabler = new InstanceEnabler();
                    if (null != sqlInstance.Name)
                    {
                        ((InstanceEnabler)instance.Enabler).Name = sqlInstance.Name.ToString();
                    }
                    if (null != sqlInstance.Label)
                    {
                        ((InstanceEnabler)instance.Enabler).DisplayLabel = sqlInstance.Label.ToString();
                    }
                }
                // Properties are copied after the ID is set so that a failure message can report
                // the instance ID.
                PropertiesAndExtendedDataFromSQLInstance(sqlInstance, instance);
            }

            return instance;
        }

        // Summary:
        //     Converts an IECInstance to an SQLInstance.
        //
        // Parameters:
        //   ecInstance:
        //     The instance to convert.
        //
        // Returns:
        //     The ECInstance converted to an SQLInstance.
        //
        // Exceptions:
        //   System.ArgumentNullException:
        //     Thrown when parameter ecInstance is null.
        //
        //   System.Exception:
        //     Thrown when the conversion failed.
        public virtual SQLInstance ToSQLInstance(object ecInstance)
        {
            if (null == ecInstance)
            {
                throw new System.ArgumentNullException("ecInstance", "ECInstance should not be null.");
            }

            // Relationship instances are also IECInstances, so this test must come before the cast
            // below or relationships lose their end points.
            if (ecInstance is IECRelationshipInstance)
            {
                return ToSQLRelationshipInstance(ecInstance);
            }

            IECInstance iecInstance = ecInstance as IECInstance;

            if (null != iecInstance)
            {
                SQLInstance result = new SQLInstance();
                PropertiesAndExtendedDataToSQLInstance(iecInstance, result);
                // Overwrites the ID already copied by PropertiesAndExtendedDataToSQLInstance;
                // ToSQLInstanceID returns the string unchanged.
                result.ID = ToSQLInstanceID(iecInstance.InstanceId);
                if (null != iecInstance.Enabler)
                {
                    result.Name = iecInstance.Enabler.Name;
                    result.Label = iecInstance.Enabler.DisplayLabel;
                }

                // Empty string when the class has no global ID specification or the value is null.
                result.GlobalIdSpecificationProperty = GetGlobalIdPropertyValue(iecInstance);

                // The hook runs last so it sees and may adjust the finished record, including ID,
                // name and label.
                if (null != m_modifyInstanceBeforeCommit)
                {
                    m_modifyInstanceBeforeCommit(result);
                }

                return result;
            }
            
            throw new SQLInstanceConverterException(string.Format(
                CultureInfo.InvariantCulture, LocalizedStrings.SQLInstanceConverterIsDesignedToConvertIECInstances, ecInstance.GetType().Name));
        }

        // Summary:
        //     Creates a new ECRelationshipInstance from an SQLRelationshipInstance. This method is very 
        //     similar to the non-query convert method, but never sets the instance propery on the 
        //     SQLInstance.The Query processor should clone the SQLInstance and pass the clone to this 
        //     method. Then the SQLInstance.Instance method is set after the instantiation is complete.
        //
        // Parameters:
        //   sqlInstance:
        //     Not null.
        //
        // Returns:
        //     Not null.
        //
        // Exceptions:
        //   System.ArgumentNullException:
        //     Thrown when a required parameter is null.
        //
        //   System.Exception:
        //     Thrown when the conversion failed.
        public virtual object FromSQLRelationshipInstance(SQLRelationshipInstance sqlRelationshipInstance)
        {
            if (null == sqlRelationshipInstance)
            {
                throw new System.ArgumentNullException("sqlRelationshipInstance", "SQLRelationshipInstance should not be null.");
            }

            if (null != m_modifyInstanceAfterSelect)
            {
                m_modifyInstanceAfterSelect(sqlRelationshipInstance);
            }

            // The as-cast turns a class that exists but is not a relationship class into the same
            // not-found error.
            IECRelationshipClass relClass = ECClassMap.GetClassByFullName(_schema, sqlRelationshipInstance.SchemaName, sqlRelationshipInstance.ClassName) as IECRelationshipClass;
            if (null == relClass)
            {
                throw new SQLInstanceConverterException(string.Format(
                    CultureInfo.InvariantCulture, LocalizedStrings.RelationshipClass0NotFoundInSchema, sqlRelationshipInstance.ClassName));
            }
            IECRelationshipInstance result = (IECRelationshipInstance) relClass.CreateInstance();
           
            // Uses the stored relationship ID if present, else builds "source.target" from the end
            // IDs.
            result.InstanceId = FromSQLRelationshipInstanceID(sqlRelationshipInstance);
            
            PropertiesAndExtendedDataFromSQLInstance(sqlRelationshipInstance, result);

            return result as IECRelationshipInstance;
        }

        // Summary:
        //     Converts an IECRelationshipInstance to an SQLRelationshipInstance.
        //
        // Parameters:
        //   ecInstance:
        //     The instance to convert.
        //
        // Returns:
        //     The ECInstance converted to an SQLRelationshipInstance.
        //
        // Exceptions:
        //   System.ArgumentNullException:
        //     Thrown when parameter ecInstance is null.
        //
        //   SQLInstanceConverterException:
        //     Thrown when the conversion failed.
        public virtual SQLRelationshipInstance ToSQLRelationshipInstance(object ecRelationship)
        {
            if (null == ecRelationship)
            {
                throw new System.ArgumentNullException("ecRelationship", "ECRelationshipInstance should not be null.");
            }
            
            IECRelationshipInstance relationshipInstance = ecRelationship as IECRelationshipInstance;
            if (null == relationshipInstance)
            {
                throw new SQLInstanceConverterException(string.Format(
                    CultureInfo.InvariantCulture, LocalizedStrings.SQLInstanceConverterIsDesignedToConvertIECInstances, ecRelationship.GetType().Name));
            }


            SQLRelationshipInstance result = new SQLRelationshipInstance();
                     
            PropertiesAndExtendedDataToSQLInstance(relationshipInstance, result);
            // End IDs are copied raw, without ChangeGuidFormat, so they keep the form used by the
            // model.
            result.Source.ID = relationshipInstance.Source.InstanceId;
            result.Source.ClassName = relationshipInstance.Source.ClassDefinition.Name;
            result.Source.SchemaName = relationshipInstance.Source.ClassDefinition.Schema.FullName;
            result.Target.ID = relationshipInstance.Target.InstanceId;
            result.Target.ClassName = relationshipInstance.Target.ClassDefinition.Name;
            result.Target.SchemaName = relationshipInstance.Target.ClassDefinition.Schema.FullName;
            result.ID = ToSQLRelationshipInstanceID(relationshipInstance.InstanceId);

            if (null != m_modifyInstanceBeforeCommit)
            {
                m_modifyInstanceBeforeCommit(result);
            }

            return result;
        }

        /// <summary>
        /// Since ECInstance equality between "HEX" and not are performed as string compare, converting to
        /// the GUID format makes users ability to compare GUIDs in EC impossible.  So convert GUID instance
        /// ids to not be in the HEX format
        /// </summary>
        /// <param name="guid"></param>
        /// <returns></returns>
        public static string ChangeGuidFormat(string guid)
        {
            try
            {
                string newValue;
                // A plain GUID has 32 hex digits; with hyphens, braces or parentheses it reaches
                // 36 to 38, so the 33 to 40 range covers those forms. Bare 32-digit strings are
                // left as they are.
                if (guid.Length >= 33 && guid.Length <= 40)
                {
                    // Example: "6f9619ff-8b86-d011-b42d-00c04fc964ff" becomes
                    // "{6F9619FF-8B86-D011-B42D-00C04FC964FF}".
                    newValue = new Guid(guid).ToString("B").ToUpper(CultureInfo.InvariantCulture);
                }
                else
                {
                    newValue = guid;
                }

                return newValue;
            }
            catch (Exception)
            {
                // Value is either not binary or non GUID
            }

            // A string of GUID length that does not parse is returned unchanged instead of failing
            // the conversion.
            return guid;
        }


        // Summary:
        //      Converts an SQLInstanceID to an ECInstanceID.
        public string FromSQLInstanceID(object instanceID)
        {
            if (null == instanceID)
            {
                return null;
            }

            // Non-string IDs such as Guid or numbers are first turned into text, so any type can
            // reach the format check.
            return SQLInstanceConverter.ChangeGuidFormat(instanceID.ToString());
        }

        // Summary:
        //       Converts an ECInstanceID to an SQLInstanceID.
        public object ToSQLInstanceID(string ecInstanceID)
        {
            return ecInstanceID;
        }

        // Summary:
        //      Converts the ID of an SQLRelationshipInstance to an ECInstanceID.
        public string FromSQLRelationshipInstanceID(SQLRelationshipInstance relationshipInstance)
        {
            // Both end IDs are computed even when a defined ID exists below; a null end ID gives
            // null, which concatenates as empty.
            string sqlSourceId = FromSQLInstanceID(relationshipInstance.Source.ID);
            string sqlTargetId = FromSQLInstanceID(relationshipInstance.Target.ID);

            // Some tables (such as in MSSQL the N:M tables) may have a defined relationship instance ID that is either a GUID or 1 column.  
            // If this is the case, use that defined ID as the instance id.
            if (relationshipInstance.ID != null)
            {
                // Upper-casing first keeps non-GUID text IDs case-insensitive in comparisons, like
                // the GUID form.
                return SQLInstanceConverter.ChangeGuidFormat(relationshipInstance.ID.ToString().ToUpper(CultureInfo.InvariantCulture));
            }

            // Example: source "{A}" and target "7" give "{A}.7"; the delimiter cannot be told
            // apart from a "." inside either end ID.
            return sqlSourceId + _relationshipInstanceIdDelimiter + sqlTargetId;
        }

        // Summary:
        //       Converts an ECInstanceID to a form suitable for a SQL Server column.
        public object ToSQLRelationshipInstanceID(string ecInstanceID)
        {
            return ecInstanceID;
        }


        /// <summary>
        /// Setter only; assigning null turns the hook off because every call checks for null.
        /// </summary>
        public ModifyInstanceAfterSelect ModifyInstanceAfterSelectDelegate
        {
            set { m_modifyInstanceAfterSelect = value; }
        }

        public ModifyInstanceBeforeCommit ModifyInstanceBeforeCommitDelegate
        {
            set { m_modifyInstanceBeforeCommit = value; }
        }

        #region Private methods
		/// <summary>
		/// Converts an IECInstance to an SQLInstance, copying over the identification, properties, and extended data
		/// </summary>
		/// <param name="iecInstance">The source instance.</param>
		/// <param name="resultInstance">The SQLInstance to copy source information to.</param>
        private static void PropertiesAndExtendedDataToSQLInstance(IECInstance iecInstance, SQLInstance resultInstance)
        {
            resultInstance.ClassName = iecInstance.ClassDefinition.Name;
            resultInstance.SchemaName = iecInstance.ClassDefinition.Schema.FullName;
            resultInstance.ID = iecInstance.InstanceId; 

            // The argument true is passed to GetEnumerator; Reset is called before walking it.
            IEnumerator<IECPropertyValue> propValEnum = iecInstance.GetEnumerator(true);
            
            propValEnum.Reset();
            while(propValEnum.MoveNext())
            {
                IECPropertyValue propVal = propValEnum.Current;

                object val = ECTypeConverter.FromECPropertyValue(propVal);

                // Add throws if the same property name appears twice in the record.
                resultInstance.Properties.Add(propVal.Property.Name, val);
            }

            foreach (string key in iecInstance.ExtendedData.Keys)
            {
                // Existing keys are overwritten, so model extended data wins over any already in
                // the record.
                if (resultInstance.ExtendedData.ContainsKey(key))
                {
                    resultInstance.ExtendedDataValueSetter[key] = iecInstance.ExtendedData[key];
                }
                else
                {
                    resultInstance.ExtendedDataValueSetter.Add(key, iecInstance.ExtendedData[key]);
                }
            }
        }

		/// <summary>
		/// Converts an SQLInstance to an IECInstance, copying over properties and extended data.
		/// </summary>
		/// <param name="sqlInstance">The source.</param>
		/// <param name="ecInstance">The destination.</param>
        private static void PropertiesAndExtendedDataFromSQLInstance(SQLInstance sqlInstance, IECInstance ecInstance)
        {
            foreach (string key in sqlInstance.Properties.Keys)
            {
                // Any stored column without a matching property fails the whole conversion rather
                // than being skipped.
                if (ecInstance.ClassDefinition[key] == null)
                {
                    throw new SQLInstanceConverterException(
                        string.Format(CultureInfo.InvariantCulture, LocalizedStrings.ConversionForClass0HasFailedProperty1DoesnTExistItIt, sqlInstance.ClassName, key));
                }
                try
                {
                    object val = sqlInstance.Properties[key];
                    IECPropertyValue propVal = ecInstance[key];

                    if (!ECTypeConverter.ToECPropertyValue(propVal, val))
                    {
                        string globalIdPropertyValue = GetGlobalIdPropertyValue(ecInstance);

                        throw new SQLInstanceConverterException(
                            string.Format(CultureInfo.InvariantCulture, LocalizedStrings.ConversionForClass0HasFailedProperty1CouldNotBeConverted,
                                            sqlInstance.ClassName, key, ecInstance.InstanceId, globalIdPropertyValue));
                    }
                }
                catch
                {
                    string globalIdPropertyValue = GetGlobalIdPropertyValue(ecInstance);

                    throw new SQLInstanceConverterException(
                            string.Format(CultureInfo.InvariantCulture, LocalizedStrings.ConversionForClass0HasFailedProperty1CouldNotBeConverted,
                                            sqlInstance.ClassName, key, ecInstance.InstanceId, globalIdPropertyValue));
                }
            }

            foreach (string key in sqlInstance.ExtendedData.Keys)
            {
                ecInstance.ExtendedDataValueSetter[key] = sqlInstance.ExtendedData[key];
            }
        }

        /// <summary>
        /// Never throws; returns an empty string when there is no specification, no property name,
        /// a null value, or any error, so it can be used inside error handling.
        /// </summary>
        public static string GetGlobalIdPropertyValue(IECInstance ecInstance)
        {
            string propValString = "";
            try
            {
                if (ECObjects.Standards.GlobalIdSpecification.ExistsOn(ecInstance.ClassDefinition))
                {
                    string propName = "";
                    IECPropertyValue propVal = null;

                    propName = ECObjects.Standards.GlobalIdSpecification.Get(ecInstance.ClassDefinition).PropertyName;
                    if (!string.IsNullOrEmpty(propName))
                    {
                        propVal = ecInstance.FindPropertyValue(propName, false, false, false);
                    }

                    if (null != propVal && !propVal.IsNull)
                    {
                        propValString = propVal.StringValue;
                    }
                }
            }
            catch
            {
                propValString = "";
            }

            return propValString;
        }
        #endregion
    }
    /// <summary>
    /// Holds the name and display label read from a record; it has no link to the instance's own
    /// properties.
    /// </summary>
    internal class InstanceEnabler : IECNamed
    {
        private string m_displayLabel;
        private string m_name;

        public string DisplayLabel
        {
            get
            {
                return m_displayLabel;
            }
            set
            {
                m_displayLabel = value;
            }
        }

        public string Name
        {
            get
            {
                return m_name;
            }
            set
            {
                m_name = value;
            }
        }
    }
}
