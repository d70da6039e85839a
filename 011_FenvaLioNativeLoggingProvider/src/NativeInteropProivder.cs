/*
 * Wraps a native logger pointer in a context object and supplies a log provider whose
 * destroyLogger returns 0 without touching the context. Both classes use the dispose pattern,
 * routing the public Dispose to an empty virtual overload.
 */
namespace FenvaLio.NativeLogging.Provider
{
    using System;
    using System.Runtime.InteropServices;
    using Bentley.Logging.Provider;

    internal unsafe class NativeInteropProviderContext : ILogProviderContext, IDisposable
    {
        /// <summary>
        /// Dispose leaves this pointer untouched, so whoever supplied it keeps responsibility for
        /// it.
        /// </summary>
        public ILogger* pLogger;

        public NativeInteropProviderContext(ILogger* plog)
        {
            this.pLogger = plog;
        }

        protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
        {
        }

        /// <summary>
        /// Dispose method releases the resources and suppresses finalization.
        /// </summary>
        public void Dispose()
        {
            // Passing true lets overriding subclasses release their resources before finalization
            // is suppressed.
            this.Dispose(true);
            // Suppress finalization.
            System.GC.SuppressFinalize(this);
        }
    }

    public class NativeInteropProvider : ILogProvider, IDisposable
    {

        public NativeInteropProvider()
        {
        }

        /// <summary>
        /// Returns 0 without reading or releasing the given context.
        /// </summary>
        public virtual int destroyLogger(ILogProviderContext pContext)
        {
            return 0;
        }

        protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
        {
        }
        /// <summary>
        /// Dispose function
        /// </summary>
        public void Dispose()
        {
            this.Dispose(true);
            // Suppress finalization.
            System.GC.SuppressFinalize(this);
        }
    }
}
