using Xunit;

// The test classes run one at a time: libgdiplus (System.Drawing under Mono) is not thread-safe,
// and forms built by classes running side by side (with the finalizers that the components'
// GC.Collect calls start) crash it or corrupt the controls of another class.
[assembly: CollectionBehavior(DisableTestParallelization = true)]
