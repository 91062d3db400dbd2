' The tests run one at a time on one thread, as the add-in runs on Excel's one UI thread: Mono's
' WindowsFormsSynchronizationContext sends every call to the thread that first made a control, and
' the add-in shows its query results through it (DbAsyncQuery), so that thread must be the one
' that waits for them.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
