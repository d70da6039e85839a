using System;
using System.Collections.Generic;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.Geodatabase;

namespace belleLiaArcGISToolbar
{
	/// <summary>
	/// Reads the boreholes of the belleLia geodata layer in the map document the toolbar works on
	/// (belleLia.MxDocument): all of them, the selected ones, and the current (first selected) one.
	/// Lists of boreholes hold "project|borehole" items separated by "\r"; lists of projects are
	/// separated by ",".
	/// </summary>
	public static class ArcGISUtilities
	{
		public const string ProjectField = "ProjectName";
		public const string ProjectIdField = "ProjectID";
		public const string BoreholeField = "PointID";

		/// <summary>The first feature layer of the focus map that holds boreholes; null if none.</summary>
		// ReSharper disable once InconsistentNaming
		public static IFeatureLayer GetBELLELIAGeoFeatureLayer()
		{
			IMap map = belleLia.MxDocument.FocusMap;
			for (int i = 0; i < map.LayerCount; i++)
			{
				IFeatureLayer layer = map.get_Layer(i) as IFeatureLayer;
				if (layer != null && layer.FeatureClass.FindField(BoreholeField) >= 0)
					return layer;
			}
			return null;
		}

		public static bool IsBelleliaEnterpriseDatabase()
		{
			return belleLia.isEnterpriseDatabase;
		}

		public static string GetAllProjectList()
		{
			return string.Join(",", Projects(AllBoreholes()));
		}

		public static string GetSelectedProjectList()
		{
			return string.Join(",", Projects(SelectedBoreholes()));
		}

		public static string GetAllBoreholesList()
		{
			return BoreholeList(AllBoreholes());
		}

		public static string GetSelectedBoreholesList()
		{
			return BoreholeList(SelectedBoreholes());
		}

		public static string GetCurrentProjectName()
		{
			IFeature current = CurrentBorehole();
			return current == null ? "" : Value(current, ProjectField);
		}

		public static string GetCurrentBorehole()
		{
			IFeature current = CurrentBorehole();
			return current == null ? "" : Value(current, BoreholeField);
		}

		public static int GetEnterpriseProjectId()
		{
			IFeature current = CurrentBorehole();
			return current == null ? 0 : Convert.ToInt32(current.get_Value(GetBELLELIAGeoFeatureLayer().FeatureClass.FindField(ProjectIdField)));
		}

		private static IFeature CurrentBorehole()
		{
			foreach (IFeature feature in SelectedBoreholes())
				return feature;
			return null;
		}

		private static IEnumerable<IFeature> AllBoreholes()
		{
			IFeatureLayer layer = GetBELLELIAGeoFeatureLayer();
			if (layer == null)
				yield break;
			IFeatureCursor cursor = layer.FeatureClass.Search(null, false);
			for (IFeature feature = cursor.NextFeature(); feature != null; feature = cursor.NextFeature())
				yield return feature;
		}

		private static IEnumerable<IFeature> SelectedBoreholes()
		{
			IFeatureLayer layer = GetBELLELIAGeoFeatureLayer();
			IFeatureSelection selection = layer as IFeatureSelection;
			if (selection == null)
				yield break;
			IEnumIDs ids = selection.SelectionSet.IDs;
			ids.Reset();
			for (int id = ids.Next(); id != -1; id = ids.Next())
				yield return layer.FeatureClass.GetFeature(id);
		}

		private static List<string> Projects(IEnumerable<IFeature> boreholes)
		{
			List<string> projects = new List<string>();
			foreach (IFeature feature in boreholes)
			{
				string project = Value(feature, ProjectField);
				if (!projects.Contains(project))
					projects.Add(project);
			}
			return projects;
		}

		private static string BoreholeList(IEnumerable<IFeature> boreholes)
		{
			List<string> items = new List<string>();
			foreach (IFeature feature in boreholes)
				items.Add(Value(feature, ProjectField) + '|' + Value(feature, BoreholeField));
			return string.Join("\r", items);
		}

		private static string Value(IFeature feature, string field)
		{
			return Convert.ToString(feature.get_Value(GetBELLELIAGeoFeatureLayer().FeatureClass.FindField(field)));
		}
	}
}
