' The stand-ins listen on fixed ports and Mono's WinForms is not safe for forms on parallel
' threads, so the test classes run one after another.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>
