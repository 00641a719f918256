using Xunit;

// One encoder client service process and one stand-in hub serve the job tests in turn.
[assembly: CollectionBehavior(DisableTestParallelization = true)]
