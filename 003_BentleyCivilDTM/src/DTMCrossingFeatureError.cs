using System;
using Bentley.Geometry;

namespace Bentley.Civil.DTM
{
    /// <summary>
    /// Reports two features crossing in plan: the shared XY point, and for each feature its type,
    /// id, segment offset, elevation and distance along it to the crossing.
    /// </summary>
    public class DTMCrossingFeatureError
    {
        private double m_intersectionX;
        private double m_intersectionY;
        private DTMFeatureType m_dtmFeatureType1;
        private DTMFeatureId m_dtmFeatureId1;
        private int m_segmentOfset1;
        private double m_elevation1;
        private double m_distance1;
        private DTMFeatureType m_dtmFeatureType2;
        private DTMFeatureId m_dtmFeatureId2;
        private int m_segmentOfset2;
        private double m_elevation2;
        private double m_distance2;

        /// <summary>
        /// 2D Intersection point between the 2 crossing features.
        /// </summary>
        public DPoint2d IntersectionPointXY
        {
            get
            {
                // Builds a new 2D point on every call, so changing the returned value does not
                // alter this error.
                DPoint2d pt2D = new DPoint2d ();
                pt2D.x = m_intersectionX;
                pt2D.y = m_intersectionY;
                return pt2D;
            }
        }

        /// <summary>
        /// DTM Feature Type of the first feature causing the crossing.
        /// </summary>
        public DTMFeatureType TypeOfFeature1
        {
            get
            {
                return m_dtmFeatureType1;
            }
        }
        /// <summary>
        /// DTM Feature Id of the first feature causing the crossing.
        /// </summary>
        public DTMFeatureId IdOfFeature1
        {
            get
            {
                return m_dtmFeatureId1;
            }
        }
        /// <summary>
        /// Segment offset where the crossing occurs on the first feature.
        /// </summary>
        public int SegmentOfsetOnFeature1
        {
            // Segment offset on the first feature; the meaning of the value comes from the native
            // engine.
            get
            {
                return m_segmentOfset1;
            }
        }
        /// <summary>
        /// Elevation of the crossing on the first feature.
        /// </summary>
        public double ElevationOnFeature1
        {
            // The two elevations are reported separately, so the features can cross at the same XY
            // but different heights.
            get
            {
                return m_elevation1;
            }
        }
        /// <summary>
        /// Distance along the first feature to the crossing.
        /// </summary>
        public double DistanceOnFeature1
        {
            get
            {
                return m_distance1;
            }
        }

        /// <summary>
        /// DTM Feature Type of the second feature causing the crossing.
        /// </summary>
        public DTMFeatureType TypeOfFeature2
        {
            get
            {
                return m_dtmFeatureType2;
            }
        }
        /// <summary>
        /// DTM Feature Id of the second feature causing the crossing.
        /// </summary>
        public DTMFeatureId IdOfFeature2
        {
            get
            {
                return m_dtmFeatureId2;
            }
        }
        /// <summary>
        /// Segment offset where the crossing occurs on the second feature.
        /// </summary>
        public int SegmentOfsetOnFeature2
        {
            get
            {
                return m_segmentOfset2;
            }
        }
        /// <summary>
        /// Elevation of the crossing on the second feature.
        /// </summary>
        public double ElevationOfFeature2
        {
            get
            {
                return m_elevation2;
            }
        }
        /// <summary>
        /// Distance along the second feature to the crossing.
        /// </summary>
        public double DistanceOnFeature2
        {
            get
            {
                return m_distance2;
            }
        }
    }
}
