/*
 * Plain struct carrying one public Success flag, which is false by default.
 */
namespace Bentley.Civil.DTM {
	public struct TriangulationReport
	{
		public bool Success;
	}
}
