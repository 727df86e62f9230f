Imports Xunit

' The application log and the loopback servers are shared by the whole process: one test at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
