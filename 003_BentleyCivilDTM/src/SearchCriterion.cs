/*
 * Defines option objects handed to DTM queries. BrowsingCriteria holds the shared fence points,
 * fence option, fence type and cache size. Each subclass adds a limit or setting for one kind of
 * query, and several add nothing. SetFenceToBlock turns a range into a closed five-point rectangle
 * with type Block and option Overlap. FencePoints and DoubleRange copy their input on set, while
 * the other array properties keep the caller's array.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace Bentley.Civil.DTM
{
    /// <summary>
    /// Does not derive from BrowsingCriteria, so it carries no fence or cache size; FeatureTypes
    /// stays null until assigned.
    /// </summary>
    public class CrossingFeaturesBrowsingCriteria
    {
        DTMFeatureType[] m_featureList;

        /// <summary>
        /// List of features to visit.
        /// </summary>
        public DTMFeatureType[] FeatureTypes
        {
            get
            {
                return m_featureList;
            }
            set
            {
                m_featureList = value;
            }
        }
    }

    /// <summary>
    /// Also independent of BrowsingCriteria; the intervals are stored as given, with no check that
    /// major exceeds minor or that either is positive.
    /// </summary>
    public class SlopeIndicatorsBrowsingCriteria
    {
        double _majorInterval;
        double _minorInterval;

        /// <summary>
        /// Major interval to draw intermediate ribbing.
        /// </summary>
        public double MajorInterval
        {
            get
            {
                return _majorInterval;
            }
            set
            {
                _majorInterval = value;
            }
        }

        /// <summary>
        /// Minor interval to draw intermediate ribbing.
        /// </summary>
        public double MinorInterval
        {
            get
            {
                return _minorInterval;
            }
            set
            {
                _minorInterval = value;
            }
        }

        public SlopeIndicatorsBrowsingCriteria(double majorInterval, double minorInterval)
        {
            _majorInterval = majorInterval;
            _minorInterval = minorInterval;
        }
    }

    public class PathTracingCriteria
    {
        public PathTracingCriteria()
        {
        }
    }

    public class LineTracingCriteria
    {
    }

    public class BrowsingCriteria
    {
        Bentley.Geometry.DPoint3d[] _fencePoints;
        DTMFenceOption _fenceOption;
        DTMFenceType _fenceType;
        int _cacheSize;
        /// <summary>
        /// Builds the corners counter-clockwise from Low: for Low (0,0) and High (10,5) the points
        /// are (0,0), (10,0), (10,5), (0,5), then (0,0) again, with every z forced to 0 and the
        /// range's z ignored.
        /// </summary>
        public void SetFenceToBlock(Bentley.Geometry.DRange3d value)
        {
            Bentley.Geometry.DPoint3d[] points =
                new Bentley.Geometry.DPoint3d[5];
            points[0].x = value.Low.x;
            points[0].y = value.Low.y;
            points[0].z = 0.0;
            points[1].x = value.High.x;
            points[1].y = value.Low.y;
            points[1].z = 0.0;
            points[2].x = value.High.x;
            points[2].y = value.High.y;
            points[2].z = 0.0;
            points[3].x = value.Low.x;
            points[3].y = value.High.y;
            points[3].z = 0.0;
            // Repeating the first corner closes the ring, giving five points for four sides.
            points[4] = points[0];

            // Goes through the FencePoints setter, so the stored fence is a copy of this local
            // array.
            FencePoints = points;
            // Overwrites any option and type set earlier; set FenceOption or FenceType afterwards
            // to change them.
            _fenceOption = DTMFenceOption.Overlap;
            _fenceType = DTMFenceType.Block;
        }

        public int CacheSize
        {
            get
            {
                return _cacheSize;
            }
            set
            {
                _cacheSize = value;
            }
        }
        public Bentley.Geometry.DPoint3d[] FencePoints
        {
            get
            {
                return _fencePoints;
            }
            set
            {
                // Reading value.Length means assigning null throws NullReferenceException, so a
                // null fence exists only as the constructor default.
                Bentley.Geometry.DPoint3d[] pts =
                    new Bentley.Geometry.DPoint3d[value.Length];
                _fencePoints = pts;
                value.CopyTo(pts, 0);
            }
        }

        public DTMFenceOption FenceOption
        {
            get
            {
                return _fenceOption;
            }
            set
            {
                _fenceOption = value;
            }
        }
        public DTMFenceType FenceType
        {
            get
            {
                return _fenceType;
            }
            set
            {
                _fenceType = value;
            }
        }

        /// <summary>
        /// A fresh object has type Shape but no fence points, so FencePoints reads null until
        /// assigned or until SetFenceToBlock is called.
        /// </summary>
        public BrowsingCriteria()
        {
            _fenceOption = DTMFenceOption.Internal;
            _fenceType = DTMFenceType.Shape;
            _fencePoints = null;
            _cacheSize = 10000;
        }
    }

    public class PointsBrowsingCriteria : BrowsingCriteria
    {
        int m_maxPoints;
        PointSelection m_pointOption;
        public int MaxPoints
        {
            get
            {
                return m_maxPoints;
            }
            set
            {
                m_maxPoints = value;
            }
        }
        public PointSelection SelectionOption
        {
            get
            {
                return m_pointOption;
            }
            set
            {
                m_pointOption = value;
            }
        }

        /// <summary>
        /// The base constructor runs first, so the fence defaults apply; then the point limit is
        /// set to 10000 with AllPoints selection.
        /// </summary>
        public PointsBrowsingCriteria()
        {
            m_maxPoints = 10000;
            m_pointOption = PointSelection.AllPoints;
        }
    }

    public class LinearFeaturesBrowsingCriteria : BrowsingCriteria
    {
        int m_maxSpots;

        public int MaxSpots
        {
            get
            {
                return m_maxSpots;
            }
            set
            {
                m_maxSpots = value;
            }
        }

        public LinearFeaturesBrowsingCriteria()
        {
            m_maxSpots = 10000;
        }
    }

    public class PointFeaturesBrowsingCriteria : BrowsingCriteria
    {
        int m_maxSpots;

        public int MaxPoints
        {
            get
            {
                return m_maxSpots;
            }
            set
            {
                m_maxSpots = value;
            }
        }
        public PointFeaturesBrowsingCriteria()
        {
            m_maxSpots = 10000;
        }
    }

    public class DynamicFeaturesBrowsingCriteria : BrowsingCriteria
    {
        int m_maxSpots;

        public int MaxSpots
        {
            get
            {
                return m_maxSpots;
            }
            set
            {
                m_maxSpots = value;
            }
        }
        public DynamicFeaturesBrowsingCriteria()
        {
            m_maxSpots = 10000;
        }
    }

    public class TriangleMeshBrowsingCriteria : BrowsingCriteria
    {
        int m_maxTriangles;

        public int MaxTriangles
        {
            get
            {
                return m_maxTriangles;
            }
            set
            {
                m_maxTriangles = value;
            }
        }

        /// <summary>
        /// The triangle limit starts at 50000, five times the 10000 used by the other limits in
        /// these criteria.
        /// </summary>
        public TriangleMeshBrowsingCriteria()
        {
            m_maxTriangles = 50000;
        }
    }

    /// <summary>
    /// VolumePolygon is held apart from the inherited FencePoints, and neither RangeTable nor
    /// VolumePolygon has a default, so both start null.
    /// </summary>
    public class VolumeCriteria : BrowsingCriteria
    {
        VolumeRange[] m_volumeRange;
        Bentley.Geometry.DPoint3d[] m_volumePolygon;

        public VolumeRange[] RangeTable
        {
            get
            {
                return m_volumeRange;
            }
            set
            {
                m_volumeRange = value;
            }
        }

        public Bentley.Geometry.DPoint3d[] VolumePolygon
        {
            get
            {
                return m_volumePolygon;
            }

            set
            {
                m_volumePolygon = value;
            }
        }
        /// <summary>
        /// Counts VolumePolygon points, not RangeTable entries; reading it before VolumePolygon is
        /// set throws NullReferenceException.
        /// </summary>
        public int Length
        {
            get
            {
                return m_volumePolygon.Length;
            }
        }
    }

    public class CatchmentsBrowsingCriteria : BrowsingCriteria
    {

    }

    public class LowPointsBrowsingCriteria : BrowsingCriteria
    {
    }

    public class HighPointsBrowsingCriteria : BrowsingCriteria
    {
    }

    public class RidgeLinesBrowsingCriteria : BrowsingCriteria
    {
    }

    public class SumpLinesBrowsingCriteria : BrowsingCriteria
    {
    }

    public class TrianglesBrowsingCriteria : BrowsingCriteria
    {
    }

    public class TriangleEdgesBrowsingCriteria : BrowsingCriteria
    {
    }

    /// <summary>
    /// PolygonizedResult is marshalled as one byte in both directions.
    /// </summary>
    public class AnalyzingBrowsingCriteria : BrowsingCriteria
    {
        bool _polygonizedResult;
        IEnumerable<Bentley.Geometry.DInterval1d> _doubleRange;

        public bool PolygonizedResult
        {
            [param: MarshalAs(UnmanagedType.U1)]
            set
            {
                _polygonizedResult = value;
            }
            [return: MarshalAs(UnmanagedType.U1)]
            get
            {
                return _polygonizedResult;
            }
        }

        public IEnumerable<Bentley.Geometry.DInterval1d> DoubleRange
        {
            set
            {
                // Copies the sequence into a new List at assignment, so later changes to the
                // source don't show through the getter; a null value throws ArgumentNullException
                // from the List constructor.
                List<Bentley.Geometry.DInterval1d> testList = new List<Bentley.Geometry.DInterval1d>(value);
                _doubleRange = testList;
            }
            get
            {
                return _doubleRange;
            }
        }
    }
}
