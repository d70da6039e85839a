/*
 * Radial modes with values 1 to 3, declared out of numeric order; Planar is 2.
 */
namespace Bentley.Civil.DTM {
	public enum DTMSideSlopeRadialOption
	{
		Radial = 1,
		RadialCS = 3,
		Planar = 2
	}
}
