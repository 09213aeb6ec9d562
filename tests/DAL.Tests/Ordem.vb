' The tests share DALConn's connection string and one stand-in server, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
