' The component keeps module-level state and shared files: no test runs beside another.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
