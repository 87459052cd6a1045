' The tests share the program's data folder, its configuration and the simulated devices: run them one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
