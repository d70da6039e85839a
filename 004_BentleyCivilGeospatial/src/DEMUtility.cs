using System;
using System.IO;
using System.Globalization;

namespace Bentley.Civil.Geospatial
{
	/// <summary>
	/// Helper methods for reading DEM records and fields.
	/// </summary>
	public class DEMUtility
	{
		public DEMUtility()
		{
			
		}

		#region Public Fields and Methods

		private static IFormatProvider myFormatter = System.Globalization.CultureInfo.InvariantCulture;


		// data handling methods and properties

		/// <summary>
		/// Read the record from the DEM stream into outBuffer.  
		/// Leaves the previous
		/// record's terminator (carriage return/line feed)
		/// out of the buffer.
		/// </summary>
		/// <param name="s">DEM input stream</param>
		/// <param name="outBuffer">Receives the record read</param>
		/// <param name="length">Maximum record length</param>
		/// <returns>True if any characters were read</returns>
		public static bool GetRecord( ref StreamReader s, ref string outBuffer, long length)
		{
			long length2 = 0;
			string result = string.Empty;
            char[] b = new char[1];

            s.Read(b, 0, 1);

            while (s.Peek( ) > 0 && b[0] != '\n' && length2 < length - 1)
            { 
                length2 += 1;
                result += b[0].ToString();
                s.Read(b, 0, 1);
            }

            outBuffer = result;

            if ( s.Peek() == (int)'\n' )
            {
                s.Read();			// clear last LF
            }
            if ( s.Peek() == (int)'\r' )
            {
                s.Read();			// clear last CR 
            }

            if (length2 > 0) return true;
            else return false;
        }

		/// <summary>
		/// The grid stores values as doubles, per specification.
		/// </summary>
		/// <param name="inBuffer">String (DEM elevations) to be converted to double</param>
		/// <param name="startPosition">Starting character position within the record</param>
		/// <param name="width">Width of the field to be converted</param>
		/// <param name="outValue">Output double value</param>
		/// <returns>True if value extracted from buffer sucessfully; false otherwise</returns>
		public static bool GetDouble(string inBuffer, long startPosition, long width, ref double outValue ) 
		{
			outValue = DEMConst.MissingDataValue;		// default automatically

			// check for buffer boundary exceeded
			if (startPosition + width > inBuffer.Length)
			{
				return false;
			}

			// valCharString is initially the string containing the value, then becomes the value.
			string valCharString = inBuffer.Substring((int)startPosition, (int)width);

			// MS Fortran has mixed quality regards capitalization and use of d or D for exponent
			valCharString = valCharString.Replace("D", "E");
			valCharString = valCharString.Replace("d", "E");

			// valCharString double is the temporary double to hold the value converted from string
			double valCharString2 = outValue;

			bool result = double.TryParse(valCharString, NumberStyles.Any, myFormatter, out valCharString2);

			if ( result )
			{
				outValue = valCharString2;
			}
			// else leave outValue alone

			return result;
		}


		/// <summary>
		/// The profiles store values as long ints, per the DEM specification.
		/// </summary>
		/// <param name="inBuffer">String from which the long data originaly came from</param>
		/// <param name="startPosition">Start position within the DEM record</param>
		/// <param name="width">Width of the stored value in the DEM record</param>
		/// <returns>The value read, or MissingDataValue if Getdouble() returns false</returns>
		public static long GetLong(string inBuffer, long startPosition, long width)
		{
			// the DEM elevation value will always be as an integer in the string

			long outValue = (long)DEMConst.MissingDataValue;
            double tmpValue = outValue;

			if ( DEMUtility.GetDouble( inBuffer, startPosition, width, ref tmpValue ) )
			{
				// the value is valid, so convert it to a long
				// use rounding to achieve accuracy
                outValue = (long)Math.Round(tmpValue);
			}  // getdouble found valid elevation value
			// otherwise outValue is left at the MissingDataValue

			return outValue;
		}  // GetLong


		public static bool CheckCoordinateRange( double latitude, double longitude )
		{
			bool result = (latitude <= 90 &  latitude >= -90 ) & (longitude <= 180 & longitude >= -180);
			return result;
		}  // CheckCoordinateRange

		#endregion // Public Fields and Methods
	}  // class DEMUtility
}  // namespace Bentley.Civil.Geospatial
