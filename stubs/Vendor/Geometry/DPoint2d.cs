// Stand-in for the maker's Bentley.Geometry library: a 2D point (fields x, y).
namespace Bentley.Geometry
{
    public struct DPoint2d
    {
        public double x;
        public double y;
    }
}
