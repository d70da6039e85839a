using System;
using Bentley.Geometry;

namespace Bentley.Civil.DTM
{
    /// <summary>
    /// Reports one duplicate point found in the model, with the feature type, id and user tag of
    /// the feature that created it.
    /// </summary>
    public class DTMDuplicatePointError
    {
        private double m_X;
        private double m_Y;
        private double m_Z;
        private DTMFeatureType m_dtmFeatureType;
        private DTMFeatureId m_dtmFeatureId;
        private long m_dtmUserTag;

        /// <summary>
        /// X of the duplicate point.
        /// </summary>
        public double X
        {
            get
            {
                return m_X;
            }
        }

        /// <summary>
        /// Y of the duplicate point.
        /// </summary>
        public double Y
        {
            get
            {
                return m_Y;
            }
        }

        /// <summary>
        /// Z of the duplicate point.
        /// </summary>
        public double Z
        {
            get
            {
                return m_Z;
            }
        }
        /// <summary>
        /// DTM Feature Type of the feature creating the duplicate point.
        /// </summary>
        public DTMFeatureType DtmFeatureType
        {
            get
            {
                return m_dtmFeatureType;
            }
        }
        /// <summary>
        /// DTM Feature Id of the feature creating the duplicate point.
        /// </summary>
        public DTMFeatureId DtmFeatureId
        {
            get
            {
                return m_dtmFeatureId;
            }
        }
        /// <summary>
        /// DTM User defined tag of the feature creating the duplicate point.
        /// </summary>
        public long DtmUserTag
        {
            get
            {
                return m_dtmUserTag;
            }
        }
    }
}
