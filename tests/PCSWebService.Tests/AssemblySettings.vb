' The tests share one database and its CONFIG table, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
