/*
 * Exposes a single readable and writable Guid, ProgresssTrackingId, for implementers to carry a
 * tracking identifier.
 */
using System;

namespace Bentley.Connect.Cloud.Interface
    {
    public interface IAsyncProgressTrackable
        {
        Guid ProgresssTrackingId { get; set; }
        }
    }
