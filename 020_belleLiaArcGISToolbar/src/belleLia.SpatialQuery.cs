namespace belleLiaArcGISToolbar
{
	public partial class belleLia
	{
		/// <summary>Set by Queries(): spatial queries are offered on an enterprise database only.</summary>
		public static bool SpatialQueryActivate = false;
	}
}
