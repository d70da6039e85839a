/*
 * Treats a spot as a single element: index 0 returns GetPoints, and any other index returns null.
 */
using Bentley.Geometry;

namespace Bentley.Civil.DTM
 {
    public partial class DTMSpot : DTMFeature
     {
        public override DPoint3d[] GetElementPoints(int element)
         {
            if (element == 0)
             {
                return GetPoints ();
            }

            return null;
        }
    }
}
