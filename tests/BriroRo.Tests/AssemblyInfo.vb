' The program's classes keep their state in shared members (installations, card managers, settings),
' so the tests of this assembly run one at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>
