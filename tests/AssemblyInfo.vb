' The tests share the settings file beside the test assembly and the service's port.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
