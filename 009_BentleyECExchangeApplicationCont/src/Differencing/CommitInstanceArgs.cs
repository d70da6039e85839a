/*
 * Carries one committed instance's outcome to the commit callback: the instance, an error message,
 * the operation label and the origin id. When BatchController builds it, the error message is
 * empty on success. It also holds a Cancel flag that the callback writes back.
 */
namespace Bentley.ECExchangeApplication.Controls.Differencing
    {
    internal class CommitInstanceArgs
        {
        private Bentley.ECObjects.Instance.IECInstance _instance;
        private string _error;
        private string _operation;
        private string _originID;

        public CommitInstanceArgs (Bentley.ECObjects.Instance.IECInstance instance, string error, string operation, string originID)
            {
            _instance   = instance;
            _error      = error;
            _operation  = operation;
            _originID   = originID;
            }

        public Bentley.ECObjects.Instance.IECInstance Instance
            {
            get { return _instance; }
            }
        public string Error
            {
            get { return _error; }
            }
        public string Operation
            {
            get { return _operation; }
            }
        public string OriginID
            {
            get { return _originID; }
            }

        /// <summary>
        /// Set to true inside the callback to make BatchController refuse the next batch
        /// continuation.
        /// </summary>
        public bool Cancel = false;
        }
    }
