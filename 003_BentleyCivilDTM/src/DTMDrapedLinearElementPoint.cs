/*
 * Carries one draped point as data read through getters only: its code, distance along the line,
 * 3D coordinates and feature ids.
 */
using Bentley.Geometry;

namespace Bentley.Civil.DTM
 {
    public class DTMDrapedLinearElementPoint
     {
        private DTMDrapedLinearElementPointCode m_code;
        private double m_distanceAlong;
        private DPoint3d m_coordinates;
        private DTMFeatureId[] m_featureIds;

        public DTMDrapedLinearElementPointCode Code
         {
            get { return m_code; }
        }
        public double DistanceAlong
         {
            get { return m_distanceAlong; }
        }
        public DPoint3d Coordinates
         {
            get { return m_coordinates; }
        }
        /// <summary>
        /// Returns the stored array itself, so a caller writing into it changes this point's ids.
        /// </summary>
        public DTMFeatureId[] FeatureIds
         {
            get { return m_featureIds; }
        }
    }
}
