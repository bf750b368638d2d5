// Mono 6.8 has been seen to crash when several test classes load assemblies at the same time: test classes run one after another.
[assembly: Xunit.CollectionBehavior(DisableTestParallelization = true)]
