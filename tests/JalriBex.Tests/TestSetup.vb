' The program keeps its state in modules (settings, wizard choices), so tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
