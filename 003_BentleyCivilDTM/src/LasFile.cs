/*
 * Holds a file name and converts two parallel native arrays of twelve ints into LasFeature
 * objects. CreateLasFeatureArray makes two passes over the slots. The first pass counts nonzero
 * entries in lasFeatureType so the result array is sized exactly. The second creates one
 * LasFeature per nonzero slot, using the slot index as the LasFeatureType and reading the matching
 * numFeaturePts entry.
 */
using System.Runtime.CompilerServices;
using System.Security;
using System.Security.Permissions;

namespace Bentley.Civil.DTM {
	public class LasFile
	{
		private string m_fileName;

		public LasFile(string fileName)
		{
			m_fileName = fileName;
		}

		private unsafe LasFeature[] CreateLasFeatureArray(int* lasFeatureType, int* numFeaturePts)
		{
			int num = 0;
			int num2 = 0;
			do
			{
				if (lasFeatureType[num2] != 0)
				{
					num++;
				}
				num2++;
			}
			while (num2 < 12);
			LasFeature[] array = new LasFeature[num];
			int num3 = 0;
			int num4 = 0;
			do
			{
				if (lasFeatureType[num4] != 0)
				{
					// For example, if only slots 2 and 9 are nonzero, the result holds two
					// features, Ground and Water, in slot order with their counts.
					array[num3] = new LasFeature((LasFeatureType)num4, numFeaturePts[num4]);
					num3++;
				}
				num4++;
			}
			while (num4 < 12);
			return array;
		}
	}
}
