/*
 * LAS feature codes 0 to 11. LasFile casts its array slot indexes directly to these values, so a
 * code and its slot must stay equal.
 */
namespace Bentley.Civil.DTM {
	public enum LasFeatureType
	{
		Overlap = 10,
		LowPoint = 7,
		Others = 11,
		Water = 9,
		ModelKeyPoint = 8,
		Building = 6,
		HighVegetation = 5,
		MediumVegetation = 4,
		LowVegetation = 3,
		Ground = 2,
		UnClassified = 1,
		Created = 0
	}
}
