// Stand-in for the map program (ArcMap) that loads 020: a plain in-memory document with a focus map,
// feature layers, their features, shapes and selections, behind the ESRI interfaces of Interfaces.cs.
// The example and tests build the map a user would have open; nothing is drawn.
using System.Collections.Generic;
using ESRI.ArcGIS.ArcMapUI;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;

namespace MapProgram
{
    public class MxDocument : IMxDocument
    {
        public MxDocument(Map focusMap)
        {
            FocusMap = focusMap;
        }

        public IMap FocusMap { get; private set; }
    }

    public class Map : IMap
    {
        readonly List<ILayer> layers = new List<ILayer>();

        public int LayerCount { get { return layers.Count; } }

        public ILayer get_Layer(int index) { return layers[index]; }

        public void AddLayer(ILayer layer) { layers.Add(layer); }
    }

    public class FeatureLayer : IFeatureLayer, IFeatureSelection
    {
        readonly SelectionSet selection = new SelectionSet();

        public FeatureLayer(string name, FeatureClass featureClass)
        {
            Name = name;
            FeatureClass = featureClass;
        }

        public string Name { get; private set; }
        public IFeatureClass FeatureClass { get; private set; }
        public ISelectionSet SelectionSet { get { return selection; } }

        /// <summary>Selects a feature, as a click on the map does.</summary>
        public void Select(IFeature feature) { selection.Ids.Add(feature.OID); }
    }

    public class FeatureClass : IFeatureClass
    {
        readonly string[] fields;
        readonly List<Feature> features = new List<Feature>();

        public FeatureClass(params string[] fields) { this.fields = fields; }

        public int FindField(string name) { return System.Array.IndexOf(fields, name); }

        public IFeature GetFeature(int id) { return features.Find(f => f.OID == id); }

        public IFeatureCursor Search(IQueryFilter filter, bool recycling) { return new Cursor(features.GetEnumerator()); }

        /// <summary>Adds a feature with its shape and one value per field.</summary>
        public Feature Add(IGeometry shape, params object[] values)
        {
            Feature feature = new Feature(features.Count + 1, shape, values);
            features.Add(feature);
            return feature;
        }

        class Cursor : IFeatureCursor
        {
            List<Feature>.Enumerator rows;
            public Cursor(List<Feature>.Enumerator rows) { this.rows = rows; }
            public IFeature NextFeature() { return rows.MoveNext() ? rows.Current : null; }
        }
    }

    public class Feature : IFeature
    {
        readonly object[] values;

        public Feature(int oid, IGeometry shape, object[] values)
        {
            OID = oid;
            Shape = shape;
            this.values = values;
        }

        public int OID { get; private set; }
        public IGeometry Shape { get; private set; }
        public object get_Value(int index) { return values[index]; }
    }

    public class SelectionSet : ISelectionSet, IEnumIDs
    {
        internal readonly List<int> Ids = new List<int>();
        int next;

        public IEnumIDs IDs { get { return this; } }
        public int Next() { return next < Ids.Count ? Ids[next++] : -1; }
        public void Reset() { next = 0; }
    }

    public class Point : IPoint
    {
        public Point(double x, double y) { X = x; Y = y; }
        public double X { get; private set; }
        public double Y { get; private set; }
    }

    public class Polyline : IGeometry, IPointCollection
    {
        readonly IPoint[] points;
        public Polyline(params IPoint[] points) { this.points = points; }
        public int PointCount { get { return points.Length; } }
        public IPoint get_Point(int index) { return points[index]; }
    }
}
