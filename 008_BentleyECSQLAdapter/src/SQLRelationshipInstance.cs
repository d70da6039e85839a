namespace Bentley.EC.SQLAdapter
{
    /// <summary>A relationship read from or written to SQL: its own data and the identifiers of its two ends.</summary>
    public class SQLRelationshipInstance : SQLInstance
    {
        private readonly SQLInstanceIdentifier m_source = new SQLInstanceIdentifier();
        private readonly SQLInstanceIdentifier m_target = new SQLInstanceIdentifier();

        public SQLInstanceIdentifier Source
        {
            get { return m_source; }
        }

        public SQLInstanceIdentifier Target
        {
            get { return m_target; }
        }
    }
}
