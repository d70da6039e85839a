/*
 * Describes a low-high band. Low and High can be set by anyone, while Cut and Fill are public to
 * read but written only through the internal SetCutFillValues.
 */
namespace Bentley.Civil.DTM
{
    public class VolumeRange
    {
        double m_low;
        double m_high;
        double m_cut;
        double m_fill;

        /// <summary>
        /// Cut and Fill are not set here, so they read 0.0 until SetCutFillValues runs; low and
        /// high are not checked for order.
        /// </summary>
        public VolumeRange(double low, double high)
        {
            m_low = low;
            m_high = high;
        }

        public double Low
        {
            get
            {
                return m_low;
            }
            set
            {
                m_low = value;
            }
        }

        public double High
        {
            get
            {
                return m_high;
            }
            set
            {
                m_high = value;
            }
        }

        public double Cut
        {
            get
            {
                return m_cut;
            }
        }

        public double Fill
        {
            get
            {
                return m_fill;
            }
        }

        internal void SetCutFillValues(double cut, double fill)
        {
            m_cut = cut;
            m_fill = fill;
        }
    }
}
