/*
 * Which points to select: non-feature (1), feature (2) or all (3).
 */
namespace Bentley.Civil.DTM {
	public enum PointSelection
	{
		AllPoints = 3,
		FeaturePoints = 2,
		NoneFeaturePoints = 1
	}
}
