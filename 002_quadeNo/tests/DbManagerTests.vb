''' <summary>
''' Builds SyncDb's private nested DbManager by reflection and checks that ExecQueryDic gives the
''' first row of an ordered query, keyed by column alias: sxVerMajor, valued 5.
''' </summary>
Public Class DbManagerTests
    <Fact>
    Public Async Function ExecQueryDicReturnsTheFirstRowByColumnName() As Task
        Dim db = NewPrivate(GetType(SyncDb), "DbManager", ConnectionString)
        Assert.True(Await db.Open())
        Dim row As Dictionary(Of String, Object) = Await db.ExecQueryDic(db.NewQuery("SELECT ""PropertyName"" AS name, ""PropertyValue"" AS value FROM ""HiDbProperties"" WHERE ""PropertyName"" LIKE 'sxVer%' ORDER BY 1"))
        Assert.Equal("sxVerMajor", row("name"))
        Assert.Equal("5", row("value"))
        Await db.Close(False)
    End Function
End Class
