' The program keeps its session in shared modules (MapSession, the editor), so tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
