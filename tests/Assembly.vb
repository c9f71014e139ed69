' Tests share the stand-ins' static database setting and the one running site.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>
