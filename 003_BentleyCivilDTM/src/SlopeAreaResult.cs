/*
 * Holds one area value, set by an internal constructor and read-only afterwards.
 */
namespace Bentley.Civil.DTM
{
    public class SlopeAreaResult
    {
        double _area;

        public double Area
        {
            get
            {
                return _area;
            }
        }

        internal SlopeAreaResult(double area)
        {
            _area = area;
        }
    }
}
