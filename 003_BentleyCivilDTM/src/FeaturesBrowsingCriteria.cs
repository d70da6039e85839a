using System;
using System.ComponentModel;

namespace Bentley.Civil.DTM
{
    /// <summary>
    /// Specifies options used in browsing linear features.
    /// </summary>
    [Obsolete("Use LinearFeaturesBrowsingCriteria")]
    [EditorBrowsable(EditorBrowsableState.Never)]
    public class FeaturesBrowsingCriteria : LinearFeaturesBrowsingCriteria
    {
    }
}
