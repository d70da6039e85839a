// Stand-in for the maker's Bentley.Geometry library: a 3D point (fields x, y, z; properties X, Y, Z).
namespace Bentley.Geometry
{
    public struct DPoint3d
    {
        public double x;
        public double y;
        public double z;

        public DPoint3d(double x, double y, double z)
        {
            this.x = x;
            this.y = y;
            this.z = z;
        }

        public double X { get { return x; } set { x = value; } }
        public double Y { get { return y; } set { y = value; } }
        public double Z { get { return z; } set { z = value; } }

        public override string ToString()
        {
            return x + "," + y + "," + z;
        }
    }
}
