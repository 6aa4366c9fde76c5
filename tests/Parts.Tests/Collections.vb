' The clients keep their state in modules, so their tests run one at a time, against one stand-in.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

<CollectionDefinition("clients")>
Public Class ClientsCollection
    Implements ICollectionFixture(Of StandIn)
End Class
