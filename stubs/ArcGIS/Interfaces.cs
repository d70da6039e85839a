// Stand-in for the map program's ESRI.ArcGIS interop types that 020 (belleLia, ArcGISUtilities,
// BaselineLayerMenu) names: only the members it calls. The map program itself is not rebuilt;
// MapProgram.cs holds a plain in-memory implementation of these interfaces.
using System;

namespace ESRI.ArcGIS.ArcMapUI
{
    public interface IMxDocument
    {
        ESRI.ArcGIS.Carto.IMap FocusMap { get; }
    }
}

namespace ESRI.ArcGIS.Carto
{
    public interface IActiveView
    {
    }

    public interface IMap
    {
        int LayerCount { get; }
        ILayer get_Layer(int index);
    }

    public interface ILayer
    {
        string Name { get; }
    }

    public interface IFeatureLayer : ILayer
    {
        ESRI.ArcGIS.Geodatabase.IFeatureClass FeatureClass { get; }
    }

    public interface IFeatureSelection
    {
        ESRI.ArcGIS.Geodatabase.ISelectionSet SelectionSet { get; }
    }
}

namespace ESRI.ArcGIS.Geodatabase
{
    public interface IQueryFilter
    {
    }

    public interface IFeatureClass
    {
        int FindField(string name);
        IFeature GetFeature(int id);
        IFeatureCursor Search(IQueryFilter filter, bool recycling);
    }

    public interface IFeatureCursor
    {
        IFeature NextFeature();
    }

    public interface IFeature
    {
        int OID { get; }
        object get_Value(int index);
        ESRI.ArcGIS.Geometry.IGeometry Shape { get; }
    }

    public interface ISelectionSet
    {
        IEnumIDs IDs { get; }
    }

    public interface IEnumIDs
    {
        int Next();
        void Reset();
    }
}

namespace ESRI.ArcGIS.Geometry
{
    public interface IGeometry
    {
    }

    public interface IPoint : IGeometry
    {
        double X { get; }
        double Y { get; }
    }

    public interface IPointCollection
    {
        int PointCount { get; }
        IPoint get_Point(int index);
    }
}

// Namespaces 020 imports without using any of their members; each needs one type to exist.
namespace ESRI.ArcGIS.Display { internal static class ImportedNamespace { } }
namespace ESRI.ArcGIS.SystemUI { internal static class ImportedNamespace { } }
namespace ESRI.ArcGIS.Framework { internal static class ImportedNamespace { } }
namespace ESRI.ArcGIS.DataSourcesFile { internal static class ImportedNamespace { } }
namespace ESRI.ArcGIS.LocationUI { internal static class ImportedNamespace { } }
namespace ESRI.ArcGIS.DataSourcesOleDB { internal static class ImportedNamespace { } }
