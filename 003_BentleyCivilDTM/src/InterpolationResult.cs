/*
 * Holds two feature counts set once by an internal constructor.
 */
namespace Bentley.Civil.DTM
{
    public class InterpolationResult
    {
        int _numDtmFeatures;
        int _numDtmFeaturesInterpolated;

        /// <summary>
        /// The int fields are returned as double through implicit widening, so a count of 7 reads
        /// as 7.0.
        /// </summary>
        public double NumDtmFeatures
        {
            get
            {
                return _numDtmFeatures;
            }
        }

        public double NumDtmFeaturesInterpolated
        {
            get
            {
                return _numDtmFeaturesInterpolated;
            }
        }

        internal InterpolationResult(int numDtmFeatures, int numDtmFeaturesInterpolated)
        {
            _numDtmFeatures = numDtmFeatures;
            _numDtmFeaturesInterpolated = numDtmFeaturesInterpolated;
        }
    }
}
