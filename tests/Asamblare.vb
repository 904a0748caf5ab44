' Forms and the stub database are shared, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
