' The host, its document and the editor are one per process: the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
