Public Class DbManagerTests
    <Fact>
    Public Async Function ExecQueryDicReturnsTheFirstRowByColumnName() As Task
        Dim db = NewPrivate(GetType(SyncDb), "DbManager", ConnectionString)
        Assert.True(Await db.Open())
        Dim row As Dictionary(Of String, Object) = Await db.ExecQueryDic(db.NewQuery("SELECT ""PropertyName"" AS name, ""PropertyValue"" AS value FROM ""HiDbProperties"" ORDER BY 1"))
        Assert.Equal("MedSync_Version", row("name"))
        Assert.Equal("MedSync: 5-2-1", row("value"))
        Await db.Close(False)
    End Function
End Class
