// The C# tests go through the Visual Basic project's fixture, one at a time as there.
[assembly: Xunit.CollectionBehavior(DisableTestParallelization = true)]
