// Stand-in for the maker's native terrain engine: a terrain model that holds points and features,
// triangulates them (Delaunay on x and y, z carried; NetTopologySuite does the triangulation) and
// answers the states, counts and edits that 003's DTM asks for.
using System;
using System.Collections.Generic;
using System.Linq;
using NetTopologySuite.Geometries;
using NetTopologySuite.Triangulate;

namespace TerrainEngine
{
    /// <summary>A feature of the model: its type number (003's DTMFeatureType), tag and points.</summary>
    public class DtmFeature
    {
        public long Id;
        public int Type;
        public long UserTag;
        public _dPoint3d[] Points;
        public bool Deleted;
        public bool HasError;

        /// <summary>Point features (types 0 and 1) only add points; the others are lines.</summary>
        public bool IsLinear { get { return Type > 1; } }

        /// <summary>Voids (20), islands (21), holes (22) and the hull (23) are closed areas.</summary>
        public bool IsArea { get { return Type >= 20 && Type <= 23; } }
    }

    public class DtmObject
    {
        public const int Breakline = 10, Void = 20, Island = 21, Hole = 22, Hull = 23;
        const int EdgeRemoveMaxSide = 3;

        public readonly List<_dPoint3d> Points = new List<_dPoint3d>();
        public readonly List<DtmFeature> Features = new List<DtmFeature>();
        public readonly List<_dPoint3d> Vertices = new List<_dPoint3d>();
        public readonly List<int[]> Triangles = new List<int[]>();
        public bool IsTriangulated;
        public double PointTolerance = 1e-6, LineTolerance = 1e-6, MaxSide;
        public int EdgeOption = 1;
        public int InitialPoints, IncrementalPoints;
        long m_nextId = 1;
        DtmObject m_rollBack;

        public IEnumerable<DtmFeature> LiveFeatures { get { return Features.Where(f => !f.Deleted); } }

        public long AddFeature(int type, _dPoint3d[] points, long userTag)
        {
            Features.Add(new DtmFeature { Id = m_nextId, Type = type, UserTag = userTag, Points = (_dPoint3d[])points.Clone() });
            IsTriangulated = false;
            return m_nextId++;
        }

        public void AddPoints(IEnumerable<_dPoint3d> points)
        {
            Points.AddRange(points);
            IsTriangulated = false;
        }

        public bool DeleteFeature(long id)
        {
            DtmFeature feature = LiveFeatures.FirstOrDefault(f => f.Id == id);
            if (feature == null)
            {
                return false;
            }
            feature.Deleted = true;
            IsTriangulated = false;
            return true;
        }

        public int RemoveHull()
        {
            int removed = 0;
            foreach (DtmFeature feature in LiveFeatures.Where(f => f.Type == Hull).ToList())
            {
                feature.Deleted = true;
                removed++;
            }
            IsTriangulated = false;
            return removed;
        }

        /// <summary>Drops deleted features (flag 1) and features found faulty by the triangulation (flag 2).</summary>
        public void Purge(uint flags)
        {
            Features.RemoveAll(f => ((flags & 1) != 0 && f.Deleted) || ((flags & 2) != 0 && f.HasError));
        }

        /// <summary>Clears the triangulation, leaving the points and features (the data state).</summary>
        public void ToDataState()
        {
            Vertices.Clear();
            Triangles.Clear();
            IsTriangulated = false;
        }

        /// <summary>Loads a ready triangulation (e.g. a surface read from a file): its vertices are also its points.</summary>
        public void SetTin(IList<_dPoint3d> vertices, IEnumerable<int[]> faces)
        {
            Points.Clear();
            Points.AddRange(vertices);
            Vertices.Clear();
            Vertices.AddRange(vertices);
            Triangles.Clear();
            Triangles.AddRange(faces);
            IsTriangulated = true;
        }

        public void Apply(Func<_dPoint3d, _dPoint3d> change)
        {
            for (int i = 0; i < Points.Count; i++) Points[i] = change(Points[i]);
            for (int i = 0; i < Vertices.Count; i++) Vertices[i] = change(Vertices[i]);
            foreach (DtmFeature feature in Features)
            {
                feature.Points = feature.Points.Select(change).ToArray();
            }
        }

        /// <summary>Adds the points and features of another model (features get new ids here).</summary>
        public void Append(DtmObject other)
        {
            List<_dPoint3d> points = other.Points.ToList();
            List<DtmFeature> features = other.LiveFeatures.ToList();
            AddPoints(points);
            foreach (DtmFeature feature in features)
            {
                AddFeature(feature.Type, feature.Points, feature.UserTag);
            }
        }

        public DtmObject Copy()
        {
            DtmObject copy = new DtmObject();
            copy.Append(this);
            if (IsTriangulated)
            {
                copy.Vertices.AddRange(Vertices);
                copy.Triangles.AddRange(Triangles.Select(t => (int[])t.Clone()));
                copy.IsTriangulated = true;
            }
            return copy;
        }

        public void SetRollBack()
        {
            m_rollBack = Copy();
        }

        public int PointsCount
        {
            get { return IsTriangulated ? Vertices.Count : Points.Count + LiveFeatures.Sum(f => f.Points.Length); }
        }

        public int LinesCount
        {
            get { return IsTriangulated ? Edges().Count : 0; }
        }

        public int CountFeatures(int type)
        {
            return LiveFeatures.Count(f => f.Type == type);
        }

        public uint MemorySize
        {
            get { return (uint)(24 * (Points.Count + Vertices.Count + LiveFeatures.Sum(f => f.Points.Length)) + 12 * Triangles.Count); }
        }

        /// <summary>The edges of the triangulation, each once, as (lower index, higher index).</summary>
        public HashSet<Tuple<int, int>> Edges()
        {
            HashSet<Tuple<int, int>> edges = new HashSet<Tuple<int, int>>();
            foreach (int[] t in Triangles)
            {
                for (int i = 0; i < 3; i++)
                {
                    edges.Add(Edge(t[i], t[(i + 1) % 3]));
                }
            }
            return edges;
        }

        static Tuple<int, int> Edge(int a, int b)
        {
            return a < b ? Tuple.Create(a, b) : Tuple.Create(b, a);
        }

        /// <summary>Edges used by one triangle only: the hull of the triangulation.</summary>
        public List<Tuple<int, int>> HullEdges()
        {
            Dictionary<Tuple<int, int>, int> uses = new Dictionary<Tuple<int, int>, int>();
            foreach (int[] t in Triangles)
            {
                for (int i = 0; i < 3; i++)
                {
                    Tuple<int, int> e = Edge(t[i], t[(i + 1) % 3]);
                    int n;
                    uses.TryGetValue(e, out n);
                    uses[e] = n + 1;
                }
            }
            return uses.Where(u => u.Value == 1).Select(u => u.Key).ToList();
        }

        /// <summary>Triangulates the points and features; returns null, or the reason it can't.</summary>
        public string Triangulate()
        {
            GeometryFactory factory = new GeometryFactory();
            List<Coordinate> sites = new List<Coordinate>();
            List<LineString> constraints = new List<LineString>();
            foreach (_dPoint3d p in Points)
            {
                sites.Add(new CoordinateZ(p.x, p.y, p.z));
            }
            foreach (DtmFeature feature in Features)
            {
                feature.HasError = false;
                if (feature.Deleted)
                {
                    continue;
                }
                Coordinate[] coordinates = feature.Points.Select(p => (Coordinate)new CoordinateZ(p.x, p.y, p.z)).ToArray();
                sites.AddRange(coordinates);
                if (!feature.IsLinear)
                {
                    continue;
                }
                int distinct = coordinates.Select(c => Tuple.Create(c.X, c.Y)).Distinct().Count();
                if (distinct < (feature.IsArea ? 3 : 2))
                {
                    feature.HasError = true;
                    continue;
                }
                constraints.Add(factory.CreateLineString(coordinates));
            }

            // Points closer than the point tolerance (looked up in cells of that size) count once.
            Dictionary<Tuple<double, double>, int> index = new Dictionary<Tuple<double, double>, int>();
            Dictionary<Tuple<long, long>, List<int>> cells = new Dictionary<Tuple<long, long>, List<int>>();
            List<_dPoint3d> vertices = new List<_dPoint3d>();
            foreach (Coordinate c in sites)
            {
                long cx = (long)Math.Floor(c.X / PointTolerance), cy = (long)Math.Floor(c.Y / PointTolerance);
                bool near = false;
                for (long i = cx - 1; i <= cx + 1 && !near; i++)
                {
                    for (long j = cy - 1; j <= cy + 1 && !near; j++)
                    {
                        List<int> cell;
                        near = cells.TryGetValue(Tuple.Create(i, j), out cell)
                            && cell.Any(v => Math.Abs(vertices[v].x - c.X) <= PointTolerance && Math.Abs(vertices[v].y - c.Y) <= PointTolerance);
                    }
                }
                if (!near)
                {
                    Tuple<long, long> key = Tuple.Create(cx, cy);
                    if (!cells.ContainsKey(key))
                    {
                        cells[key] = new List<int>();
                    }
                    cells[key].Add(vertices.Count);
                    index[Tuple.Create(c.X, c.Y)] = vertices.Count;
                    vertices.Add(new _dPoint3d { x = c.X, y = c.Y, z = c.Z });
                }
            }
            if (vertices.Count < 3)
            {
                return "Too few points to triangulate: " + vertices.Count + ".";
            }

            Geometry triangles;
            MultiPoint siteGeometry = factory.CreateMultiPointFromCoords(vertices.Select(v => (Coordinate)new CoordinateZ(v.x, v.y, v.z)).ToArray());
            if (constraints.Count == 0)
            {
                DelaunayTriangulationBuilder builder = new DelaunayTriangulationBuilder();
                builder.SetSites(siteGeometry);
                triangles = builder.GetTriangles(factory);
            }
            else
            {
                ConformingDelaunayTriangulationBuilder builder = new ConformingDelaunayTriangulationBuilder();
                builder.SetSites(siteGeometry);
                builder.Constraints = factory.CreateMultiLineString(constraints.ToArray());
                builder.Tolerance = LineTolerance;
                triangles = builder.GetTriangles(factory);
            }

            Dictionary<int, List<Polygon>> areas = LiveFeatures.Where(f => f.IsArea && !f.HasError)
                .GroupBy(f => f.Type).ToDictionary(g => g.Key, g => g.Select(f => Area(factory, f)).ToList());
            List<int[]> faces = new List<int[]>();
            for (int i = 0; i < triangles.NumGeometries; i++)
            {
                Coordinate[] ring = triangles.GetGeometryN(i).Coordinates;
                int[] face = new int[3];
                for (int k = 0; k < 3; k++)
                {
                    Tuple<double, double> key = Tuple.Create(ring[k].X, ring[k].Y);
                    if (!index.TryGetValue(key, out face[k]))
                    {
                        // A point the conforming triangulation put on a feature line: z from that line.
                        face[k] = index[key] = vertices.Count;
                        vertices.Add(new _dPoint3d { x = ring[k].X, y = ring[k].Y, z = ZOnLines(constraints, ring[k]) });
                    }
                }
                double cross = Cross(vertices[face[0]], vertices[face[1]], vertices[face[2]]);
                if (Math.Abs(cross) <= LineTolerance * Enumerable.Range(0, 3).Max(k => Distance(vertices[face[k]], vertices[face[(k + 1) % 3]])))
                {
                    continue;   // a vertex within the line tolerance of the opposite edge: no area, no face
                }
                if (cross < 0)
                {
                    int swap = face[1]; face[1] = face[2]; face[2] = swap;
                }
                if (!IsCutOut(factory, areas, Centroid(vertices, face)))
                {
                    faces.Add(face);
                }
            }
            if (faces.Count == 0)
            {
                return "The points are collinear: no triangle can be formed.";
            }
            Vertices.Clear();
            Vertices.AddRange(vertices);
            Triangles.Clear();
            Triangles.AddRange(faces);
            if (EdgeOption == EdgeRemoveMaxSide && MaxSide > 0)
            {
                RemoveHullTriangles(e => Distance(Vertices[e.Item1], Vertices[e.Item2]) > MaxSide);
            }
            IsTriangulated = true;
            return null;
        }

        /// <summary>Removes, repeatedly, the triangles that have a hull edge matching the test.</summary>
        public int RemoveHullTriangles(Func<Tuple<int, int>, bool> remove, bool once = false)
        {
            int removed = 0, before;
            do
            {
                before = Triangles.Count;
                HashSet<Tuple<int, int>> edges = new HashSet<Tuple<int, int>>(HullEdges().Where(remove));
                Triangles.RemoveAll(t => Enumerable.Range(0, 3).Any(i => edges.Contains(Edge(t[i], t[(i + 1) % 3]))));
                removed += before - Triangles.Count;
            }
            while (!once && Triangles.Count != before);
            return removed;
        }

        /// <summary>True where the x,y lies on a segment of a live linear feature.</summary>
        public bool IsOnFeatureLine(_dPoint3d a, _dPoint3d b)
        {
            foreach (DtmFeature feature in LiveFeatures.Where(f => f.IsLinear))
            {
                for (int i = 0; i + 1 < feature.Points.Length; i++)
                {
                    _dPoint3d p = feature.Points[i], q = feature.Points[i + 1];
                    if (Math.Abs(Cross(p, q, a)) <= 1e-9 && Math.Abs(Cross(p, q, b)) <= 1e-9)
                    {
                        return true;
                    }
                }
            }
            return false;
        }

        /// <summary>Outside the hull (when there is one), or inside a void or hole and not on an island in it.</summary>
        static bool IsCutOut(GeometryFactory factory, Dictionary<int, List<Polygon>> areas, Coordinate centroid)
        {
            Point point = factory.CreatePoint(centroid);
            Func<int, bool> inside = type => areas.ContainsKey(type) && areas[type].Any(a => a.Contains(point));
            return (areas.ContainsKey(Hull) && !inside(Hull)) || ((inside(Void) || inside(Hole)) && !inside(Island));
        }

        static Polygon Area(GeometryFactory factory, DtmFeature feature)
        {
            List<Coordinate> ring = feature.Points.Select(p => new Coordinate(p.x, p.y)).ToList();
            if (!ring[0].Equals2D(ring[ring.Count - 1]))
            {
                ring.Add(ring[0]);
            }
            return factory.CreatePolygon(ring.ToArray());
        }

        static double ZOnLines(List<LineString> lines, Coordinate c)
        {
            foreach (LineString line in lines)
            {
                for (int i = 0; i + 1 < line.NumPoints; i++)
                {
                    Coordinate a = line.GetCoordinateN(i), b = line.GetCoordinateN(i + 1);
                    double length = a.Distance(b);
                    if (length > 0 && Math.Abs(a.Distance(c) + c.Distance(b) - length) <= 1e-9 * Math.Max(1, length))
                    {
                        return a.Z + (b.Z - a.Z) * a.Distance(c) / length;
                    }
                }
            }
            return double.IsNaN(c.Z) ? 0 : c.Z;
        }

        static Coordinate Centroid(List<_dPoint3d> v, int[] f)
        {
            return new Coordinate((v[f[0]].x + v[f[1]].x + v[f[2]].x) / 3, (v[f[0]].y + v[f[1]].y + v[f[2]].y) / 3);
        }

        public static double Cross(_dPoint3d a, _dPoint3d b, _dPoint3d c)
        {
            return (b.x - a.x) * (c.y - a.y) - (b.y - a.y) * (c.x - a.x);
        }

        static double Distance(_dPoint3d a, _dPoint3d b)
        {
            return Math.Sqrt((a.x - b.x) * (a.x - b.x) + (a.y - b.y) * (a.y - b.y));
        }

        /// <summary>
        /// Thins the loose points (or the single-point features) in cells of the given size (0: the
        /// mean point spacing times spacingFactor): a point whose z is within the tolerance of a point
        /// already kept in its cell is dropped once the cell keeps minPerCell points. Returns the
        /// number of points before.
        /// </summary>
        public int Filter(bool pointFeatures, double zTolerance, double cellSize, double spacingFactor, int minPerCell)
        {
            List<_dPoint3d> points = pointFeatures
                ? LiveFeatures.Where(f => !f.IsLinear && f.Points.Length == 1).Select(f => f.Points[0]).ToList()
                : Points.ToList();
            if (cellSize <= 0)
            {
                double w = points.Count == 0 ? 0 : points.Max(p => p.x) - points.Min(p => p.x);
                double h = points.Count == 0 ? 0 : points.Max(p => p.y) - points.Min(p => p.y);
                cellSize = Math.Max(spacingFactor * Math.Sqrt(w * h / Math.Max(points.Count, 1)), 1e-9);
            }
            Dictionary<Tuple<long, long>, List<_dPoint3d>> cells = new Dictionary<Tuple<long, long>, List<_dPoint3d>>();
            HashSet<int> dropped = new HashSet<int>();
            for (int i = 0; i < points.Count; i++)
            {
                Tuple<long, long> key = Tuple.Create((long)Math.Floor(points[i].x / cellSize), (long)Math.Floor(points[i].y / cellSize));
                List<_dPoint3d> kept;
                if (!cells.TryGetValue(key, out kept))
                {
                    cells[key] = kept = new List<_dPoint3d>();
                }
                _dPoint3d p = points[i];
                if (kept.Count >= minPerCell && kept.Any(k => Math.Abs(k.z - p.z) <= zTolerance))
                {
                    dropped.Add(i);
                }
                else
                {
                    kept.Add(p);
                }
            }
            if (pointFeatures)
            {
                int n = 0;
                foreach (DtmFeature feature in LiveFeatures.Where(f => !f.IsLinear && f.Points.Length == 1).ToList())
                {
                    feature.Deleted |= dropped.Contains(n++);
                }
            }
            else
            {
                Points.Clear();
                Points.AddRange(points.Where((p, i) => !dropped.Contains(i)));
            }
            if (dropped.Count > 0)
            {
                IsTriangulated = false;
            }
            return points.Count;
        }
    }
}
