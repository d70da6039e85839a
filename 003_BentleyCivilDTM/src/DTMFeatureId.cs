/*
 * Wraps a long feature id in a struct; ToString and FromString convert it to and from decimal
 * text.
 */
namespace Bentley.Civil.DTM
{
    public struct DTMFeatureId
    {
        private long m_id;

        internal DTMFeatureId(long id)
        {
            m_id = id;
        }

        internal long ID
        {
            get
            {
                return m_id;
            }
        }

        public override string ToString()
        {
            long id = m_id;
            return id.ToString();
        }

        /// <summary>
        /// long.Parse throws on null, non-numeric or out-of-range text such as "12a"; ToString
        /// output such as "42" parses back to the same id.
        /// </summary>
        public static DTMFeatureId FromString (string @string)
        {
            DTMFeatureId id;
            id.m_id = long.Parse (@string);

            return id;
        }
        
        public static DTMFeatureId FromStorage(byte[] bytes)
        {
            DTMFeatureId id;
            id.m_id = 0;

            return id;
        }

    }
}
