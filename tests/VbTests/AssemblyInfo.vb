' Tests share process-wide state (current directory, WinForms message loop, static converter
' state), so they run one after another.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>
