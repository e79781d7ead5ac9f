' The program keeps shared state (My.Settings, the current language, the stand-in devices):
' tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
