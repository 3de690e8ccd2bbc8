' The tests share Database.m_DataSource, so they run one after another.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
