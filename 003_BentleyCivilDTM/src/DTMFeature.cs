using Bentley.Geometry;

namespace Bentley.Civil.DTM
{
    /// <summary>
    /// A feature of a DTM, read through its native feature handle.
    /// </summary>
    public class DTMFeature
    {
        unsafe private IBcDTMFeature* m_nativeFeature;

        unsafe internal DTMFeature(IBcDTMFeature* dtmFeature)
        {
            m_nativeFeature = dtmFeature;
        }

        /// <summary>
        /// Gets the points of the feature.
        /// </summary>
        unsafe public DPoint3d[] GetPoints()
        {
            return NativeDTMInterop.DTMFeatureGetPoints(m_nativeFeature);
        }

        /// <summary>
        /// Gets the points of one element of the feature; a plain feature has the one element 0.
        /// </summary>
        public virtual DPoint3d[] GetElementPoints(int element)
        {
            return element == 0 ? GetPoints() : null;
        }
    }

    public partial class DTMSpot
    {
        unsafe internal DTMSpot(IBcDTMFeature* dtmFeature)
            : base(dtmFeature)
        {
        }
    }

    /// <summary>
    /// Editor of the triangles of a DTM, working on the DTM's own native model.
    /// </summary>
    public class DTMTinEditor
    {
        unsafe private IBcDTM* m_nativeDtm;

        unsafe internal DTMTinEditor(IBcDTM* nativeDtm)
        {
            m_nativeDtm = nativeDtm;
        }
    }
}
