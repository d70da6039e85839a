namespace Bentley.Connect.Cloud.Interface
    {
    /// <summary>
    /// Common WSG codes
    /// </summary>
    public class WSGErrorCodes
        {
        #region Fields

        /// <summary>
        /// Zero is the value that stands for a successful result; as a static readonly field, not a
        /// const, it is read at run time rather than copied into callers when they compile.
        /// </summary>
        public static readonly int SUCCESS = 0;

        #endregion Fields

        /// <summary>
        /// Initializes a new instance of the <see cref="WSGErrorCodes"/> class.
        /// </summary>
        public WSGErrorCodes() { }
        }
    }
