' The library keeps shared state (theme, fault channel, text caches): tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
