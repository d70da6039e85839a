/*
 * Exposes volume results as read-only values: cut, fill, balance and area volumes, from and to
 * areas, the count and area of cells used, and an array of VolumePolygon objects, each with its
 * own point array. Both classes offer only getters, and their counts are the lengths of the arrays
 * they hold.
 */
using Bentley.Geometry;

namespace Bentley.Civil.DTM
{
    public class VolumePolygon 
    {
        DPoint3d[] _points;

        public DPoint3d[] Points
        {
            get
            { 
                return _points;
            }
        }

        /// <summary>
        /// Reads the length of the held array, so Points must be non-null before NumPoints is used.
        /// </summary>
        public int NumPoints
        {
            get 
            {
                return _points.Length;
            }
        }
    }

    public class VolumeResult
    {
        double _cutVolume;
        double _fillVolume;
        double _balanceVolume;
        double _areaVolume;
        double _fromArea;
        double _toArea;
        int _numCellsUsed;
        double _cellArea;
        VolumePolygon[] _volumePolygons;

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
        
        public double AreaVolume
        {
            get
            {
                return _areaVolume;
            }
        }

        public double BalanceVolume
        {
            get
            {
                return _balanceVolume;
            }
        }

        public double FromArea
        {
            get
            {
                return _fromArea;
            }
        }

        public double ToArea
        {
            get
            {
                return _toArea;
            }
        }

        public int NumCellsUsed
        {
            get
            {
                return _numCellsUsed;
            }
        }

        public double CellArea
        {
            get
            {
                return _cellArea;
            }
        }

        /// <summary>
        /// Counts the VolumePolygons array rather than a stored number, so it always equals
        /// VolumePolygons.Length and needs that array to be non-null.
        /// </summary>
        public int NumVolumePolygons
        {
            get
            {
                return _volumePolygons.Length;
            }
        }
        
        public VolumePolygon[] VolumePolygons
        {
            get
            {
                return _volumePolygons;
            }
        }

    }


}
