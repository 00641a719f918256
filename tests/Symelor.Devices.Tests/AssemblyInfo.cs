using Xunit;

// The stand-in USB bus and USBEncoderLib are process-wide; the tests take turns.
[assembly: CollectionBehavior(DisableTestParallelization = true)]
