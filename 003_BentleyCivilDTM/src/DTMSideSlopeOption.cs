/*
 * Side-slope target modes numbered 1 to 8. ToTin (1) is the mode that AddRadialToSurface and
 * AddRadialToCutFillSurface set.
 */
namespace Bentley.Civil.DTM {
	public enum DTMSideSlopeOption
	{
		ToElevationAndExtendForCopyParallel = 8,
		ToTinOrVerticalDistance = 7,
		ToTinOrHorizontalDistance = 6,
		ToTinOrElevation = 5,
		UpDownVerticalDistance = 4,
		OutHorizontalDistance = 3,
		ToElevation = 2,
		ToTin = 1
	}
}
