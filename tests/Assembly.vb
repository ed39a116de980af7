Imports Xunit

' The tests start servers and stand-ins as processes; run one at a time, so that each gets the machine's time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
