namespace Bentley.ECExchangeApplication.Controls.Properties
    {
    /// <summary>The part's resources (its images are embedded under Resources/).</summary>
    internal static class Resources
        {
        internal static System.Resources.ResourceManager ResourceManager
            {
            get { return new System.Resources.ResourceManager ("Bentley.ECExchangeApplication.Controls.LocalizedStrings", typeof (Resources).Assembly); }
            }
        }
    }
