using System;
using Bentley.Exceptions;

namespace Bentley.Civil.DTM
{
    /// <summary>
    /// Exception thrown from DTM components.
    /// </summary>
    [Serializable]
    public class DTMException : ProgrammerException
    {
        /// <summary>
        /// Both codes are kept as plain ints next to the message so callers can tell failures apart
        /// without parsing the text.
        /// </summary>
        private int m_errorStatus;
        private int m_errorNumber;

        /// <summary>
        /// Constructor for DTMException
        /// </summary>
        /// <param name="errorStatus">Error status</param>
        /// <param name="errorNumber">Error number</param>
        /// <param name="message">Error message</param>
        public DTMException(int errorStatus, int errorNumber, String message)
            : base(message)
        {
            // Status and number are set only here and have no setters, so they stay fixed after
            // construction.
            m_errorStatus = errorStatus;
            m_errorNumber = errorNumber;
        }

        /// <summary>
        /// Error status of the exception
        /// </summary>
        public int ErrorStatus
        {
            get { return m_errorStatus; }
        }
        /// <summary>
        /// Error number of the exception.
        /// </summary>
        public int ErrorNumber
        {
            get { return m_errorNumber; }
        }

        /// <summary>
        /// Throws a DTMException with the terrain engine's last error when a native call returned a
        /// status other than 0.
        /// </summary>
        /// <param name="errorStatus">Status returned by the native call</param>
        internal static void CheckForErrorStatus(int errorStatus)
        {
            if (errorStatus != 0)
            {
                throw ThrowingPolicy.Apply(new DTMException(errorStatus, NativeDTMInterop.DTMGetLastErrorNumber(), NativeDTMInterop.DTMGetLastErrorMessage()));
            }
        }

    }
}
