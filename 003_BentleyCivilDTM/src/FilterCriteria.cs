using System;
using System.ComponentModel;

namespace Bentley.Civil.DTM
{
    /// <summary>
    /// Specifies a TIN filter criteria.
    /// </summary>
    [Obsolete("Use TinFilterCriteria")]
    [EditorBrowsable(EditorBrowsableState.Never)]
    public class FilterCriteria : TinFilterCriteria
    {
    }
}
