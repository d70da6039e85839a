using Bentley.Civil.DTM;
using Bentley.Civil.DTM.Internal;

namespace Bentley.Civil.DTM
{
    /// <summary>
    /// Specifies options used in browing contours.
    /// </summary>
    public class ContoursBrowsingCriteria : BrowsingCriteria
    {
        /// <summary>
        /// When true, only the values in ContourValues are used and the interval, base elevation
        /// and other contour settings are ignored.
        /// </summary>
        private bool m_useOnlyContourValues;
        private double m_zLow;
        private double m_zHigh;
        private double m_baseElevation;
        private double m_interval;
        private double m_linearSmoothingFactor;
        private double m_splineSmoothingFactor;
        private bool m_maxSlopeOption;
        private double m_maxSlopeValue;
        private bool m_highLowOption;
        private double m_highLowContourInterval;
        private int m_splineDensification;
        /// <summary>
        /// Null means no explicit contour values, so this setting is ignored.
        /// </summary>
        private double[] m_contourValues;
        private DTMContourSmoothingMethod m_smoothingOption;

        /// <summary>
        /// Sets a low elevation range which limits the contour browse. This setting
        /// is only valid if contours are on the same plane. 
        /// </summary>
        public double ZLow
        {
            get { return m_zLow; }
            set { m_zLow = value; }
        }

        /// <summary>
        /// Sets a high elevation range which limits the countour browse. This setting
        /// is only valid if contours are on the same plane.
        /// </summary>
        public double ZHigh
        {
            get { return m_zHigh; }
            set { m_zHigh = value; }
        }

        /// <summary>
        /// Uses only the contour values given in the ContourValues double array. All other
        /// contour parameters are ignored.
        /// </summary>
        public bool UseOnlyContourValues
        {
            get { return m_useOnlyContourValues; }
            set { m_useOnlyContourValues = value; }
        }

        /// <summary>
        /// Sets the base elevation from which contour intervals are interpolated.
        /// </summary>
        public double BaseElevation
        {
            get { return m_baseElevation; }
            set { m_baseElevation = value; }
        }

        /// <summary>
        /// Sets the interval for contour generation.
        /// </summary>
        public double Interval
        {
            get { return m_interval; }
            set { m_interval = value; }
        }

        /// <summary>
        /// Sets the type of smoothing used for contours.
        /// </summary>
        public DTMContourSmoothingMethod SmoothingOption
        {
            get { return m_smoothingOption; }
            set { m_smoothingOption = value; }
        }

        /// <summary>
        /// Sets the linear smoothing method factor. A value from 0.0 to 1.0 specifies how smooth the contour display is.
        /// </summary>
        public double LinearSmoothingFactor
        {
            get { return m_linearSmoothingFactor; }
            set { m_linearSmoothingFactor = value; }
        }

        /// <summary>
        /// Sets the spline smoothing method factor. A value from 0.0 to 5.0 specifies how smooth the contour display is.
        /// </summary>
        public double SplineSmoothingFactor
        {
            get { return m_splineSmoothingFactor; }
            set { m_splineSmoothingFactor = value; }
        }

        /// <summary>
        /// Sets the number of spline points are interpolated between contour points for smoothing.
        /// </summary>
        public int SplineDensification
        {
            get { return m_splineDensification; }
            set { m_splineDensification = value; }
        }

        /// <summary>
        /// Sets a list of contour values to be used. If the array is null, this parameter
        /// is ignored.
        /// </summary>
        public double[] ContourValues
        {
            // The array is stored by reference, so changing its elements after assignment changes
            // the criteria.
            get { return m_contourValues; }
            set { m_contourValues = value; }
        }

        /// <summary>
        /// Displays or hides depression contours.
        /// </summary>
        public bool ShowDepressionContours
        {
            get { return m_highLowOption; }
            set { m_highLowOption = value; }
        }

        /// <summary>
        /// Sets an interval to use in generating depression contours.
        /// </summary>
        public double DepressionContourInterval
        {
            get { return m_highLowContourInterval; }
            set { m_highLowContourInterval = value; }
        }

        /// <summary>
        /// Limits contours based on slope.
        /// </summary>
        public bool LimitContoursToSlope
        {
            get { return m_maxSlopeOption; }
            set { m_maxSlopeOption = value; }
        }

        /// <summary>
        /// Sets the maximum slope that contour generation should be limited to.
        /// </summary>
        public double MaxSlopeValue
        {
            get { return m_maxSlopeValue; }
            set { m_maxSlopeValue = value; }
        }

        /// <summary>
        /// Constructor used to create an instance of ContoursBrowsingCriteria.  The only required
        /// parameter is a contour interval.  All other parameters can be defaulted.
        /// </summary>
        /// <param name="interval">Specifies the interval between contours.</param>
        public ContoursBrowsingCriteria ( double interval )
        {
            m_smoothingOption = DTMContourSmoothingMethod.None;
            // ZLow starts above ZHigh (1e+10 against -1e+10), an inverted range that no real
            // elevation band matches, so an unset range can be told apart from a real one.
            m_zLow = 1e+10;
            m_zHigh = -1e+10;
            m_baseElevation = 0.0;
            // Contours are interpolated from the base elevation at this interval; with base 0.0
            // and interval 2.0 they fall at ..., -2, 0, 2, 4, ...
            m_interval = interval;
            // Linear factor is expected in 0.0 to 1.0; the default 0.3 is used only when
            // SmoothingOption selects linear smoothing.
            m_linearSmoothingFactor = 0.3;		// Default value.
            // Spline factor is expected in 0.0 to 5.0; 2.5 is the middle of that range.
            m_splineSmoothingFactor = 2.5;		// Default value.
            // Five spline points are interpolated between each pair of contour points when spline
            // smoothing is used.
            m_splineDensification = 5;
            m_contourValues = null;
            m_useOnlyContourValues = false;
            m_maxSlopeOption = false;
            // A max slope of 0.0 only matters once LimitContoursToSlope is set to true.
            m_maxSlopeValue = 0.0;
            m_highLowOption = false;
            // Depression contours are off by default, but they keep a 1.0 interval ready for when
            // they are turned on.
            m_highLowContourInterval = 1.0;
        }
    }
}
