Public Class StringCacheTests
    <Fact>
    Public Sub FirstUseRunsTheTypeInitializerAndSetsSyncRoot()
        RuntimeHelpers.RunClassConstructor(GetType(StringCache).TypeHandle)
        Dim syncRoot = GetType(StringCache).GetField("SyncRoot", BindingFlags.NonPublic Or BindingFlags.Static)
        Assert.NotNull(syncRoot.GetValue(Nothing))
    End Sub
End Class
