namespace Bentley.Civil.Geospatial
{
    using System;
    using System.Windows.Forms;

    using Bentley.Geometry;
    using Bentley.GeoCoordinates;

    /// <summary>
    /// This class maintains a source and Target Coordinate System.Instances of this class
    /// can be used to convert Points between these two Coordinate Systems.
    /// It holds one source CoordinateSystem and one Target CoordinateSystem.
    /// The geocoordinate systems are instantiated on first access of these properties.
    /// The default source and Target are instantiated to "LL84", a LonLat system.
    /// The Source and the Target can be the same (the generic instantiation is the same)
    /// The methods that convert between Coordinate systems are controlled by a "flag"
    /// that states whether to convert from the source to the Target or the other way around.
    /// The SelectSource and SelectTarget methods show the geocoordinate selection dialog.
    /// Those methods fetch the selected geocoordinate system and store it as a source or Target.
    /// The TransformPoint method takes a point in and outputs it in the other system.
    /// The GeoPoint is internally converted and passed to the output methods.
    /// Conversions between Cartesian systems pass through geographic coordinates.
    /// </summary>
    public class CoordinateSystem
    {
        #region "private variables"
        /// <summary>
        /// Initialization state and the source and Target geocoordinate systems.
        /// </summary>
        private bool m_sourceBeenInitialized;
        private bool m_targetBeenInitialized;
        private BaseGeoCoordinateSystem m_sourceGCS;
        private BaseGeoCoordinateSystem m_targetGCS;

        #endregion

        #region "constructor and destructor"
        /// <summary>
        /// Creates an instance with neither source nor Target initialized.
        /// </summary>
        public CoordinateSystem()
        {
            m_sourceBeenInitialized = false;
            m_targetBeenInitialized = false;
        }

        #endregion

        #region "properties accessor methods"
        /// <summary>
        /// a property that accesses the source Coordinate system
        /// </summary>
        public BaseGeoCoordinateSystem Source
        {
            get
            {
                // The default is created on first read and kept, so repeated reads return the same
                // instance; reading this does not set the initialized flag.
                if (m_sourceGCS == null)
                    m_sourceGCS = new BaseGeoCoordinateSystem("LL84");
                return m_sourceGCS;
            }
            set
            {
                this.m_sourceGCS = value;
                // Any assignment counts as initialization, including null; a later read after a
                // null assignment builds a fresh "LL84" default instead.
                m_sourceBeenInitialized = true;
            }
        }
        /// <summary>
        /// a property that accesses the Target Coordinate System
        /// </summary>
        public BaseGeoCoordinateSystem Target
        {
            get
            {
                // The default is created on first read and kept, so repeated reads return the same
                // instance; reading this does not set the initialized flag.
                if (m_targetGCS == null)
                    m_targetGCS = new BaseGeoCoordinateSystem("LL84");
                return m_targetGCS;
            }
            set
            {
                this.m_targetGCS = value;
                // Any assignment counts as initialization, including null; a later read after a
                // null assignment builds a fresh "LL84" default instead.
                m_targetBeenInitialized = true;
            }
        }
        /// <summary>
        /// a property that returns a bool whether the source Coordinate System is a geoGraphic
        /// </summary>
        public bool SourceIsGeoGraphic 
        { 
            get
            {
                // Only the group name decides this, and the comparison is exact and
                // case-sensitive, so "LL" counts as geographic while any other group, such as a
                // projected state plane system, does not.
                if (this.Source.Group.Equals("LL"))
                    return true;
                else
                    return false;
            }
        }
        /// <summary>
        /// a property that returns a bool whether the Target Coordinate System is a geoGraphic
        /// </summary>
        public bool TargetIsGeoGraphic
        {
            get
            {
                if (this.Target.Group.Equals("LL"))
                    return true;
                else
                    return false;

            }
        }
        #endregion

        #region "set Source and Target Coordinate System methods"
        /// <summary>
        /// Set method that takes the name of proposed Source and Target Coordinate systems
        /// </summary>
        /// <param name="sourceKeyName">keyname of a Coordinate System</param>
        /// <param name="targetKeyName">keyname of a Coordinate System</param>
        /// <returns>true if initialization succeeded, false else</returns>
        public bool SetSourceAndTarget(string sourceKeyName, string targetKeyName)
        {
            // Both setters always run, even when the source fails, so a valid target key is still
            // applied while the overall result is false.
            bool source = this.SetSource(sourceKeyName);
            bool target = this.SetTarget(targetKeyName);
            // The result is true only when both keys were accepted.
            if (source)
                return target;
            return false;
        }
        /// <summary>
        ///  Set method that takes the name of proposed Source Coordinate systems
        /// </summary>
        /// <param name="sourceKeyName">keyname of a Coordinate System</param>
        /// <returns>true if initialization succeeded, false else</returns>
        public bool SetSource(string sourceKeyName)
        {
            try
            {
                // A key the library rejects throws in the constructor; it is caught below, the
                // previous Source stays in place and false is returned.
                this.Source = new BaseGeoCoordinateSystem(sourceKeyName);
                m_sourceBeenInitialized = true;
                return true;
            }
            catch 
            {
            }
            return false;
        }
        /// <summary>
        ///  Set method that takes the name of proposed Target Coordinate systems
        /// </summary>
        /// <param name="targetKeyName">keyname of a Coordinate System</param>
        /// <returns>true if initialization succeeded, false else</returns>
        public bool SetTarget(string targetKeyName)
        {
            try
            {
                // A key the library rejects throws in the constructor; it is caught below, the
                // previous Target stays in place and false is returned.
                this.Target = new BaseGeoCoordinateSystem(targetKeyName);
                m_targetBeenInitialized = true;
                return true;
            }
            catch
            {
            }
            return false;
        }
        /// <summary>
        /// Select the source geocoordinate by starting the coordinate selector dialog.
        /// </summary>
        /// <param name="dialogTitle">a GUI Title String</param>
        /// <returns>true if the operation could finish successfully, false else</returns>
        public bool SelectSource(string dialogTitle)
        {
            try
            {
                // The current Source, which may be the "LL84" default, is passed to the dialog as
                // its starting selection.
                BaseSelectorForm sf = new BaseSelectorForm(dialogTitle, this.Source, "");
                DialogResult result = sf.ShowDialog();
                // Any result other than OK, such as Cancel, leaves Source unchanged and returns
                // false.
                if (result == DialogResult.OK)
                {
                    this.Source = sf.SelectedGCS;
                    m_sourceBeenInitialized = true;
                    return true;
                }
                return false;
            }
            catch
            {
            }
            return false;
        }
        /// <summary>
        /// Select the Target geocoordinate by starting the coordinate selector dialog.
        /// </summary>
        /// <param name="dialogTitle">a GUI Title String</param>
        /// <returns>true if the operation could finish successfully, false else</returns>
        public bool SelectTarget(string dialogTitle)
        {
            try
            {
                // The current Target, which may be the "LL84" default, is passed to the dialog as
                // its starting selection.
                BaseSelectorForm sf = new BaseSelectorForm(dialogTitle, this.Target, "");
                DialogResult result = sf.ShowDialog();
                // Any result other than OK, such as Cancel, leaves Target unchanged and returns
                // false.
                if (result == DialogResult.OK)
                {
                    this.Target = sf.SelectedGCS;
                    m_targetBeenInitialized = true;
                    return true;
                }
                return false;
            }
            catch
            {
            }
            return false;
        }
        #endregion

        #region "geoCoordinate transformation methods"
        /// <summary>
        /// TransformPoint converts one Point in the source Coordinate System
        /// to its location in the Target Coordinate System or vice versa.
        /// It creates a GeoPoint in the source representing the input point.
        /// This point is then converted to the correct GeoPoint from the source to the
        /// Target. This then is converted back into DPoint3d with the correct units. 
        /// </summary>
        /// <param name="outPoint">the converted point</param>
        /// <param name="inPoint">the original point</param>
        /// <param name="sourceToTarget">true if the GeoPoint should convert from source to Target</param>
        public bool TransformPoint(ref DPoint3d outPoint, ref DPoint3d inPoint, bool sourceToTarget)
        {
            bool finished = false;
            outPoint = new DPoint3d(0.0, 0.0, 0.0);
            // Transforms run only after both systems were assigned through a setter or selection;
            // the lazily created "LL84" defaults from the getters do not count, so with either
            // side unset this returns false and leaves outPoint at (0,0,0).
            if (m_sourceBeenInitialized && m_targetBeenInitialized)
            {
                BaseGeoCoordinateSystem first = Source;
                BaseGeoCoordinateSystem second = Target;
                // With sourceToTarget false the roles swap, so the same steps convert from Target
                // back to Source without a second code path.
                if (!sourceToTarget)
                {
                    first = this.Target;
                    second = this.Source;
                }
                try
                {
                    GeoPoint firstLatLong = new GeoPoint();
                    // The path always goes through geographic coordinates: the input is first read
                    // as a Cartesian point of the first system, then reprojected, then written as
                    // Cartesian in the second system, so a planar-to-planar conversion takes three
                    // steps.
                    first.LatLongFromCartesian(ref firstLatLong, ref inPoint);
                    GeoPoint secondLatLong = new GeoPoint();
                    // The datum shift needs the first system as the reference for firstLatLong;
                    // passing the wrong system here would reinterpret the latitude and longitude
                    // under the other datum.
                    second.LatLongFromLatLong(ref secondLatLong, ref firstLatLong, first);
                    second.CartesianFromLatLong(ref outPoint, ref secondLatLong);
                    finished = true;
                }
                catch
                {
                    // Exceptions from the conversion calls reach the caller unchanged, so a false
                    // return means only that a system was never set, not that a conversion failed.
                    throw;
                }
            }
            return finished;
        }
        /// <summary>
        /// TransformPoint converts one Point in the source Coordinate System
        /// to a geographic GeoPoint in the Target Coordinate System or vice versa.
        /// It creates a GeoPoint in the source representing the input point.
        /// This point is then converted to the correct GeoPoint from the source to the
        /// Target. 
        /// </summary>
        /// <param name="outGeoPoint">the converted geoPoint</param>
        /// <param name="inPoint">the original point</param>
        /// <param name="sourceToTarget">true if the GeoPoint should convert from source to Target</param>
        public bool TransformPoint(ref GeoPoint outGeoPoint, ref DPoint3d inPoint, bool sourceToTarget)
        {
            bool finished = false;
            outGeoPoint = new GeoPoint();
            // Both systems must have been assigned explicitly; otherwise the result is false and
            // outGeoPoint stays a new GeoPoint.
            if (m_sourceBeenInitialized && m_targetBeenInitialized)
            {
                BaseGeoCoordinateSystem first = Source;
                BaseGeoCoordinateSystem second = Target;
                if (!sourceToTarget)
                {
                    first = this.Target;
                    second = this.Source;
                }
                try
                {
                    GeoPoint firstLatLong = new GeoPoint();
                    first.LatLongFromCartesian(ref firstLatLong, ref inPoint);
                    // This overload stops before CartesianFromLatLong, so the result is the
                    // geographic position expressed in the second system's datum rather than a
                    // planar point.
                    second.LatLongFromLatLong(ref outGeoPoint, ref firstLatLong, first);
                    finished = true;
                }
                catch
                {
                    // Exceptions from the conversion calls reach the caller unchanged.
                    throw;
                }
            }
            return finished;
        }
        /// <summary>
        /// TransformGeoPoint converts a geographic geoCoordinate
        /// (in the source Coordinate System) to a geographic geoCoordinate 
        /// (in the Target Coordinate System) or vice versa.
        /// This point is converted to the correct GeoPoint from the source 
        /// to the Target. 
        /// </summary>
        /// <param name="outGeoPoint">the converted geoPoint</param>
        /// <param name="inGeoPoint">the original point</param>
        /// <param name="sourceToTarget">true if the GeoPoint should convert from source to Target</param>
        public bool TransformGeoPoint(ref GeoPoint outGeoPoint, ref GeoPoint inGeoPoint, bool sourceToTarget)
        {
            bool finished = false;
            outGeoPoint = new GeoPoint();
            // Both systems must have been assigned explicitly; otherwise the result is false and
            // outGeoPoint stays a new GeoPoint.
            if (m_sourceBeenInitialized && m_targetBeenInitialized)
            {
                BaseGeoCoordinateSystem first = Source;
                BaseGeoCoordinateSystem second = Target;
                if (!sourceToTarget)
                {
                    first = this.Target;
                    second = this.Source;
                }
                try
                {
                    // The input is taken as already geographic in the first system, so only the
                    // datum change is applied, with no Cartesian step on either side.
                    second.LatLongFromLatLong(ref outGeoPoint, ref inGeoPoint, first);
                    finished = true;
                }
                catch
                {
                    // Exceptions from the conversion calls reach the caller unchanged.
                    throw;
                }
            }
            return finished;
        }
        /// <summary>
        /// TransformGeoPoint converts a geographic geoCoordinate
        /// (in the source Coordinate System) to a Point (in the Target Coordinate System) 
        /// or vice versa. This geoGraphic Point is converted to the correct geoPoint
        /// in local units via the source to the Target System. 
        /// </summary>
        /// <param name="outPoint">the Point in with the TargetGCS</param>
        /// <param name="inGeoPoint">the geographic point</param>
        /// <param name="sourceToTarget">true if the GeoPoint should convert from source to Target</param>
        public bool TransformGeoPoint(ref DPoint3d outPoint, ref GeoPoint inGeoPoint, bool sourceToTarget)
        {
            bool finished = false;
            outPoint = new DPoint3d(0.0, 0.0, 0.0);
            // Both systems must have been assigned explicitly; otherwise the result is false and
            // outPoint stays at (0,0,0).
            if (m_sourceBeenInitialized && m_targetBeenInitialized)
            {
                BaseGeoCoordinateSystem first = Source;
                BaseGeoCoordinateSystem second = Target;
                if (!sourceToTarget)
                {
                    first = this.Target;
                    second = this.Source;
                }
                try
                {
                    GeoPoint secondLatLong = new GeoPoint();
                    // The input is taken as geographic in the first system; it is reprojected to
                    // the second system's datum before being turned into planar coordinates.
                    second.LatLongFromLatLong(ref secondLatLong, ref inGeoPoint, first);
                    // The planar output is in the second system's own units, so the same
                    // geographic input gives different numbers for a feet-based and a metre-based
                    // target.
                    second.CartesianFromLatLong(ref outPoint, ref secondLatLong);
                    finished = true;
                }
                catch
                {
                    // Exceptions from the conversion calls reach the caller unchanged.
                    throw;
                }
            }
            return finished;
        }

        #endregion

        #region "static helper methods"
        /// <summary>
        /// Helper to get the description string of any registered geocoordinate system.
        /// </summary>
        /// <param name="keyName">the key name of the geocoordinate system</param>
        /// <returns>the description string</returns>
        public static string GetDescriptionByName(string keyName)
        {
            // The key is passed to the library constructor as it stands, so an unknown key
            // surfaces as whatever that constructor does with it.
            BaseGeoCoordinateSystem gcs = new BaseGeoCoordinateSystem(keyName);
            if (gcs != null) return gcs.Description;
            return "";
        }
        /// <summary>
        /// this method takes a long and returns a NAD 1927 ProjType based on the 
        /// GroundReferenceTypeID from the DTM file GroundInfo
        /// Found in the SurveyProducer/Design/Survey_Net/GeoCoord/G_STATE.DIC
        /// under the Citation and ED50,NAD27 replacing the comma with a space.
        /// </summary>
        /// <param name="groundReferenceSystemZone">this value resides in the DTM GroundInfoStructure</param>
        /// <returns>the string that identifies the state plane system</returns>
        public static string GetNAD27StatePlaneReferenceCode(long groundReferenceSystemZone)
        {
            // An unknown zone number leaves the empty string, which callers can test for before
            // using the result as a key.
            string referenceCode = "";
            // Each test is independent and every zone number appears at most once, so the order of
            // the lines does not change the result; for example 4203 gives "TX-C" and 101 gives
            // "AL-E".
            if (groundReferenceSystemZone == 5001) referenceCode = "AK-1";
            if (groundReferenceSystemZone == 5010) referenceCode = "AK-10";
            if (groundReferenceSystemZone == 5002) referenceCode = "AK-2";
            if (groundReferenceSystemZone == 5003) referenceCode = "AK-3";
            if (groundReferenceSystemZone == 5004) referenceCode = "AK-4";
            if (groundReferenceSystemZone == 5005) referenceCode = "AK-5";
            if (groundReferenceSystemZone == 5006) referenceCode = "AK-6";
            if (groundReferenceSystemZone == 5007) referenceCode = "AK-7";
            if (groundReferenceSystemZone == 5008) referenceCode = "AK-8";
            if (groundReferenceSystemZone == 5009) referenceCode = "AK-9";
            if (groundReferenceSystemZone == 101) referenceCode = "AL-E";
            if (groundReferenceSystemZone == 102) referenceCode = "AL-W";
            if (groundReferenceSystemZone == 301) referenceCode = "AR-N";
            if (groundReferenceSystemZone == 302) referenceCode = "AR-S";
            if (groundReferenceSystemZone == 202) referenceCode = "AZ-C";
            if (groundReferenceSystemZone == 201) referenceCode = "AZ-E";
            if (groundReferenceSystemZone == 203) referenceCode = "AZ-W";
            if (groundReferenceSystemZone == 401) referenceCode = "CA-I";
            if (groundReferenceSystemZone == 402) referenceCode = "CA-II";
            if (groundReferenceSystemZone == 403) referenceCode = "CA-III";
            if (groundReferenceSystemZone == 404) referenceCode = "CA-IV";
            if (groundReferenceSystemZone == 405) referenceCode = "CA-V";
            if (groundReferenceSystemZone == 406) referenceCode = "CA-VI";
            if (groundReferenceSystemZone == 407) referenceCode = "CA-VII";
            if (groundReferenceSystemZone == 502) referenceCode = "CO-C";
            if (groundReferenceSystemZone == 501) referenceCode = "CO-N";
            if (groundReferenceSystemZone == 503) referenceCode = "CO-S";
            if (groundReferenceSystemZone == 600) referenceCode = "CT";
            if (groundReferenceSystemZone == 700) referenceCode = "DE";
            if (groundReferenceSystemZone == 901) referenceCode = "FL-E";
            if (groundReferenceSystemZone == 903) referenceCode = "FL-N";
            if (groundReferenceSystemZone == 902) referenceCode = "FL-W";
            if (groundReferenceSystemZone == 1001) referenceCode = "GA-E";
            if (groundReferenceSystemZone == 1002) referenceCode = "GA-W";
            if (groundReferenceSystemZone == 5101) referenceCode = "HI-1";
            if (groundReferenceSystemZone == 5102) referenceCode = "HI-2";
            if (groundReferenceSystemZone == 5103) referenceCode = "HI-3";
            if (groundReferenceSystemZone == 5104) referenceCode = "HI-4";
            if (groundReferenceSystemZone == 5105) referenceCode = "HI-5";
            if (groundReferenceSystemZone == 1401) referenceCode = "IA-N";
            if (groundReferenceSystemZone == 1402) referenceCode = "IA-S";
            if (groundReferenceSystemZone == 1102) referenceCode = "ID-C";
            if (groundReferenceSystemZone == 1101) referenceCode = "ID-E";
            if (groundReferenceSystemZone == 1103) referenceCode = "ID-W";
            if (groundReferenceSystemZone == 1201) referenceCode = "IL-E";
            if (groundReferenceSystemZone == 1202) referenceCode = "IL-W";
            if (groundReferenceSystemZone == 1301) referenceCode = "IN-E";
            if (groundReferenceSystemZone == 1302) referenceCode = "IN-W";
            if (groundReferenceSystemZone == 1501) referenceCode = "KS-N";
            if (groundReferenceSystemZone == 1502) referenceCode = "KS-S";
            if (groundReferenceSystemZone == 1601) referenceCode = "KY-N";
            if (groundReferenceSystemZone == 1602) referenceCode = "KY-S";
            if (groundReferenceSystemZone == 1701) referenceCode = "LA-N";
            if (groundReferenceSystemZone == 1703) referenceCode = "LA-O";
            if (groundReferenceSystemZone == 1702) referenceCode = "LA-S";
            if (groundReferenceSystemZone == 2001) referenceCode = "MA";
            if (groundReferenceSystemZone == 2002) referenceCode = "MA-IS";
            if (groundReferenceSystemZone == 1900) referenceCode = "MD";
            if (groundReferenceSystemZone == 1801) referenceCode = "ME-E";
            if (groundReferenceSystemZone == 1802) referenceCode = "ME-W";
            // Michigan zones use the "MI27" prefix, unlike the other NAD27 keys, which use the
            // bare state code.
            if (groundReferenceSystemZone == 2112) referenceCode = "MI27-C";
            if (groundReferenceSystemZone == 2111) referenceCode = "MI27-N";
            if (groundReferenceSystemZone == 2113) referenceCode = "MI27-S";
            if (groundReferenceSystemZone == 2202) referenceCode = "MN-C";
            if (groundReferenceSystemZone == 2201) referenceCode = "MN-N";
            if (groundReferenceSystemZone == 2203) referenceCode = "MN-S";
            if (groundReferenceSystemZone == 2402) referenceCode = "MO-C";
            if (groundReferenceSystemZone == 2401) referenceCode = "MO-E";
            if (groundReferenceSystemZone == 2403) referenceCode = "MO-W";
            if (groundReferenceSystemZone == 2301) referenceCode = "MS-E";
            if (groundReferenceSystemZone == 2302) referenceCode = "MS-W";
            if (groundReferenceSystemZone == 2502) referenceCode = "MT-C";
            if (groundReferenceSystemZone == 2501) referenceCode = "MT-N";
            if (groundReferenceSystemZone == 2503) referenceCode = "MT-S";
            if (groundReferenceSystemZone == 2601) referenceCode = "NB-N";
            if (groundReferenceSystemZone == 2602) referenceCode = "NB-S";
            if (groundReferenceSystemZone == 3200) referenceCode = "NC";
            if (groundReferenceSystemZone == 3301) referenceCode = "ND-N";
            if (groundReferenceSystemZone == 3302) referenceCode = "ND-S";
            if (groundReferenceSystemZone == 2800) referenceCode = "NH";
            if (groundReferenceSystemZone == 2900) referenceCode = "NJ";
            if (groundReferenceSystemZone == 3002) referenceCode = "NM-C";
            if (groundReferenceSystemZone == 3001) referenceCode = "NM-E";
            if (groundReferenceSystemZone == 3003) referenceCode = "NM-W";
            if (groundReferenceSystemZone == 2702) referenceCode = "NV-C";
            if (groundReferenceSystemZone == 2701) referenceCode = "NV-E";
            if (groundReferenceSystemZone == 2703) referenceCode = "NV-W";
            if (groundReferenceSystemZone == 3102) referenceCode = "NY-C";
            if (groundReferenceSystemZone == 3101) referenceCode = "NY-E";
            if (groundReferenceSystemZone == 3104) referenceCode = "NY-LI";
            if (groundReferenceSystemZone == 3103) referenceCode = "NY-W";
            if (groundReferenceSystemZone == 3401) referenceCode = "OH-N";
            if (groundReferenceSystemZone == 3402) referenceCode = "OH-S";
            if (groundReferenceSystemZone == 3501) referenceCode = "OK-N";
            if (groundReferenceSystemZone == 3502) referenceCode = "OK-S";
            if (groundReferenceSystemZone == 3601) referenceCode = "OR-N";
            if (groundReferenceSystemZone == 3602) referenceCode = "OR-S";
            if (groundReferenceSystemZone == 3701) referenceCode = "PA-N";
            if (groundReferenceSystemZone == 3702) referenceCode = "PA-S";
            if (groundReferenceSystemZone == 5201) referenceCode = "PR-1";
            if (groundReferenceSystemZone == 5202) referenceCode = "PR-2";
            if (groundReferenceSystemZone == 3800) referenceCode = "RI";
            if (groundReferenceSystemZone == 3901) referenceCode = "SC-N";
            if (groundReferenceSystemZone == 3902) referenceCode = "SC-S";
            if (groundReferenceSystemZone == 4001) referenceCode = "SD-N";
            if (groundReferenceSystemZone == 4002) referenceCode = "SD-S";
            if (groundReferenceSystemZone == 4100) referenceCode = "TN";
            if (groundReferenceSystemZone == 4203) referenceCode = "TX-C";
            if (groundReferenceSystemZone == 4201) referenceCode = "TX-N";
            if (groundReferenceSystemZone == 4202) referenceCode = "TX-NC";
            if (groundReferenceSystemZone == 4205) referenceCode = "TX-S";
            if (groundReferenceSystemZone == 4204) referenceCode = "TX-SC";
            if (groundReferenceSystemZone == 4302) referenceCode = "UT-C";
            if (groundReferenceSystemZone == 4301) referenceCode = "UT-N";
            if (groundReferenceSystemZone == 4303) referenceCode = "UT-S";
            if (groundReferenceSystemZone == 4501) referenceCode = "VA-N";
            if (groundReferenceSystemZone == 4502) referenceCode = "VA-S";
            if (groundReferenceSystemZone == 4400) referenceCode = "VT";
            if (groundReferenceSystemZone == 4601) referenceCode = "WA-N";
            if (groundReferenceSystemZone == 4602) referenceCode = "WA-S";
            if (groundReferenceSystemZone == 4802) referenceCode = "WI-C";
            if (groundReferenceSystemZone == 4801) referenceCode = "WI-N";
            if (groundReferenceSystemZone == 4803) referenceCode = "WI-S";
            if (groundReferenceSystemZone == 4701) referenceCode = "WV-N";
            if (groundReferenceSystemZone == 4702) referenceCode = "WV-S";
            if (groundReferenceSystemZone == 4901) referenceCode = "WY-E";
            if (groundReferenceSystemZone == 4902) referenceCode = "WY-EC";
            if (groundReferenceSystemZone == 4904) referenceCode = "WY-W";
            if (groundReferenceSystemZone == 4903) referenceCode = "WY-WC";
            return referenceCode;
        }
        /// <summary>
        /// this method takes a long and returns a NAD 1983 ProjType based on the 
        /// GroundReferenceTypeID from the DTM file GroundInfo
        /// Found in the SurveyProducer/Design/Survey_Net/GeoCoord/G_STATE.DIC
        /// under the Citation and ED50,NAD27 replacing the comma with a space.
        /// </summary>
        /// <param name="groundReferenceSystemZone">this value resides in the DTM GroundInfoStructure</param>
        /// <returns>the string that identifies the state plane system</returns>
        public static string GetNAD83StatePlaneReferenceCode(long groundReferenceSystemZone)
        {
            // An unknown zone number leaves the empty string, which callers can test for before
            // using the result as a key.
            string referenceCode = "";
            // Keys follow the NAD27 table with "83" inserted after the state code, for example
            // 4203 gives "TX83-C".
            if (groundReferenceSystemZone == 5001)
                referenceCode = "AK83-1";
            if (groundReferenceSystemZone == 5010)
                referenceCode = "AK83-10";
            if (groundReferenceSystemZone == 5002)
                referenceCode = "AK83-2";
            if (groundReferenceSystemZone == 5003)
                referenceCode = "AK83-3";
            if (groundReferenceSystemZone == 5004)
                referenceCode = "AK83-4";
            if (groundReferenceSystemZone == 5005)
                referenceCode = "AK83-5";
            if (groundReferenceSystemZone == 5006)
                referenceCode = "AK83-6";
            if (groundReferenceSystemZone == 5007)
                referenceCode = "AK83-7";
            if (groundReferenceSystemZone == 5008)
                referenceCode = "AK83-8";
            if (groundReferenceSystemZone == 5009)
                referenceCode = "AK83-9";
            if (groundReferenceSystemZone == 101)
                referenceCode = "AL83-E";
            if (groundReferenceSystemZone == 102)
                referenceCode = "AL83-W";
            if (groundReferenceSystemZone == 301)
                referenceCode = "AR83-N";
            if (groundReferenceSystemZone == 302)
                referenceCode = "AR83-S";
            if (groundReferenceSystemZone == 202)
                referenceCode = "AZ83-C";
            if (groundReferenceSystemZone == 201)
                referenceCode = "AZ83-E";
            if (groundReferenceSystemZone == 203)
                referenceCode = "AZ83-W";
            if (groundReferenceSystemZone == 401)
                referenceCode = "CA83-I";
            if (groundReferenceSystemZone == 402)
                referenceCode = "CA83-II";
            if (groundReferenceSystemZone == 403)
                referenceCode = "CA83-III";
            if (groundReferenceSystemZone == 404)
                referenceCode = "CA83-IV";
            if (groundReferenceSystemZone == 405)
                referenceCode = "CA83-V";
            if (groundReferenceSystemZone == 406)
                referenceCode = "CA83-VI";
            if (groundReferenceSystemZone == 502)
                referenceCode = "CO83-C";
            if (groundReferenceSystemZone == 501)
                referenceCode = "CO83-N";
            if (groundReferenceSystemZone == 503)
                referenceCode = "CO83-S";
            if (groundReferenceSystemZone == 600)
                referenceCode = "CT83";
            if (groundReferenceSystemZone == 700)
                referenceCode = "DE83";
            if (groundReferenceSystemZone == 901)
                referenceCode = "FL83-E";
            if (groundReferenceSystemZone == 903)
                referenceCode = "FL83-N";
            if (groundReferenceSystemZone == 902)
                referenceCode = "FL83-W";
            if (groundReferenceSystemZone == 1001)
                referenceCode = "GA83-E";
            if (groundReferenceSystemZone == 1002)
                referenceCode = "GA83-W";
            if (groundReferenceSystemZone == 5101)
                referenceCode = "HI83-1";
            if (groundReferenceSystemZone == 5102)
                referenceCode = "HI83-2";
            if (groundReferenceSystemZone == 5103)
                referenceCode = "HI83-3";
            if (groundReferenceSystemZone == 5104)
                referenceCode = "HI83-4";
            if (groundReferenceSystemZone == 5105)
                referenceCode = "HI83-5";
            if (groundReferenceSystemZone == 1401)
                referenceCode = "IA83-N";
            if (groundReferenceSystemZone == 1402)
                referenceCode = "IA83-S";
            if (groundReferenceSystemZone == 1102)
                referenceCode = "ID83-C";
            if (groundReferenceSystemZone == 1101)
                referenceCode = "ID83-E";
            if (groundReferenceSystemZone == 1103)
                referenceCode = "ID83-W";
            if (groundReferenceSystemZone == 1201)
                referenceCode = "IL83-E";
            if (groundReferenceSystemZone == 1202)
                referenceCode = "IL83-W";
            if (groundReferenceSystemZone == 1301)
                referenceCode = "IN83-E";
            if (groundReferenceSystemZone == 1302)
                referenceCode = "IN83-W";
            if (groundReferenceSystemZone == 1501)
                referenceCode = "KS83-N";
            if (groundReferenceSystemZone == 1502)
                referenceCode = "KS83-S";
            if (groundReferenceSystemZone == 1601)
                referenceCode = "KY83-N";
            if (groundReferenceSystemZone == 1602)
                referenceCode = "KY83-S";
            if (groundReferenceSystemZone == 1701)
                referenceCode = "LA83-N";
            if (groundReferenceSystemZone == 1703)
                referenceCode = "LA83-O";
            if (groundReferenceSystemZone == 1702)
                referenceCode = "LA83-S";
            if (groundReferenceSystemZone == 2001)
                referenceCode = "MA83";
            if (groundReferenceSystemZone == 2002)
                referenceCode = "MA83-IS";
            if (groundReferenceSystemZone == 1900)
                referenceCode = "MD83";
            if (groundReferenceSystemZone == 1801)
                referenceCode = "ME83-E";
            if (groundReferenceSystemZone == 1802)
                referenceCode = "ME83-W";
            if (groundReferenceSystemZone == 2112)
                referenceCode = "MI83-C";
            if (groundReferenceSystemZone == 2111)
                referenceCode = "MI83-N";
            if (groundReferenceSystemZone == 2113)
                referenceCode = "MI83-S";
            if (groundReferenceSystemZone == 2202)
                referenceCode = "MN83-C";
            if (groundReferenceSystemZone == 2201)
                referenceCode = "MN83-N";
            if (groundReferenceSystemZone == 2203)
                referenceCode = "MN83-S";
            if (groundReferenceSystemZone == 2402)
                referenceCode = "MO83-C";
            if (groundReferenceSystemZone == 2401)
                referenceCode = "MO83-E";
            if (groundReferenceSystemZone == 2403)
                referenceCode = "MO83-W";
            if (groundReferenceSystemZone == 2301)
                referenceCode = "MS83-E";
            if (groundReferenceSystemZone == 2302)
                referenceCode = "MS83-W";
            // Here single-zone numbers such as 2500, 2600, 5200 and 3900 are matched, each giving
            // one state-wide key, so the split-zone numbers that the NAD27 table accepts for those
            // states give an empty string here.
            if (groundReferenceSystemZone == 2500)
                referenceCode = "MT83";
            if (groundReferenceSystemZone == 2600)
                referenceCode = "NB83";
            if (groundReferenceSystemZone == 3200)
                referenceCode = "NC83";
            if (groundReferenceSystemZone == 3301)
                referenceCode = "ND83-N";
            if (groundReferenceSystemZone == 3302)
                referenceCode = "ND83-S";
            if (groundReferenceSystemZone == 2800)
                referenceCode = "NH83";
            if (groundReferenceSystemZone == 2900)
                referenceCode = "NJ83";
            if (groundReferenceSystemZone == 3002)
                referenceCode = "NM83-C";
            if (groundReferenceSystemZone == 3001)
                referenceCode = "NM83-E";
            if (groundReferenceSystemZone == 3003)
                referenceCode = "NM83-W";
            if (groundReferenceSystemZone == 2702)
                referenceCode = "NV83-C";
            if (groundReferenceSystemZone == 2701)
                referenceCode = "NV83-E";
            if (groundReferenceSystemZone == 2703)
                referenceCode = "NV83-W";
            if (groundReferenceSystemZone == 3102)
                referenceCode = "NY83-C";
            if (groundReferenceSystemZone == 3101)
                referenceCode = "NY83-E";
            if (groundReferenceSystemZone == 3104)
                referenceCode = "NY83-LI";
            if (groundReferenceSystemZone == 3103)
                referenceCode = "NY83-W";
            if (groundReferenceSystemZone == 3401)
                referenceCode = "OH83-N";
            if (groundReferenceSystemZone == 3402)
                referenceCode = "OH83-S";
            if (groundReferenceSystemZone == 3501)
                referenceCode = "OK83-N";
            if (groundReferenceSystemZone == 3502)
                referenceCode = "OK83-S";
            if (groundReferenceSystemZone == 3601)
                referenceCode = "OR83-N";
            if (groundReferenceSystemZone == 3602)
                referenceCode = "OR83-S";
            if (groundReferenceSystemZone == 3701)
                referenceCode = "PA83-N";
            if (groundReferenceSystemZone == 3702)
                referenceCode = "PA83-S";
            if (groundReferenceSystemZone == 5200)
                referenceCode = "PR83";
            if (groundReferenceSystemZone == 3800)
                referenceCode = "RI83";
            if (groundReferenceSystemZone == 3900)
                referenceCode = "SC83";
            if (groundReferenceSystemZone == 4001)
                referenceCode = "SD83-N";
            if (groundReferenceSystemZone == 4002)
                referenceCode = "SD83-S";
            if (groundReferenceSystemZone == 4100)
                referenceCode = "TN83";
            if (groundReferenceSystemZone == 4203)
                referenceCode = "TX83-C";
            if (groundReferenceSystemZone == 4201)
                referenceCode = "TX83-N";
            if (groundReferenceSystemZone == 4202)
                referenceCode = "TX83-NC";
            if (groundReferenceSystemZone == 4205)
                referenceCode = "TX83-S";
            if (groundReferenceSystemZone == 4204)
                referenceCode = "TX83-SC";
            if (groundReferenceSystemZone == 4302)
                referenceCode = "UT83-C";
            if (groundReferenceSystemZone == 4301)
                referenceCode = "UT83-N";
            if (groundReferenceSystemZone == 4303)
                referenceCode = "UT83-S";
            if (groundReferenceSystemZone == 4501)
                referenceCode = "VA83-N";
            if (groundReferenceSystemZone == 4502)
                referenceCode = "VA83-S";
            if (groundReferenceSystemZone == 4400)
                referenceCode = "VT83";
            if (groundReferenceSystemZone == 4601)
                referenceCode = "WA83-N";
            if (groundReferenceSystemZone == 4602)
                referenceCode = "WA83-S";
            if (groundReferenceSystemZone == 4802)
                referenceCode = "WI83-C";
            if (groundReferenceSystemZone == 4801)
                referenceCode = "WI83-N";
            if (groundReferenceSystemZone == 4803)
                referenceCode = "WI83-S";
            if (groundReferenceSystemZone == 4701)
                referenceCode = "WV83-N";
            if (groundReferenceSystemZone == 4702)
                referenceCode = "WV83-S";
            if (groundReferenceSystemZone == 4901)
                referenceCode = "WY83-E";
            if (groundReferenceSystemZone == 4902)
                referenceCode = "WY83-EC";
            if (groundReferenceSystemZone == 4904)
                referenceCode = "WY83-W";
            if (groundReferenceSystemZone == 4903)
                referenceCode = "WY83-WC";
            return referenceCode;
        }

        #endregion
    }
}
