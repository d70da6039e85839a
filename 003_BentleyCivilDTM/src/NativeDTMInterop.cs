using System;
using System.Collections.Generic;
using System.Linq;
using Bentley.Geometry;
using TerrainEngine;

namespace Bentley.Civil.DTM
{
    /// <summary>
    /// The calls of DTM into the terrain engine, on the native model handle. Each call that can
    /// fail returns an engine status (0 for success) for DTMException.CheckForErrorStatus.
    /// </summary>
    internal static unsafe class NativeDTMInterop
    {
        const int TinStateTriangulated = 3;
        const int TinStateData = 1;

        static DtmObject Model(IBcDTM* dtm)
        {
            DtmObject model = Engine.Get(dtm);
            if (model == null)
            {
                throw new ArgumentException("Unknown native DTM handle.");
            }
            return model;
        }

        internal static IBcDTM* DTMCreate()
        {
            return Engine.Create();
        }

        internal static IBcDTM* DTMCreateWithMemoryPreAllocation(int iniPoint, int incPoint)
        {
            IBcDTM* dtm = Engine.Create();
            DTMSetMemoryAllocationParams(dtm, iniPoint, incPoint);
            return dtm;
        }

        /// <summary>
        /// The handles hold native memory blocks of a serialized DTM, which this engine never
        /// writes (DTM.GetHandles returns null): a DTM is made only for handles that carry none.
        /// </summary>
        internal static IBcDTM* DTMImportFromHandles(DTMHandles handles)
        {
            if (handles == null || handles.Header != IntPtr.Zero)
            {
                return null;
            }
            return Engine.Create();
        }

        internal static IBcDTM* DTMImportXyzFile(string fileName)
        {
            return Engine.ImportXyzFile(fileName);
        }

        internal static void DTMAddRef(IBcDTM* dtm)
        {
            Engine.AddRef(dtm);
        }

        internal static void DTMRelease(IBcDTM* dtm)
        {
            Engine.Release(dtm);
        }

        internal static int DTMGetLastErrorNumber()
        {
            return Engine.LastErrorNumber;
        }

        internal static string DTMGetLastErrorMessage()
        {
            return Engine.LastErrorMessage;
        }

        internal static uint DTMGetMemoryUsed(IBcDTM* dtm)
        {
            DtmObject model = Engine.Get(dtm);
            return model == null ? 0 : model.MemorySize;
        }

        internal static int DTMGetTinState(IBcDTM* dtm)
        {
            return Model(dtm).IsTriangulated ? TinStateTriangulated : TinStateData;
        }

        internal static int DTMTriangulate(IBcDTM* dtm)
        {
            string error = Model(dtm).Triangulate();
            return error == null ? Engine.Success : Engine.Fail(10, error);
        }

        internal static int DTMValidateTriangulation(IBcDTM* dtm)
        {
            DtmObject model = Model(dtm);
            if (!model.IsTriangulated || model.Triangles.Count == 0)
            {
                return Engine.Fail(11, "The DTM is not triangulated.");
            }
            foreach (int[] t in model.Triangles)
            {
                if (DtmObject.Cross(model.Vertices[t[0]], model.Vertices[t[1]], model.Vertices[t[2]]) <= 0)
                {
                    return Engine.Fail(12, "The triangulation holds a degenerate or reversed triangle.");
                }
            }
            return Engine.Success;
        }

        internal static int DTMSetTriangulationParameters(IBcDTM* dtm, double pointTol, double lineTol, int edgeOption, double maxSide)
        {
            DtmObject model = Model(dtm);
            if (edgeOption < 1 || edgeOption > 3 || pointTol < 0 || lineTol < 0 || maxSide < 0)
            {
                return Engine.Fail(13, "Invalid triangulation parameters.");
            }
            // 0.0 invokes the default tolerance.
            model.PointTolerance = pointTol == 0.0 ? 1e-6 : pointTol;
            model.LineTolerance = lineTol == 0.0 ? 1e-6 : lineTol;
            model.EdgeOption = edgeOption;
            model.MaxSide = maxSide;
            return Engine.Success;
        }

        internal static long DTMGetPointsCount(IBcDTM* dtm)
        {
            return Model(dtm).PointsCount;
        }

        internal static long DTMGetLinesCount(IBcDTM* dtm)
        {
            return Model(dtm).LinesCount;
        }

        internal static long DTMGetTrianglesCount(IBcDTM* dtm)
        {
            DtmObject model = Model(dtm);
            return model.IsTriangulated ? model.Triangles.Count : 0;
        }

        internal static long DTMGetFeaturesCount(IBcDTM* dtm)
        {
            return Model(dtm).LiveFeatures.Count();
        }

        internal static long DTMGetBreakLinesCount(IBcDTM* dtm)
        {
            return Model(dtm).CountFeatures((int)DTMFeatureType.Breakline);
        }

        internal static long DTMGetVoidsCount(IBcDTM* dtm)
        {
            return Model(dtm).CountFeatures((int)DTMFeatureType.Void);
        }

        internal static long DTMGetIslandsCount(IBcDTM* dtm)
        {
            return Model(dtm).CountFeatures((int)DTMFeatureType.Island);
        }

        internal static long DTMGetHolesCount(IBcDTM* dtm)
        {
            return Model(dtm).CountFeatures((int)DTMFeatureType.Hole);
        }

        /// <summary>Removes, in one pass, the triangles on the hull whose hull edge is no feature line.</summary>
        internal static int DTMRemoveNonFeatureHullLines(IBcDTM* dtm)
        {
            DtmObject model = Model(dtm);
            if (!model.IsTriangulated)
            {
                return Engine.Fail(11, "The DTM is not triangulated.");
            }
            model.RemoveHullTriangles(e => !model.IsOnFeatureLine(model.Vertices[e.Item1], model.Vertices[e.Item2]), true);
            return Engine.Success;
        }

        internal static int DTMMerge(IBcDTM* dtm, IBcDTM* other)
        {
            DtmObject model = Model(dtm), source = Model(other);
            if (!source.IsTriangulated)
            {
                return Engine.Fail(11, "The DTM to merge is not triangulated.");
            }
            model.Append(source);
            return DTMTriangulate(dtm);
        }

        internal static int DTMMergeAdjacent(IBcDTM* dtm, IBcDTM* other)
        {
            return DTMMerge(dtm, other);
        }

        internal static int DTMCopyFromExt(IBcDTM* dtm, IBcDTM* other)
        {
            Model(dtm).Append(Model(other));
            return Engine.Success;
        }

        /// <summary>Transforms the model; type 2 offsets every z by the value.</summary>
        internal static int DTMTransform(IBcDTM* dtm, int type, double value)
        {
            if (type != 2)
            {
                return Engine.Fail(14, "Unknown transform type " + type + ".");
            }
            Model(dtm).Apply(p => new _dPoint3d { x = p.x, y = p.y, z = p.z + value });
            return Engine.Success;
        }

        internal static int DTMChangeUnit(IBcDTM* dtm, double xyFactor, double zFactor)
        {
            if (xyFactor <= 0 || zFactor <= 0)
            {
                return Engine.Fail(15, "Unit factors must be positive.");
            }
            Model(dtm).Apply(p => new _dPoint3d { x = p.x * xyFactor, y = p.y * xyFactor, z = p.z * zFactor });
            return Engine.Success;
        }

        internal static int DTMRefineCatchments(IBcDTM* dtm, double minLowPointDepth, double xMin, double yMin, double xMax, double yMax)
        {
            return Engine.Fail(16, "Catchment analysis is not available in this terrain engine.");
        }

        internal static int DTMRefineForCatchments(IBcDTM* dtm, double minLowPointDepth)
        {
            return Engine.Fail(16, "Catchment analysis is not available in this terrain engine.");
        }

        internal static int DTMPurgeDTMObject(IBcDTM* dtm, uint flags)
        {
            Model(dtm).Purge(flags);
            return Engine.Success;
        }

        internal static int DTMChangeState(IBcDTM* dtm)
        {
            Model(dtm).ToDataState();
            return Engine.Success;
        }

        internal static int DTMSetMemoryAllocationParams(IBcDTM* dtm, int initialPointSize, int incrementalPointSize)
        {
            if (initialPointSize < 0 || incrementalPointSize < 0)
            {
                return Engine.Fail(17, "Invalid memory allocation parameters.");
            }
            DtmObject model = Model(dtm);
            model.InitialPoints = initialPointSize;
            model.IncrementalPoints = incrementalPointSize;
            return Engine.Success;
        }

        internal static int DTMSetRollBack(IBcDTM* dtm)
        {
            Model(dtm).SetRollBack();
            return Engine.Success;
        }

        internal static int DTMFilterPoints(IBcDTM* dtm, bool pointFeatures, double zTolerance, double cellSize, double spacingFactor, int minPerCell, out int before, out int after)
        {
            DtmObject model = Model(dtm);
            before = model.Filter(pointFeatures, zTolerance, cellSize, spacingFactor, minPerCell);
            after = pointFeatures ? model.LiveFeatures.Count(f => !f.IsLinear && f.Points.Length == 1) : model.Points.Count;
            return Engine.Success;
        }

        internal static IEnumerable<DtmFeature> DTMGetFeatures(IBcDTM* dtm, DTMFeatureType featureType)
        {
            return Model(dtm).LiveFeatures.Where(f => f.Type == (int)featureType).ToList();
        }

        /// <summary>The triangles (closed, four points) or the edges (two points) of the triangulation.</summary>
        internal static IEnumerable<DPoint3d[]> DTMGetDynamicFeatures(IBcDTM* dtm, DTMDynamicFeatureType featureType)
        {
            DtmObject model = Model(dtm);
            if (featureType == DTMDynamicFeatureType.Triangle)
            {
                return model.Triangles.Select(t => new[] { t[0], t[1], t[2], t[0] }.Select(i => ToPoint(model.Vertices[i])).ToArray()).ToList();
            }
            if (featureType == DTMDynamicFeatureType.TriangleEdge)
            {
                return model.Edges().Select(e => new[] { ToPoint(model.Vertices[e.Item1]), ToPoint(model.Vertices[e.Item2]) }).ToList();
            }
            return new DPoint3d[0][];
        }

        internal static DPoint3d[] DTMFeatureGetPoints(IBcDTMFeature* feature)
        {
            DtmFeature target = Engine.Get(feature);
            return target == null ? null : target.Points.Select(ToPoint).ToArray();
        }

        internal static DPoint3d ToPoint(_dPoint3d point)
        {
            DPoint3d result = new DPoint3d();
            DTMHelpers.Copy(ref result, &point);
            return result;
        }
    }
}
