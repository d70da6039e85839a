/*
 * Contour smoothing choices, from None (0, the default) up to spline without overlap detection
 * (3).
 */
namespace Bentley.Civil.DTM {
	public enum DTMContourSmoothingMethod
	{
		SplineWithoutOverLapDetection = 3,
		Spline = 2,
		Vertex = 1,
		None = 0
	}
}
