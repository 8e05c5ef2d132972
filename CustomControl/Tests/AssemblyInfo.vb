' WinForms and libgdiplus under Mono are not safe from several threads at once: run the tests one at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>
