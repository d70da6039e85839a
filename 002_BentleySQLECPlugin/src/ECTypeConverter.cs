/*
 * Converts between EC primitive property values and plain CLR values, in both directions. It works
 * from the primitive type's NativeCLRType. FromECPropertyValue returns null for values it cannot
 * represent. ToECPropertyValue returns false when it leaves the property unchanged.
 */
using System;
using System.Globalization;

using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;

namespace Bentley.SQLECPlugin
    {
    /// <summary>
    /// Converts between EC and native types.
    /// </summary>
    public static class ECTypeConverter
        {
        /// <summary>
        /// Converts from an IECPropertyValue
        /// </summary>
        /// <param name="ecPropertyValue">The value.</param>
        /// <returns>The instance cast to the appropriate primitive type, or null if not a primitive type</returns>
        public static object FromECPropertyValue(IECPropertyValue ecPropertyValue)
            {
            if (ecPropertyValue == null)
                throw new ArgumentNullException("ecPropertyValue");
        
            // Null values, structs, arrays and non-primitive values all come back as null, so the
            // caller cannot tell a stored null from an unsupported kind of value.
            if (ecPropertyValue.IsAlwaysNull || ecPropertyValue.IsNull)
                return null;
        
            if (ecPropertyValue.IsStruct)
                return null;
        
            if (ecPropertyValue.IsArray || ! ecPropertyValue.IsPrimitive)
                return null;
        
            IECPrimitiveType type = ecPropertyValue.Type as IECPrimitiveType;
            if (type == null)
                return null;
        
            Type propType = type.NativeCLRType;
            // All three integer widths are read through IntValue.
            if (propType.Equals(typeof(Int16)))
                return ecPropertyValue.IntValue;
            if (propType.Equals(typeof(Int32)))
                return ecPropertyValue.IntValue;
            if (propType.Equals(typeof(Int64)))
                return ecPropertyValue.IntValue;
        
            if (propType.Equals(typeof(Double)))
                return ecPropertyValue.DoubleValue;
        
            if (propType.Equals(typeof(Boolean))) // Boolean DataType is handled as a string.
                return ecPropertyValue.StringValue;
        
            if (propType.Equals(typeof(String)))
                return ecPropertyValue.StringValue;
        
            if (propType.Equals(typeof(Byte[]))) // Blob DataType is handled as a Byte[].
                return ecPropertyValue.NativeValue;

            // Any other primitive type is returned in its string form.
            return ecPropertyValue.StringValue;
            }

        /// <summary>
        /// Converts an native System type to an EC type.
        /// </summary>
        /// <param name="ecPropertyValue">The EC property value.</param>
        /// <param name="propertyValue">The native property value.</param>
        /// <returns>True if value is converted.</returns>
        public static bool ToECPropertyValue(IECPropertyValue ecPropertyValue, Object propertyValue)
            {
            // Null and DBNull clear the property and report success before any check on the kind
            // of property, so even a struct or array property is set to null.
            if (null == propertyValue || Convert.DBNull == propertyValue)
                {
                ecPropertyValue.SetToNull();
                return true;
                }

            // Returning false leaves the property value unchanged.
            if (ecPropertyValue.IsAlwaysNull)
                return false;

            if (ecPropertyValue.IsStruct)
                return false;

            if (ecPropertyValue.IsArray || !ecPropertyValue.IsPrimitive)
                return false;

            IECPrimitiveType type = ecPropertyValue.Type as IECPrimitiveType;
            if (type == null)
                return false;
            Type propType = type.NativeCLRType;

            // Mirrors the dispatch in FromECPropertyValue. Each branch except the final fallback
            // converts with the invariant culture, so "1.5" is read as one and a half whatever the
            // thread culture is.
            if (propType.Equals(typeof(Int16)))
                ecPropertyValue.IntValue = Convert.ToInt16(propertyValue, CultureInfo.InvariantCulture);
            else if (propType.Equals(typeof(Int32)))
                ecPropertyValue.IntValue = Convert.ToInt32(propertyValue, CultureInfo.InvariantCulture);
            else if (propType.Equals(typeof(Int64)))
                ecPropertyValue.IntValue = Convert.ToInt32(propertyValue, CultureInfo.InvariantCulture);
            else if (propType.Equals(typeof(Double)))
                ecPropertyValue.DoubleValue = Convert.ToDouble(propertyValue, CultureInfo.InvariantCulture);
            else if (propType.Equals(typeof(Boolean)))
                {
                if (propertyValue is Int32)
                    {
                    // workaround for OleDB returning boolean as int
                    ecPropertyValue.NativeValue = (Int32) propertyValue != 0 ? true : false;
                    // Returns at once because NativeValue has already been set, so the string
                    // assignment below is skipped.
                    return true;
                    }

                ecPropertyValue.StringValue = Convert.ToString(propertyValue, CultureInfo.InvariantCulture);
                }
            else if (propType.Equals(typeof(String)))
                ecPropertyValue.StringValue = Convert.ToString(propertyValue, CultureInfo.InvariantCulture);
            else if (propType.Equals(typeof(Byte[])))
                ecPropertyValue.NativeValue = propertyValue;
            else
                ecPropertyValue.StringValue = Convert.ToString(propertyValue);
            // Every primitive branch ends here and reports success; exceptions thrown by Convert
            // are passed on to the caller.
            return true;
            }
        }
    }
