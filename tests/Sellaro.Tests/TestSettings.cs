using Xunit;

// The IPC hub, the App API stand-in and the per-thread validation provider are shared: one test at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]
