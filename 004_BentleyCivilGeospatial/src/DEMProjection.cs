/*
 * Turns the numeric reference-system codes of a DEM header into enum values, unit conversion
 * factors, readable labels and a coordinate-system name. Each SetDem method stores an enum in an
 * m-prefixed field and a label in a string field, and only Description reads the labels.
 * SetDemProjection builds the name from the horizontal datum that is already stored, so
 * SetDemHorizontalDatum has to run before it for the name to match the file's datum. The chosen
 * name goes through SpatialReferenceName, which asks CoordinateSystem for a matching description
 * whenever the name is non-empty.
 */
using System;
using System.Globalization;

namespace Bentley.Civil.Geospatial
{
    public class DEMProjection
    {
        /// <summary>
        /// Until a SetDem method overwrites them, these defaults stay in effect: NAD27, meters,
        /// NGVD29, UTM, and factors of 1.0.
        /// </summary>
        private double mElevMultiplier          = 1.0;
        private double mGroundUnitsMultiplier   = 1.0;
        private DATUM mHorizDatum               = DATUM.NAD27;
        private UNIT mHorizUnits                = UNIT.METERS;
        private VDATUM mVertDatum               = VDATUM.NGVD29;
        private UNIT mVertUnits                 = UNIT.METERS;
        private PROJSYS mProjSystem             = PROJSYS.UTM;
        /// <summary>
        /// These labels feed only Description and stay empty until the matching SetDem method runs,
        /// so a partly set object prints empty brackets.
        /// </summary>
        private string stringVUnits             = String.Empty;
        private string stringHUnits             = String.Empty;
        private string stringVDatum             = String.Empty;
        private string stringHDatum             = String.Empty;
        private string stringProj               = String.Empty;
        private string stringZone               = String.Empty;
        private string mDemSpatialReferenceName = String.Empty;
        private string mDemSpatialReferenceDesc = String.Empty;

        /// <summary>
        /// Invariant culture keeps the zone text independent of the thread's culture, so names such
        /// as "UTM83-17" are built the same way everywhere.
        /// </summary>
        static IFormatProvider myFormatter      = CultureInfo.InvariantCulture;

        public DEMProjection()
        {
        }

        public DATUM HorizontalDatum
        {
            get { return mHorizDatum; }
            set { mHorizDatum = value; }
        }

        public UNIT HorizontalUnits
        {
            get { return mHorizUnits; }
            set { mHorizUnits = value; }
        }

        public VDATUM VerticalDatum
        {
            get { return mVertDatum; }
            set { mVertDatum = value; }
        }

        public UNIT VerticalUnits
        {
            get { return mVertUnits; }
            set { mVertUnits = value; }
        }

        public PROJSYS ProjectionSystem
        {
            get { return mProjSystem; }
            set { mProjSystem = value; }
        }

        /// <summary>
        /// The name is stored first, then a non-empty name pulls its description from
        /// CoordinateSystem. An empty name leaves the previous description in place rather than
        /// clearing it.
        /// </summary>
        public string SpatialReferenceName
        {
            get { return mDemSpatialReferenceName; }
            set
            {
                mDemSpatialReferenceName = value;
                // A null value would throw here on Length, so callers must pass a string, even an
                // empty one.
                if (mDemSpatialReferenceName.Length > 0)
                    SpatialReferenceDesc = CoordinateSystem.GetDescriptionByName(value);
            }
        }

        public string SpatialReferenceDesc
        {
            get { return mDemSpatialReferenceDesc; }
            set
            {
                mDemSpatialReferenceDesc = value;
            }
        }

        public double ElevationMultiplier
        {
            get { return mElevMultiplier; }
            set { mElevMultiplier = value; }
        }

        public double GroundUnitsMultiplier
        {
            get { return mGroundUnitsMultiplier; }
            set { mGroundUnitsMultiplier = value; }
        }

        /// <summary>
        /// For example, with NAD83 and UTM zone 17 in meters, this gives "Projection:Zone[UTM:17]
        /// HDatum[NAD83] VDatum[..] HUnits[METERS] VUnits[..]".
        /// </summary>
        public string Description
        {
            get
            {
                return "Projection:Zone[" + stringProj + ":" + stringZone +
                       "] HDatum[" + stringHDatum +
                       "] VDatum[" + stringVDatum +
                       "] HUnits[" + stringHUnits +
                       "] VUnits[" + stringVUnits + "]";
            }
        }

        /// <summary>
        /// Always returns true. An unrecognized code still records "NEITHER" with UNKNOWNUNIT and a
        /// factor of 1.0.
        /// </summary>
        public bool SetDemVerticalUnits(long unit)
        {
            switch (unit)
            {
                case 1:
                    stringVUnits = "US_FEET";
                    // 0.3048006096012192 equals 1200/3937, the meters in one US survey foot. An
                    // elevation of 100 in these units is therefore about 30.48 when multiplied by
                    // it.
                    mElevMultiplier = 0.3048006096012192;
                    mVertUnits = UNIT.USFEET;
                    break;
                case 2:
                    stringVUnits = "METERS";
                    mElevMultiplier = 1.0;
                    mVertUnits = UNIT.METERS;
                    break;
                default:
                    stringVUnits = "NEITHER";
                    mElevMultiplier = 1.0;
                    mVertUnits = UNIT.UNKNOWNUNIT;
                    break;
            }
            return true;
        }

        /// <summary>
        /// The integer codes here are header codes, not the VDATUM enum values: code 1 gives LMSL,
        /// which is enum value 0. Always returns true.
        /// </summary>
        public bool SetDemVerticalDatum(long verticalDatum)
        {
            switch (verticalDatum)
            {
                case 1:
                    stringVDatum = "LMSL";
                    mVertDatum = VDATUM.LMSL;
                    break;
                case 2:
                    stringVDatum = "NGVD29";
                    mVertDatum = VDATUM.NGVD29;
                    break;
                case 3:
                    stringVDatum = "NGVD88";
                    mVertDatum = VDATUM.NGVD88;
                    break;
                default:
                    stringVDatum = "NOTDEFINED";
                    // The unrecognized-datum path also resets the elevation factor to 1.0. Called
                    // after SetDemVerticalUnits(1), it replaces the US-feet factor.
                    mElevMultiplier = 1.0;
                    mVertDatum = VDATUM.UNKNOWNDATUM;
                    break;
            }
            return true;
        }

        /// <summary>
        /// Header codes 1 to 6 map to datums whose enum values differ from the code (code 1 is
        /// NAD27, which is enum value 13). Any other code stores UNKNOWNDATUM and returns false,
        /// and that datum then steers SetDemProjection.
        /// </summary>
        public bool SetDemHorizontalDatum(long horizontalDatum)
        {
            switch (horizontalDatum)
            {
                case 1:
                    mHorizDatum = DATUM.NAD27;
                    stringHDatum = "NAD27";
                    break;
                case 2:
                    mHorizDatum = DATUM.WGS72;
                    stringHDatum = "WGS72";
                    break;
                case 3:
                    mHorizDatum = DATUM.WGS84;
                    stringHDatum = "WGS84";
                    break;
                case 4:
                    mHorizDatum = DATUM.NAD83;
                    stringHDatum = "NAD83";
                    break;
                case 5:
                    mHorizDatum = DATUM.OLDHAWAIIANMEAN;
                    stringHDatum = "OLDHAWAIIANMEAN";
                    break;
                case 6:
                    mHorizDatum = DATUM.PUERTORICO;
                    stringHDatum = "PUERTORICO";
                    break;
                default:
                    mHorizDatum = DATUM.UNKNOWNDATUM;
                    stringHDatum = "UNKNOWNDATUM";
                    return false;
            }
            return true;
        }

        /// <summary>
        /// Codes 0 and 3 are angular and codes 1 and 2 are linear. Unknown codes fall back to a
        /// factor of 1.0, store UNKNOWNUNIT and return false.
        /// </summary>
        public bool SetDemGroundRefSysUnits(long groundReferenceSystemUnits)
        {
            switch (groundReferenceSystemUnits)
            {
                case 0:
                    // 57.29577951308232 is 180/π, so a value of 1 radian times this factor gives
                    // about 57.3 degrees.
                    mGroundUnitsMultiplier = 57.29577951308232;
                    mHorizUnits = UNIT.RADIANS;
                    stringHUnits = "RADIANS";
                    break;
                case 1:
                    mGroundUnitsMultiplier = 0.3048006096012192;
                    mHorizUnits = UNIT.USFEET;
                    stringHUnits = "USFEET";
                    break;
                case 2:
                    mGroundUnitsMultiplier = 1.0;
                    mHorizUnits = UNIT.METERS;
                    stringHUnits = "METERS";
                    break;
                case 3:
                    // This factor is 1/3600, so 3600 arcseconds times it gives 1 degree.
                    mGroundUnitsMultiplier = 0.0002777777777777778;
                    mHorizUnits = UNIT.ARCSECONDS;
                    stringHUnits = "ARCSECONDS";
                    break;
                default:
                    mGroundUnitsMultiplier = 1.0;
                    mHorizUnits = UNIT.UNKNOWNUNIT;
                    stringHUnits = "UNKNOWNUNIT";
                    return false;
            }
            return true;
        }

        /// <summary>
        /// The zone is ignored for geographic codes. On an unknown code, only the label changes:
        /// mProjSystem, the zone label and SpatialReferenceName keep their earlier values, and the
        /// method returns false.
        /// </summary>
        public bool SetDemProjection(long groundReferenceSystemCode, long groundReferenceSystemZone)
		{
			switch( groundReferenceSystemCode )
			{
				case 0:
					mProjSystem = PROJSYS.GEO;
                    setGeographicProjection();
					stringProj = "GEOGRAPHIC";
					break;
				case 1:
					mProjSystem = PROJSYS.UTM;
                    setUTMProjection(groundReferenceSystemZone);
					stringProj = "UTM";
					break;
				case 2:
					mProjSystem = PROJSYS.SPCS;
                    setStatePlaneProjection(groundReferenceSystemZone);
					stringProj = "SPCS";
					break;
				default:
					stringProj = "UNKNOWNPROJSYS";
					return false;
			}
			return true;
		}

        /// <summary>
        /// Picks a latitude/longitude system name from the stored datum. A datum outside the six
        /// listed ones yields an empty name, which leaves SpatialReferenceDesc untouched.
        /// </summary>
        private bool setGeographicProjection ()
        {
            stringZone                  = "NoZone";

            string coordinateSystemName = "";
            if ( mHorizDatum == DATUM.NAD27 )
            {
                coordinateSystemName    = "NAD27.LL";
            }
            else if ( mHorizDatum == DATUM.WGS72 )
            {
                coordinateSystemName    = "LL72";
            }
            else if ( mHorizDatum == DATUM.WGS84 )
            {
                coordinateSystemName    = "LL84";
            }
            else if ( mHorizDatum == DATUM.NAD83 )
            {
                coordinateSystemName    = "NAD83.LL";
            }
            else if ( mHorizDatum == DATUM.OLDHAWAIIANMEAN )
            {
                coordinateSystemName    = "LL-OLDHI";
            }
            else if ( mHorizDatum == DATUM.PUERTORICO )
            {
                coordinateSystemName    = "EPSG:4139";
            }
            SpatialReferenceName        = coordinateSystemName;
            return true;
        }
		
        /// <summary>
        /// The name is "UTM", then a datum suffix, then "-zone", with "N" added for the WGS datums.
        /// Traced: NAD83 zone 17 gives "UTM83-17", WGS84 zone 17 gives "UTM84-17N", and WGS72 zone
        /// 17 gives "UTM-17N".
        /// </summary>
        private bool setUTMProjection(long groundReferenceSystemZone)
		{
            bool specialZone            = false;
            bool meantToBeWGS           = false;
			stringZone                  = groundReferenceSystemZone.ToString( myFormatter );

            string coordinateSystemName = "UTM";
            if ( mHorizDatum == DATUM.NAD27 )
            {
                coordinateSystemName    += "27";
            }
            else if ( mHorizDatum == DATUM.WGS72 )
            {
                coordinateSystemName    += "";
                meantToBeWGS            = true;
            }
            else if ( mHorizDatum == DATUM.WGS84 )
            {
                coordinateSystemName    += "84";
                meantToBeWGS            = true;
            }
            else if ( mHorizDatum == DATUM.NAD83 )
            {
                coordinateSystemName    += "83";
            }
            else if ( mHorizDatum == DATUM.OLDHAWAIIANMEAN )
            {
                // Old Hawaiian uses a fixed name, so the zone suffix is skipped: zone 5 gives
                // "UTM-5HI", and every other zone, including invalid ones, gives "UTM-6HI".
                specialZone             = true;
                if ( groundReferenceSystemZone == 5 )
                    coordinateSystemName = "UTM-5HI";
                else
                    coordinateSystemName = "UTM-6HI";
            }
            else if ( mHorizDatum == DATUM.PUERTORICO )
            {
                specialZone             = true;
                // For Puerto Rico, the zone number plays no part in the name.
                coordinateSystemName    = "EPSG:3920";
            }
            else if ( mHorizDatum == DATUM.UNKNOWNDATUM )
            {
                // UNKNOWNDATUM and any datum not listed above get the NAD27 form, so datum code 7
                // with zone 12 gives "UTM27-12".
                coordinateSystemName    += "27";    
            }
            else
                coordinateSystemName    += "27";
            
            if ( ! specialZone )
            {
                coordinateSystemName    += "-" + groundReferenceSystemZone.ToString( myFormatter );
                if ( meantToBeWGS )
                    coordinateSystemName += "N";
            }
            SpatialReferenceName        = coordinateSystemName;
			return true;
		}
		
		/// <summary>
		/// Only NAD27, NAD83 and Old Hawaiian produce a name. WGS72, WGS84, Puerto Rico and other
		/// datums leave it empty, so the description from an earlier call survives.
		/// </summary>
		private bool setStatePlaneProjection(long groundReferenceSystemZone)
		{
			stringZone                  = groundReferenceSystemZone.ToString( myFormatter );

            string coordinateSystemName = "";
            if ( mHorizDatum == DATUM.NAD27 )
            {
                // The zone-to-name lookup happens in CoordinateSystem, and whatever it returns
                // goes straight to SpatialReferenceName.
                coordinateSystemName    = CoordinateSystem.GetNAD27StatePlaneReferenceCode( groundReferenceSystemZone );
            }
            else if ( mHorizDatum == DATUM.WGS72 )
            {
                ;
            }
            else if ( mHorizDatum == DATUM.WGS84 )
            {
                ;
            }
            else if ( mHorizDatum == DATUM.NAD83 )
            {
                coordinateSystemName    = CoordinateSystem.GetNAD83StatePlaneReferenceCode( groundReferenceSystemZone );
            }
            else if ( mHorizDatum == DATUM.OLDHAWAIIANMEAN )
            {
                // Both the short zone numbers 1 to 5 and the four-digit forms 5101 to 5105 are
                // accepted for the same five names, so zone 2 and zone 5102 both give "EPSG:3562".
                // Other zones give an empty name.
                if ( groundReferenceSystemZone == 1 || groundReferenceSystemZone == 5101 )
                    coordinateSystemName = "EPSG:3561";
                else if ( groundReferenceSystemZone == 2 || groundReferenceSystemZone == 5102 )
                    coordinateSystemName = "EPSG:3562";
                else if ( groundReferenceSystemZone == 3 || groundReferenceSystemZone == 5103 )
                    coordinateSystemName = "EPSG:3563";
                else if ( groundReferenceSystemZone == 4 || groundReferenceSystemZone == 5104 )
                    coordinateSystemName = "EPSG:3564";
                else if ( groundReferenceSystemZone == 5 || groundReferenceSystemZone == 5105 )
                    coordinateSystemName = "EPSG:3565";
                else
                    coordinateSystemName = "";
            }
            else if ( mHorizDatum == DATUM.PUERTORICO )
            {
                ;
            }
            SpatialReferenceName        = coordinateSystemName;
            return true;
		}
	}
	
    /// <summary>
    /// The SetDem methods assign these members by name, so the integer values here never equal the
    /// header codes. The negative members mark absent or unresolved datums.
    /// </summary>
    public enum DATUM
    {
        ADINDAN = 0,
        ARC1950,
        ARC1960,
        AUSTRALIANGEODETIC1966,
        AUSTRALIANGEODETIC1984,
        CAMPAREAASTRO,
        CAPE,
        EUROPEANDATUM1950,
        EUROPEANDATUM1979,
        GEODETICDATUM1949,
        HONGKONG1963,
        HUTZUSHAN,
        INDIAN,
        NAD27,
        NAD83,
        OLDHAWAIIANMEAN,
        OMAN,
        ORDNANCESURVEY1936,
        PUERTORICO,
        PULKOVO1942,
        PROVISIONALSAMERICAN1956,
        TOKYO,
        WGS72,
        WGS84,
        UNKNOWNDATUM = -1,
        NODATUM = -2,
        DEFAULTDATUM = -3
    }

    /// <summary>
    /// This class never refers to these ellipsoid values.
    /// </summary>
    public enum ELLIPSOID
    {
        CLARKE1866 = 0,
        CLARKE1880,
        BESSEL,
        INTERNATIONAL1967,
        INTERNATIONAL1909,
        WGS72ELLIPSOID,
        EVEREST,
        WGS66,
        GRS1980,
        AIRY,
        MODIFIEDEVEREST,
        MODIFIEDAIRY,
        WGS84ELLIPSOID,
        SOUTHEASTASIA,
        AUSTRALIANNATIONAL,
        KRASSOVSKY,
        HOUGH,
        MERCURY1960,
        MODIFIEDMERCURY1968,
        SPHERERADIUS6370997M,
        UNKNOWNELLIPSOID = -1,
        NOELLIPSOID = -2
    }

	/// <summary>
	/// SetDemProjection assigns only GEO, UTM and SPCS.
	/// </summary>
	public enum PROJSYS
	{
		GEO = 0,
		UTM,
		SPCS,
		ALBERS,
		LAMCC,
		MERCAT,
		PS,
		POLYC,
		EQUIDC,
		TM,
		STEREO,
		LAMAZ,
		AZMEQD,
		GNOMON,
		ORTHO,
		GVNSP,
		SNSOID,
		EQRECT,
		MILLER,
		VGRINT,
		HOM,
		ROBIN,
		SOM,
		ALASKA,
		GOOD,
		MOLL,
		IMOLL,
		HAMMER,
		WAGIV,
		WAGVII,
		OBLEQA,
		USERDEFINED,
		UNKNOWNPROJSYS = -1
	}

	/// <summary>
	/// SetDemVerticalUnits and SetDemGroundRefSysUnits use these units for both axes. UNKNOWNUNIT
	/// (-1) records an unrecognized code.
	/// </summary>
	public enum UNIT
	{
		RADIANS = 0,
		USFEET,
		METERS,
		ARCSECONDS,
		ARCDEGREES,
		INTERNATIONALFEET,
		STATEZONETABLE,
		UNKNOWNUNIT = -1
	}

    /// <summary>
    /// These are vertical datums, set by SetDemVerticalDatum from header codes 1 to 3, which map to
    /// enum values 0 to 2.
    /// </summary>
    public enum VDATUM
    {
        LMSL = 0,
        NGVD29,
        NGVD88,
        UNKNOWNDATUM = -1,
        NODATUM = -2,
        DEFAULTDATUM = -3
    }
}
