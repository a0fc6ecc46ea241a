using Xunit;

// The form tests share one display and the converter keeps static state: run one at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]
