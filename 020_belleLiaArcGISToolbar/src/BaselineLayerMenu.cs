using System;
using System.Collections.Generic;
using System.Globalization;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;

namespace belleLiaArcGISToolbar
{
	/// <summary>
	/// The baseline a fence report runs along: the selected line feature of the map.
	/// </summary>
	public static class BaselineLayerMenu
	{
		/// <summary>
		/// The vertices of the current baseline as "x,y|x,y|...", the form belleLia.EncodeBaseline reads.
		/// </summary>
		public static string GetCurrentBaseline()
		{
			IMap map = belleLia.MxDocument.FocusMap;
			for (int i = 0; i < map.LayerCount; i++)
			{
				IFeatureLayer layer = map.get_Layer(i) as IFeatureLayer;
				IFeatureSelection selection = layer as IFeatureSelection;
				if (selection == null)
					continue;
				IEnumIDs ids = selection.SelectionSet.IDs;
				ids.Reset();
				for (int id = ids.Next(); id != -1; id = ids.Next())
				{
					IPointCollection line = layer.FeatureClass.GetFeature(id).Shape as IPointCollection;
					if (line == null || line.PointCount < 2)
						continue;
					List<string> vertices = new List<string>();
					for (int j = 0; j < line.PointCount; j++)
					{
						IPoint point = line.get_Point(j);
						vertices.Add(point.X.ToString(CultureInfo.InvariantCulture) + "," + point.Y.ToString(CultureInfo.InvariantCulture));
					}
					return string.Join("|", vertices);
				}
			}
			throw new Exception("No baseline is selected: select a line on the map first.");
		}
	}
}
