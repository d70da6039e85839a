namespace Bentley.RSS
{
    using System.Collections.Generic;

    /// <summary>
    /// Supplies the default subscribed feeds.
    /// </summary>
    public delegate List<Outline> DefaultSubscribedFeedsDelegate();
}
