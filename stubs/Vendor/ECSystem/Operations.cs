// Stand-in for the maker's batch-execution contract (Bentley.ECSystem.Operations): the controller
// that a caller hands to a batch of writes to hear each result and to stop the batch.
using System;
using Bentley.Collections;

namespace Bentley.ECSystem.Operations
    {
    public class OriginalInstanceIdAccessor : NamedValueAccessor<OriginalInstanceIdAccessor, string> { }

    public class ExecutionError
        {
        public ExecutionError (Exception exception) { InnerException = exception; }
        public Exception InnerException { get; private set; }
        public string ErrorMessage { get { return InnerException.Message; } }
        }

    public class ExecutionResult<T>
        {
        public ExecutionResult (T item, ExecutionError error)
            {
            Item = item;
            Error = error;
            ExtendedData = ExtendedParameters.Create ();
            }
        public T Item { get; private set; }
        public ExecutionError Error { get; private set; }
        public bool IsSuccess { get { return null == Error; } }
        public IExtendedParameters ExtendedData { get; private set; }
        }

    public class ExecutionResultAvailableEventArgs<T> : EventArgs
        {
        public ExecutionResultAvailableEventArgs (ExecutionResult<T> result) { Result = result; }
        public ExecutionResult<T> Result { get; private set; }
        }

    public class ContinuingBatchEventArgs : EventArgs
        {
        public bool Cancel { get; set; }
        }

    public class BatchExecutionController<T>
        {
        public BatchExecutionController (bool reportEachResult) { ReportEachResult = reportEachResult; }

        public bool ReportEachResult { get; private set; }
        public event EventHandler<ExecutionResultAvailableEventArgs<T>> ExecutionResultAvailable;
        public event EventHandler<ContinuingBatchEventArgs> ContinuingBatch;

        /// <summary>Asks the listeners whether the batch goes on.</summary>
        public bool Continue ()
            {
            ContinuingBatchEventArgs args = new ContinuingBatchEventArgs ();
            if (null != ContinuingBatch)
                ContinuingBatch (this, args);
            return !args.Cancel;
            }

        public void Report (ExecutionResult<T> result)
            {
            if (null != ExecutionResultAvailable)
                ExecutionResultAvailable (this, new ExecutionResultAvailableEventArgs<T> (result));
            }
        }
    }

namespace Bentley.EC.Persistence.Operations
    {
    /// <summary>The source connection of a commit, kept in its extended parameters.</summary>
    public class SourceRepositoryConnectionAccessor : NamedValueAccessor<SourceRepositoryConnectionAccessor, Bentley.ECSystem.Repository.RepositoryConnection> { }
    }

namespace Bentley.ECSystem.Configuration
    {
    /// <summary>The process's configuration: the appSettings of its .config file.</summary>
    public static class ConfigurationRoot
        {
        public static string GetAppSetting (string key) { return System.Configuration.ConfigurationManager.AppSettings[key]; }
        }
    }
