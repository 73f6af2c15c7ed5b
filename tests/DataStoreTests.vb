Imports DataStore

Public Class DataStoreTests

    <Fact>
    Public Sub TreeHoldsTypedValues()
        Dim root As ObjectNode = DataStore.DataStore.Instance.AddRoot("SmokeRoot")
        Assert.NotNull(root)
    End Sub

End Class
