/*
 * Radial choice: by increment (0, the default) or by number of radials (1).
 */
namespace Bentley.Civil.DTM {
	public enum RadialViewShedOption
	{
		UseNumberOfRadials = 1,
		UseRadialIncrement = 0
	}
}
