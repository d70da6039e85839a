/*
 * Holds settable TIN filter options, namely a filter option, a reinsert flag and a z tolerance; a
 * fresh object is usable without setting any property.
 */
using System.Runtime.InteropServices;

namespace Bentley.Civil.DTM
{
    public class TinFilterCriteria
    {
        FilterOption m_filterOption;
        bool m_reinsertOption;
        double m_zTolerance;

        public double ZTolerance
        {
            get
            {
                return m_zTolerance;
            }
            set
            {
                m_zTolerance = value;
            }
        }

        public FilterOption Option
        {
            get
            {
                return m_filterOption;
            }
            set
            {
                m_filterOption = value;
            }
        }

        /// <summary>
        /// The reinsert flag is marshalled as one byte both when read and when written across
        /// native calls.
        /// </summary>
        public bool ReinsertOption
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get
            {
                return m_reinsertOption;
            }
            [param: MarshalAs(UnmanagedType.U1)]
            set
            {
                m_reinsertOption = value;
            }
        }

        public TinFilterCriteria()
        {
            // selection of defaults.
            m_filterOption = FilterOption.Fine;
            m_reinsertOption = true;
            // The 0.25 default matches TileFilterCriteria's, and neither class checks the value
            // when it is set.
            m_zTolerance = 0.25;
        }
    }
}
