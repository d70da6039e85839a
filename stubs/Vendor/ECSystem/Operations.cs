// Stand-in for the maker's batch-execution contract (Bentley.ECSystem.Operations), beside the
// operations and batch controller of EC/System/ECSystem.cs and EC/Persistence/Persistence.cs: the
// members 009 calls (the controller asks whether a batch goes on; each result's item, success and
// extended data), the original-id accessor, and the configuration root.
using System;
using System.Collections.Generic;
using Bentley.Collections;

namespace Bentley.ECSystem.Operations
    {
    public class OriginalInstanceIdAccessor : NamedValueAccessor<OriginalInstanceIdAccessor, string> { }

    public class ContinuingBatchEventArgs : EventArgs
        {
        public bool Cancel { get; set; }
        }

    public partial class BatchExecutionController<T>
        {
        public BatchExecutionController () { }
        public BatchExecutionController (bool reportEachResult) { }

        public event EventHandler<ContinuingBatchEventArgs> ContinuingBatch;

        /// <summary>Asks the listeners whether the batch goes on; false once canceled.</summary>
        public bool Continue ()
            {
            ContinuingBatchEventArgs args = new ContinuingBatchEventArgs ();
            if (null != ContinuingBatch)
                ContinuingBatch (this, args);
            if (args.Cancel)
                Cancel ();
            try
                {
                ThrowIfCanceled ();
                return true;
                }
            catch (OperationCanceledException)
                {
                return false;
                }
            }
        }

    public partial class InsertOperation { public InsertOperation () { } public InsertOperation (bool failIfMissing) { } }
    public partial class UpdateOperation { public UpdateOperation () { } public UpdateOperation (bool failIfMissing) { } }
    public partial class DeleteOperation { public DeleteOperation () { } public DeleteOperation (bool failIfMissing) { } }
    public partial class InsertOrUpdateOperation { public InsertOrUpdateOperation () { } public InsertOrUpdateOperation (bool failIfMissing) { } }

    /// <summary>Drops the file behind a file-backed instance.</summary>
    public class RemoveBackingFileOperation : ECOperation
        {
        public RemoveBackingFileOperation (bool failIfMissing) { }
        }
    }

namespace Bentley.EC.Persistence.Operations
    {
    /// <summary>The source connection of a commit, kept in its extended parameters.</summary>
    public class SourceRepositoryConnectionAccessor : NamedValueAccessor<SourceRepositoryConnectionAccessor, Bentley.ECSystem.Repository.RepositoryConnection> { }

    public static class OperationSequenceHelper
        {
        public static IList<Bentley.ECSystem.Operations.ECOperation> CreateSequence (params Bentley.ECSystem.Operations.ECOperation[] operations)
            {
            return new List<Bentley.ECSystem.Operations.ECOperation> (operations);
            }
        }
    }

namespace Bentley.EC.Persistence.Operations
    {
    public partial class ExecutionError
        {
        public Exception InnerException { get { return Exception; } }
        public string ErrorMessage { get { return Exception.Message; } }
        }

    public partial class ExecutionResult<T>
        {
        private Bentley.Collections.OptimizedDictionary<object> m_extendedData;
        public bool IsSuccess { get { return Succeeded; } }
        public T Item { get { return Instance; } }
        public Bentley.Collections.IReadAndRemoveNamedValues<object> ExtendedData { get { return Bentley.Collections.OptimizedDictionary<object>.GetToReadAndRemoveNamedValues (m_extendedData); } }
        }

    }
