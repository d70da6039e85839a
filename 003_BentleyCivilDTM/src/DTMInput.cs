using System;
using Bentley.Exceptions;
using Bentley.Geometry;

namespace Bentley.Civil.DTM
{
    /// <summary>
    /// The input side of the DTM: points and features added, XYZ import, browsing, filtering and
    /// the native handle's life (memory pressure, release).
    /// </summary>
    public partial class DTM
    {
        /// <summary>
        /// Wraps an existing native DTM; the native DTM is shared and stays alive until every
        /// wrapper is released.
        /// </summary>
        unsafe internal DTM(IBcDTM* nativeDtm)
        {
            this.m_autoUpdateMemoryPressure = true;
            this.m_memoryUsed = 0;
            NativeDTMInterop.DTMAddRef(nativeDtm);
            this.m_nativeDtm = nativeDtm;
            this.m_nativeDtmInput = NativeDTMInputInterop.DTMInputCreate(BcDTM);
            this.CheckMemoryPressure();
        }

        ~DTM()
        {
            this.Dispose(false);
        }

        /// <summary>
        /// Creates a DTM from an XYZ file: one point a line, x, y and z separated by blanks, tabs,
        /// commas or semicolons.
        /// </summary>
        /// <param name="fileName">The XYZ file.</param>
        /// <returns>A new DTM in data state holding the points.</returns>
        unsafe public static DTM ImportFromXyzFile(string fileName)
        {
            IBcDTM* nativeDtm = NativeDTMInterop.DTMImportXyzFile(fileName);
            DTMException.CheckForErrorStatus(nativeDtm == null ? 1 : 0);
            DTM dtm = new DTM(nativeDtm);
            // The wrapper holds its own reference: the one of the import is given back.
            NativeDTMInterop.DTMRelease(nativeDtm);
            return dtm;
        }

        /// <summary>
        /// Adds a point to the DTM.
        /// </summary>
        public void AddPoint(DPoint3d point)
        {
            AddPoints(new DPoint3d[] { point });
        }

        /// <summary>
        /// Adds points to the DTM.
        /// </summary>
        unsafe public void AddPoints(DPoint3d[] points)
        {
            if (points == null)
            {
                throw ThrowingPolicy.Apply(new ArgumentNullException("points"));
            }
            _dPoint3d* nativePoints;
            DTMHelpers.Copy(&nativePoints, points, points.Length);
            try
            {
                DTMException.CheckForErrorStatus(NativeDTMInputInterop.DTMInputAddPoints(NativeDTMInput, nativePoints, points.Length));
            }
            finally
            {
                Module1.bcMem_free(nativePoints);
            }
            this.CheckMemoryPressure();
        }

        public DTMFeatureId AddPointFeature(DPoint3d point)
        {
            return AddPointFeature(new DPoint3d[] { point }, 0);
        }

        public DTMFeatureId AddPointFeature(DPoint3d point, long userTag)
        {
            return AddPointFeature(new DPoint3d[] { point }, userTag);
        }

        public DTMFeatureId AddPointFeature(DPoint3d[] points)
        {
            return AddPointFeature(points, 0);
        }

        /// <summary>
        /// Adds a group of points as one point feature.
        /// </summary>
        public DTMFeatureId AddPointFeature(DPoint3d[] points, long userTag)
        {
            return AddFeature(points, DTMFeatureType.PointFeature, userTag);
        }

        unsafe private DTMFeatureId AddFeature(DPoint3d[] points, DTMFeatureType featureType, long userTag)
        {
            if (points == null)
            {
                throw ThrowingPolicy.Apply(new ArgumentNullException("points"));
            }
            _dPoint3d* nativePoints;
            DTMHelpers.Copy(&nativePoints, points, points.Length);
            long id;
            try
            {
                DTMException.CheckForErrorStatus(NativeDTMInputInterop.DTMInputAddFeature(NativeDTMInput, featureType, nativePoints, points.Length, userTag, out id));
            }
            finally
            {
                Module1.bcMem_free(nativePoints);
            }
            this.CheckMemoryPressure();
            return new DTMFeatureId(id);
        }

        /// <summary>
        /// Browses the linear features of a type; browsing stops when the delegate returns false.
        /// </summary>
        unsafe public void BrowseLinearFeatures(LinearFeaturesBrowsingCriteria criteria, DTMFeatureType featureType, LinearFeaturesBrowsingDelegate hdlP, object oArg)
        {
            if (criteria == null)
            {
                throw ThrowingPolicy.Apply(new ArgumentNullException("criteria"));
            }
            if (hdlP == null)
            {
                throw ThrowingPolicy.Apply(new ArgumentNullException("hdlP"));
            }
            foreach (TerrainEngine.DtmFeature feature in NativeDTMInterop.DTMGetFeatures(BcDTM, featureType))
            {
                DTMFeatureInfo info = new DTMFeatureInfo(new DTMFeatureId(feature.Id), featureType, feature.UserTag);
                if (!hdlP(info, Array.ConvertAll(feature.Points, NativeDTMInterop.ToPoint), oArg))
                {
                    break;
                }
            }
        }

        unsafe private void BrowseDynamicFeatures(BrowsingCriteria criteria, DTMDynamicFeatureType featureType, DynamicFeaturesBrowsingDelegate hdlP, object oArg)
        {
            foreach (DPoint3d[] points in NativeDTMInterop.DTMGetDynamicFeatures(BcDTM, featureType))
            {
                if (!hdlP(featureType, points, oArg))
                {
                    break;
                }
            }
        }

        /// <summary>
        /// Filters the points: a point within the z tolerance of a kept neighbour (in cells of the
        /// mean point spacing, twice that for the coarse option) is removed.
        /// </summary>
        public FilterResult TinFilterPoints(TinFilterCriteria criteria)
        {
            return Filter(false, criteria.ZTolerance, 0.0, (int)criteria.Option, 1);
        }

        /// <summary>
        /// Filters the points by tiles of TileLength: a tile keeps at least MaxTilePoints points.
        /// </summary>
        public FilterResult TileFilterPoints(TileFilterCriteria criteria)
        {
            return Filter(false, criteria.ZTolerance, criteria.TileLength, 1.0, criteria.MaxTilePoints);
        }

        public FilterResult TinFilterSinglePointPointFeatures(TinFilterCriteria criteria)
        {
            return Filter(true, criteria.ZTolerance, 0.0, (int)criteria.Option, 1);
        }

        public FilterResult TileFilterSinglePointPointFeatures(TileFilterCriteria criteria)
        {
            return Filter(true, criteria.ZTolerance, criteria.TileLength, 1.0, criteria.MaxTilePoints);
        }

        unsafe private FilterResult Filter(bool pointFeatures, double zTolerance, double cellSize, double spacingFactor, int minPerCell)
        {
            int before, after;
            DTMException.CheckForErrorStatus(NativeDTMInterop.DTMFilterPoints(BcDTM, pointFeatures, zTolerance, cellSize, spacingFactor, Math.Max(minPerCell, 1), out before, out after));
            this.CheckMemoryPressure();
            return new FilterResult(before, after, before == 0 ? 0.0 : 100.0 * (before - after) / before);
        }

        /// <summary>
        /// Tells the garbage collector how much native memory this DTM holds, when
        /// AutoUpdateMemoryPressure is on.
        /// </summary>
        unsafe private void CheckMemoryPressure()
        {
            if (!this.m_autoUpdateMemoryPressure || this.m_nativeDtm == null)
            {
                return;
            }
            uint used = NativeDTMInterop.DTMGetMemoryUsed(this.m_nativeDtm);
            if (used > this.m_memoryUsed)
            {
                GC.AddMemoryPressure(used - this.m_memoryUsed);
            }
            else if (used < this.m_memoryUsed)
            {
                GC.RemoveMemoryPressure(this.m_memoryUsed - used);
            }
            this.m_memoryUsed = used;
        }

        unsafe private void ReleaseNativeDtm()
        {
            if (this.m_memoryUsed > 0)
            {
                GC.RemoveMemoryPressure(this.m_memoryUsed);
                this.m_memoryUsed = 0;
            }
            if (this.m_nativeDtmInput != null)
            {
                NativeDTMInputInterop.DTMInputRelease(this.m_nativeDtmInput);
                this.m_nativeDtmInput = null;
            }
            if (this.m_nativeDtm != null)
            {
                NativeDTMInterop.DTMRelease(this.m_nativeDtm);
                this.m_nativeDtm = null;
            }
        }
    }
}
