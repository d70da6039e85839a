namespace Bentley.Civil.Geospatial
{
	/// <summary>
	/// Constants used when reading and converting DEM data.
	/// </summary>
	public class DEMConst
	{
		public DEMConst()
		{
		}

		public const float MissingDataValue = (float)-32767;

		// units used for conversion of DEM units to DTM units
		// assumes US Survey Feet

		public const double Radians180 = 3.141592653589793;
		public const double Radians360 = 6.283185307179586;
		public const double RadiansToSeconds = 206264.80624709636;
		public const double SecondsToRadians = 4.84813681109536e-06;
		public const double RadiansToDegrees = 57.29577951308232;
		public const double DegreesToRadians = 0.017453292519943295;
		public const double DegreesToSeconds = 3600.0;
		public const double SecondsToDegrees = 0.0002777777777777778;

		public const double MetricToFoot = 3.2808333333333333;
		public const double FootToMetric = 0.3048006096012192;  // This is the one officially selected for all our products...
		public const double InternationalFootToMetric = 0.304800000000000;
		public const double MetricToInternationalFoot = 3.280839895013123;
		public const double FootToInternationalFoot = 1.00000200000400;
		public const double InternationalFootToFoot = 0.999998000000000;

	}  // class DemConst
}  // namespace Bentley.Civil.Geospatial
