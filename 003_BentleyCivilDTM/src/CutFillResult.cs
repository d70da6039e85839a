/*
 * Holds cut and fill volumes, an area and a balance area as read-only doubles. They are set once
 * through an internal constructor, so a result can be built only inside the assembly and can't be
 * changed after.
 */
namespace Bentley.Civil.DTM
{
    public class CutFillResult
    {
        double _cutVolume;
        double _fillVolume;
        double _balanceArea;
        double _area;

        /// <summary>
        /// Arguments are stored as given, with no checks; balanceArea is third and area fourth, and
        /// since both are doubles a swapped call would compile and go unnoticed.
        /// </summary>
        internal CutFillResult (double cutVolume, double fillVolume,
                                double balanceArea, double area)
        {
            _cutVolume = cutVolume;
            _fillVolume = fillVolume;
            _balanceArea = balanceArea;
            _area = area;
        }

        public double CutVolume
        {
            get
            {
                return _cutVolume;
            }
        }
        public double FillVolume
        {
            get
            {
                return _fillVolume;
            }
        }
        public double Area
        {
            get
            {
                return _area;
            }
        }
        public double BalanceArea
        {
            get
            {
                return _balanceArea;
            }
        }
    }
}
