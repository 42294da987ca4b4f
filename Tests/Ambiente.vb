' Runs the tests one at a time: the code under test shares one connection, one reader and one sbSQL.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
