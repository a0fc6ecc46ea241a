' The tests share one database server and the site's session state: run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
