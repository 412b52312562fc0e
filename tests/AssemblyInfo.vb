' The screens share one WinForms message loop and libgdiplus: tests run one at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>
