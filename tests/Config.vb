' The tests share one display and one set of settings files: they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
