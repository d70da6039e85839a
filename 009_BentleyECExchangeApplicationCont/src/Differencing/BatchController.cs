/*
 * Turns each per-instance batch result into CommitInstanceArgs for an OnCommitInstance callback,
 * and lets that callback stop the batch. A local cancel flag is captured by both handlers. It
 * carries the callback's Cancel request from the result handler to the ContinuingBatch handler, so
 * the request takes effect at the next continuation check.
 */
using Bentley.ECSystem;
using Bentley.ECSystem.Operations;
using Bentley.ECObjects.Instance;

namespace Bentley.ECExchangeApplication.Controls.Differencing
    {
    internal class BatchController : BatchExecutionController<IECInstance>
        {
        public BatchController (OnCommitInstance onCommitInstance, string operation, bool failOnFirstError) : base (true)
            {
            bool cancel = false;
            // listen for results
            this.ExecutionResultAvailable +=
                delegate (object sender, ExecutionResultAvailableEventArgs<IECInstance> args) 
                    {
                    // With no callback, results are not reported and the batch is never cancelled
                    // from here.
                    if (onCommitInstance != null)
                        {
                        string error = string.Empty;

                        if (!args.Result.IsSuccess)
                            {
                            // In fail-on-first-error mode the failing result's inner exception is
                            // rethrown from inside the event handler instead of being reported.
                            if (failOnFirstError)
                                throw args.Result.Error.InnerException;
                            }

                        if (!args.Result.IsSuccess)
                            {
                            error = args.Result.Error.ErrorMessage;
                            }

                        string originID = null;
                        // The Boolean result of TryGetFrom is not checked; originID is passed on
                        // as the out value.
                        Bentley.Collections.NamedValueAccessor<Bentley.ECSystem.Operations.OriginalInstanceIdAccessor, string>.TryGetFrom (args.Result.ExtendedData, out originID);

                        CommitInstanceArgs commitInstanceArgs = new CommitInstanceArgs (args.Result.Item, error, operation, originID);

                        onCommitInstance (commitInstanceArgs);
                        if (commitInstanceArgs.Cancel)
                            {
                            cancel = true;
                            }
                        }
                    };

            this.ContinuingBatch +=
                 delegate (object sender, ContinuingBatchEventArgs args)
                    {
                    // Once any callback has asked to cancel, every later continuation check is
                    // refused.
                    args.Cancel = cancel;
                    };
            }
        }
    }
