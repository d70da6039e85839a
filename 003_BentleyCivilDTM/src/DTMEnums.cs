/*
 * Declares small value holders for DTM data. MeshEdge pairs two vertex indices, DTMFeatureInfo
 * bundles a feature's id, type and user tag set once by an internal constructor, and
 * DTMDynamicFeatureInfo exposes a dynamic feature's type and point array through getters.
 */
using System;

namespace Bentley.Civil.DTM
{
    /// <summary>
    /// Public mutable fields with no ordering or equality rule, so an edge built as (3,7) keeps 3
    /// in Vertex1 and is not matched to (7,3).
    /// </summary>
    class MeshEdge
    {
        public int Vertex1;
        public int Vertex2;

        public MeshEdge(int vertex1, int vertex2)
        {
            Vertex1 = vertex1;
            Vertex2 = vertex2;
        }
    }

    public struct DTMFeatureInfo
    {
        DTMFeatureId m_dtmFeatureId;
        DTMFeatureType m_dtmFeatureType;
        Int64 m_dtmUserTag;
        internal DTMFeatureInfo(DTMFeatureId dtmFeatureId, 
                                DTMFeatureType dtmFeatureType, 
                                Int64 dtmUserTag)
        {
            m_dtmFeatureId = dtmFeatureId;
            m_dtmFeatureType = dtmFeatureType;
            m_dtmUserTag = dtmUserTag;
        }
        public DTMFeatureType DtmFeatureType
        {
            get
            {
                return m_dtmFeatureType;
            }
        }
        public DTMFeatureId DtmFeatureId
        {
            get
            {
                return m_dtmFeatureId;
            }
        }
        public Int64 DtmUserTag
        {
            get
            {
                return m_dtmUserTag;
            }
        }
    }

    /// <summary>
    /// With no constructor, a default instance reads FeatureType as 0 and FeaturePoints as null.
    /// </summary>
    public struct DTMDynamicFeatureInfo
    {
        DTMDynamicFeatureType dtmFeatureType;
        Bentley.Geometry.DPoint3d[] dtmFeaturePts;

        public DTMDynamicFeatureType FeatureType
        {
            get
            {
                return dtmFeatureType;
            }
        }
        public Bentley.Geometry.DPoint3d[] FeaturePoints
        {
            get
            {
                return dtmFeaturePts;
            }
        }
    }
}
