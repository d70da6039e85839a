namespace Bentley.SQLECPlugin
    {
    /// <summary>Implements a ConnectionProvider for a SQL DB</summary>
    public class SqlDbRepositoryConnectionProvider : BaseSqlDbRepositoryConnectionProvider
        {
        }

    /// <summary>Implements an AuthenticationControlExtension for a SQL DB</summary>
    public class SqlDbAuthenticationControlExtension : BaseSqlDbAuthenticationControlExtension
        {
        }

    /// <summary>Implements a PersistenceProvider for a SQL DB</summary>
    public class SqlDbPersistenceProvider : BaseSqlDbPersistenceProvider
    {
    }
}
