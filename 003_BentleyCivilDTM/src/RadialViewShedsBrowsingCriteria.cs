using Bentley.Geometry;
using Bentley.Civil.DTM.Internal;

namespace Bentley.Civil.DTM
{
    /// <summary>
    /// Used to determine a radial view shed which will be overlaid on all of the surfaces in the list.
    /// </summary>
    public class RadialViewShedsBrowsingCriteria : BrowsingCriteria
    {
        /// <summary>
        /// All view shed triangles are measured from this x, y, z location.
        /// </summary>
        private DPoint3d eyeLocation;
        /// <summary>
        /// Selects whether NumberRadials or RadialIncrement drives the radials; the other value is
        /// kept but not used.
        /// </summary>
        private RadialViewShedOption radialViewShedMethod;
        private double radialIncrement;
        private int numberRadials;

        /// <summary>
        /// Returns the x, y, z location which all triangles are measured from.
        /// </summary>
        public DPoint3d EyeLocation
        {
            get { return eyeLocation; }
            set { eyeLocation = value; }
        }

        /// <summary>
        /// Method used to determine which parameter to use to determine the radial view shed.
        /// </summary>
        public RadialViewShedOption RadialViewShedMethod
        {
            get { return radialViewShedMethod; }
            set { radialViewShedMethod = value; }
        }

        /// <summary>
        /// Specifies the number of radials from the location.
        /// </summary>
        public int NumberRadials
        {
            get { return numberRadials; }
            set { numberRadials = value; }
        }

        /// <summary>
        /// Specifies the delta degrees between radials.
        /// </summary>
        public double RadialIncrement
        {
            get { return radialIncrement; }
            set { radialIncrement = value; }
        }

        /// <summary>
        /// Public constructor for use by C#.
        /// </summary>
        /// <param name="eye">Eye location.</param>
        public RadialViewShedsBrowsingCriteria ( DPoint3d eye )
        {
            eyeLocation = eye;
            // By default the radial count is used, so the 1.0 increment below does not apply until
            // the method is changed.
            radialViewShedMethod = RadialViewShedOption.UseNumberOfRadials;
            radialIncrement = 1.0;
            // 360 radials over a full circle are 1 degree apart, matching the default increment of
            // 1.0.
            numberRadials = 360;
        }
    }

}
