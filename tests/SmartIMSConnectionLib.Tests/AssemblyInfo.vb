' The library keeps shared instances (connection, SQL client, updater), so tests run one at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>
