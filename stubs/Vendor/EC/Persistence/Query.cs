// Stand-in for the maker's EC persistence framework (Bentley.EC.Persistence.Query): the query and the
// base of its where criteria, as far as the parts call them.
namespace Bentley.EC.Persistence.Query
{
    /// <summary>A query over the classes of a repository.</summary>
    public partial class ECQuery
    {
    }

    /// <summary>One criterion of a query's where clause (an expression, or a group of criteria).</summary>
    public abstract partial class WhereCriterion
    {
    }
}
