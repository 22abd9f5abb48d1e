' The tests share one database and the yearly register counters, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
