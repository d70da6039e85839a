/*
 * Records a filter run's point counts before and after and its reduction figure, all fixed by an
 * internal constructor and read through getters.
 */
namespace Bentley.Civil.DTM
{
    public class FilterResult
    {
        int m_numPointsBefore;
        int m_numPointsAfter;
        double m_filterReduction;

        public int NumberOfPointsAfterFiltering
        {
            get
            {
                return m_numPointsAfter;
            }
        }

        public int NumberOfPointsBeforeFiltering
        {
            get
            {
                return m_numPointsBefore;
            }
        }

        public double FilterReduction
        {
            get
            {
                return m_filterReduction;
            }
        }

        /// <summary>
        /// Values are stored as passed, with no check that the after count is at most the before
        /// count or that the reduction agrees with them.
        /// </summary>
        internal FilterResult(int numPointsBefore, int numPointsAfter, double filterReduction)
        {
            m_numPointsBefore = numPointsBefore;
            m_numPointsAfter = numPointsAfter;
            m_filterReduction = filterReduction;
        }
    }
}
