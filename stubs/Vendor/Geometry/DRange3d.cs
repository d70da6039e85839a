// Stand-in for the maker's Bentley.Geometry library: a 3D range given by its low and high corners.
namespace Bentley.Geometry
{
    public struct DRange3d
    {
        public DPoint3d low;
        public DPoint3d high;

        public DPoint3d Low { get { return low; } set { low = value; } }
        public DPoint3d High { get { return high; } set { high = value; } }
    }
}
