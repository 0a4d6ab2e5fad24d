// Tests share process-wide state (current directory, WinForms message loop, static converter
// state such as BuildMTA's output path), so they run one after another.
[assembly: Xunit.CollectionBehavior(DisableTestParallelization = true)]
