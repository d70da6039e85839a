/*
 * Immutable pair of a LAS feature type and its point count. The constructor is internal, so only
 * code in this assembly, such as LasFile, can create instances.
 */
namespace Bentley.Civil.DTM {
	public class LasFeature
	{
		private LasFeatureType m_lasFeatureType;

		private int m_numFeaturePts;

		public LasFeatureType FeatureType
		{
			get
			{
				return m_lasFeatureType;
			}
		}

		public int NumFeaturePts
		{
			get
			{
				return m_numFeaturePts;
			}
		}

		internal LasFeature(LasFeatureType type, int numPts)
		{
			m_lasFeatureType = type;
			m_numFeaturePts = numPts;
		}
	}
}
