using Xunit;

// Forms from several test classes at once crash Mono's drawing library: run the classes one by one.
[assembly: CollectionBehavior(DisableTestParallelization = true)]
