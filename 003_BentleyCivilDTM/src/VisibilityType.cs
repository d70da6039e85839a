/*
 * Visibility result: Visible (0, the default), Invisible (1) or Partial (2).
 */
namespace Bentley.Civil.DTM {
	public enum VisibilityType
	{
		Partial = 2,
		Invisible = 1,
		Visible = 0
	}
}
