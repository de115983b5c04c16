using Xunit;

// The program keeps one undo history and one set of options for the process, so the tests run one at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]
