' The stand-ins keep their state (open ports) per process and the tests point STUB_JOURNAL_DIR at
' their own folder, so the tests of this assembly run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
