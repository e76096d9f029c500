' Converts JSON field values from a sync payload into typed values for PostgreSQL tables, and
' keeps the per-table metadata that conversion needs. CheckDbStruct reads information_schema when
' the database version property changes. It fills DbStructFldCheck with a conversion action per
' table.column and DbStructFldCount with each table's sequence-backed column. ProcessFieldValue
' and the counter lookups read those maps, so CheckDbStruct must run first for column types to be
' honoured. Properties from HiDbProperties and a serial number from Config are cached in CacheInfo
' until CacheClear empties it.
Imports System.Text.Json
Imports Npgsql
Partial Public Class SyncDb
  Partial Private Class DbHiDoctor

    ''' <summary>
    ''' Maps a table name to its column whose default starts with "nextval(", as found by
    ''' LoadDbStructure.
    ''' </summary>
    Dim DbStructFldCount As New Dictionary(Of String, String)
    ''' <summary>
    ''' Keys are either "table.column" or a bare column name; the preset "LastID" entry makes that
    ''' column be dropped from every table's values.
    ''' </summary>
    Dim DbStructFldCheck As New Dictionary(Of String, String) From {{"LastID", "skip"}}
    ''' <summary>
    ''' The version seen at the last structure load; a reported version of 0 matches this start
    ''' value, so no load happens until the version differs.
    ''' </summary>
    Dim lastDbVersion As Integer = 0

    Public Sub New(dbM As DbManager)
      gDbM = dbM
    End Sub

    Public Sub CacheClear()
      CacheInfo.Clear()
    End Sub

    ''' <summary>
    ''' Holds property values under "p_" plus the property name, and the decoded serial under
    ''' "SerialNumber".
    ''' </summary>
    Dim CacheInfo As New Dictionary(Of String, Object)

    Public Function GetCounterName(table As String) As String
      Dim FieldName As String = ""
      DbStructFldCount.TryGetValue(table, FieldName)
      Return FieldName
    End Function

    ''' <summary>
    ''' Returns 0 (Nothing for Integer) when the table has no counter column or the values lack it;
    ''' a stored Decimal such as 42 is converted to the Integer 42.
    ''' </summary>
    Public Function GetCounterValue(table As String, values As Dictionary(Of String, Object)) As Integer
      Dim FieldName As String = ""
      Dim res As Integer
      If DbStructFldCount.TryGetValue(table, FieldName) Then
        If values.TryGetValue(FieldName, res) Then
          Return res
        End If
      End If
      Return Nothing
    End Function

    Shared DbTypes As New Dictionary(Of String, String) From {
      {"smallint", "number"}, {"integer", "number"}, {"bigint", "number"}, {"decimal", "number"}, {"numeric", "number"}, {"real", "number"},
      {"double precision", "number"}, {"smallserial", "number"}, {"serial", "number"}, {"bigserial", "number"},
      {"timestamp", "date"}, {"timestamp with time zone", "date"}, {"timestamp without time zone", "date"}, {"time", "time"}, {"time with time zone", "date"}, {"time without time zone", "time"},
      {"date", "date"}, {"interval", "time"}
    }

    Shared ReadOnly DbStructFldRelation As New Dictionary(Of String, String) From {
      {"Comp_tx_Link", "Pacientes"}, {"Comp_ln_Status", "Status"}, {"Comp_ln_Classificacao", "Classificacoes"}, {"Paci_ln_ConvenioPaciente", "Convenios"}, {"CompD_ln_Compromisso", "Compromissos"},
      {"Compromissos.Age_ln_Counter", "Agendas"}, {"Sch_Extend.Age_ln_Counter", "Agendas"}, {"Sch_Contact.Age_ln_Counter", "Agendas"}, {"Classificacoes.Age_ln_Counter", "Agendas"}, {"Status.Age_ln_Counter", "Agendas"}
    }

    ''' <summary>
    ''' The bare field name is tried first, then "table.field"; for table "Status" and field
    ''' "Age_ln_Counter" the bare lookup fails and "Status.Age_ln_Counter" gives "Agendas".
    ''' </summary>
    Public Shared Function GetRelationField(table As String, field As String) As String
      Dim FieldName As String = ""
      If Not DbStructFldRelation.TryGetValue(field, FieldName) Then
        DbStructFldRelation.TryGetValue(table & "." & field, FieldName)
      End If
      Return FieldName
    End Function

    Public Sub ProcessFieldValue(table As String, values As Dictionary(Of String, Object), ByVal item As JsonProperty)
      Dim action As String = ""
      ' A "table.column" action from the loaded schema takes precedence over a bare-name action
      ' such as "LastID".
      If DbStructFldCheck.TryGetValue(table & "." & item.Name, action) Then
        ProcessFieldValueAction(values, item, action)
      Else
        If DbStructFldCheck.TryGetValue(item.Name, action) Then
          ProcessFieldValueAction(values, item, action)
        Else
          ' Columns with no action keep a loose form: null becomes an empty string, numbers become
          ' Decimal, and any other kind is read as a string.
          If item.Value.ValueKind = JsonValueKind.Null Then
            values(item.Name) = ""
          Else
            If item.Value.ValueKind = JsonValueKind.Number Then
              values(item.Name) = item.Value.GetDecimal()
            Else
              values(item.Name) = item.Value.GetString()
            End If
          End If
        End If
      End If
    End Sub

    ''' <summary>
    ''' A "skip" action, or an unknown one, leaves values without an entry for the field, so it is
    ''' not written.
    ''' </summary>
    Private Shared Sub ProcessFieldValueAction(values As Dictionary(Of String, Object), item As JsonProperty, action As String)
      If action = "date" Then
        ' GetDateTime cannot parse the all-zero date, so it is mapped to 1000-01-01 instead. A
        ' JSON null is stored as an empty (NULL) date.
        If item.Value.GetRawText() = """0000-00-00T00:00:00""" Then
          values(item.Name) = #1/1/1000#
        ElseIf item.Value.ValueKind = JsonValueKind.Null Then
          values(item.Name) = DBNull.Value
        Else
          values(item.Name) = item.Value.GetDateTime()
        End If
      ElseIf action = "number" Then
        If item.Value.ValueKind = JsonValueKind.Number Then
          values(item.Name) = item.Value.GetDecimal()
        Else
          ' Val reads the leading numeric part of the text, so "12abc" gives 12 and "" gives 0,
          ' stored as a Double rather than a Decimal.
          values(item.Name) = Val(item.Value.GetString())
        End If
      ElseIf action = "time" Then
        ' A time of day or an interval, such as "10:30:00" or "1.02:00:00"; null stays empty.
        values(item.Name) = If(item.Value.ValueKind = JsonValueKind.Null, CObj(DBNull.Value), TimeSpan.Parse(item.Value.GetString()))
      ElseIf action = "skip" Then
      End If
    End Sub

    Public Async Function CheckDbStruct() As Task
      ' The version comes through the cached property load, so every row of HiDbProperties is
      ' reread on each check.
      Dim newDbVersion As Double = Val(Await GetHiDbProperty("sxVersionX"))
      If newDbVersion <> lastDbVersion Then
        Dim Qry As NpgsqlCommand = gDbM.NewQuery("SELECT table_name, column_name, data_type, column_default FROM information_schema.columns WHERE table_schema = 'public'")
        Await gDbM.ExecQuery(Qry, AddressOf LoadDbStructure, False)
        lastDbVersion = newDbVersion
      End If
    End Function

    Private Sub LoadDbStructure(ByVal reader As NpgsqlDataReader)
      Dim Act As String = ""
      ' A reload, after the database version changed, replaces the entries already read.
      If DbTypes.TryGetValue(reader.GetString(2), Act) Then
        DbStructFldCheck(reader.GetString(0) & "." & reader.GetString(1)) = Act
      End If
      If Not reader.IsDBNull(3) Then
        ' A column default such as "nextval('seq')" marks a sequence-backed counter; a table with
        ' several such columns keeps the last one read.
        If Mid(reader.GetString(3), 1, 8) = "nextval(" Then
          DbStructFldCount(reader.GetString(0)) = reader.GetString(1)
        End If
      End If
    End Sub

    Public Async Function GetHiDbProperty(propertyName As String, Optional useCache As Boolean = True) As Task(Of String)
      Dim res As String = ""
      ' With the cache, all properties are reloaded before the lookup, so the value is current;
      ' without it only the named row is queried and the last matching row wins.
      If useCache Then
        Dim Qry As NpgsqlCommand = gDbM.NewQuery("SELECT ""PropertyName"", ""PropertyValue"" FROM ""HiDbProperties""")
        Await gDbM.ExecQuery(Qry, AddressOf LoadPropertyCache, False)
        CacheInfo.TryGetValue("p_" & propertyName, res)
      Else
        Dim Qry As NpgsqlCommand = gDbM.NewQuery("SELECT ""PropertyValue"" FROM ""HiDbProperties"" WHERE ""PropertyName"" = @propertyName")
        Qry.Parameters.AddWithValue("propertyName", propertyName)
        Await gDbM.ExecQuery(Qry,
            Sub(reader As NpgsqlDataReader)
              res = reader.GetString(0)
            End Sub, False)
      End If
      Return res
    End Function

    'Esse select pode retornar mais de um resultado (distinct on nem não resolveu o problema)
    Private Sub LoadPropertyCache(ByVal reader As NpgsqlDataReader)
      ' TryAdd followed by an overwrite means the last row returned for a duplicated name is the
      ' one kept.
      If Not CacheInfo.TryAdd("p_" & reader.GetValue(0), reader.GetValue(1)) Then
        CacheInfo("p_" & reader.GetValue(0)) = reader.GetValue(1)
      End If
    End Sub

    ''' <summary>
    ''' Tries an update first, inserts when no row matched, and if the insert reports no rows it
    ''' tries the update once more; False only when all three affect nothing.
    ''' </summary>
    Public Async Function SetHiDbProperty(propertyName As String, value As String) As Task(Of Boolean)
      Dim Qry As NpgsqlCommand = gDbM.NewQuery("UPDATE ""HiDbProperties"" SET ""PropertyValue"" = @propertyValue, ""Modified"" = LOCALTIMESTAMP(0) WHERE ""PropertyName"" = @propertyName")
      Qry.Parameters.AddWithValue("propertyName", propertyName)
      Qry.Parameters.AddWithValue("PropertyValue", value)
      Dim rowCount As Integer = Await gDbM.ExecQueryUpdate(Qry, False)
      If rowCount > 0 Then
        Return True
      End If

      Qry = gDbM.NewQuery("INSERT INTO ""HiDbProperties"" (""PropertyName"", ""PropertyValue"", ""Created"", ""Modified"") VALUES (@propertyName, @propertyValue, LOCALTIMESTAMP(0), LOCALTIMESTAMP(0))")
      Qry.Parameters.AddWithValue("propertyName", propertyName)
      Qry.Parameters.AddWithValue("PropertyValue", value)
      rowCount = Await gDbM.ExecQueryUpdate(Qry, False)
      If rowCount > 0 Then
        Return True
      End If

      Qry = gDbM.NewQuery("UPDATE ""HiDbProperties"" SET ""PropertyValue"" = @propertyValue, ""Modified"" = LOCALTIMESTAMP(0) WHERE ""PropertyName"" = @propertyName")
      Qry.Parameters.AddWithValue("propertyName", propertyName)
      Qry.Parameters.AddWithValue("PropertyValue", value)
      rowCount = Await gDbM.ExecQueryUpdate(Qry, False)
      If rowCount > 0 Then
        Return True
      End If

      Return False
    End Function

    Public Async Function GetSerialNumber() As Task(Of String)
      Dim SerialNumber As String = ""
      Dim ConfigParam As String = ""

      ' Sums each character code times its 1-based position; for "AB" that is 65*1 + 66*2 = 197,
      ' formatted as "0000197" for the check.
      Dim hash = Function(Value As String) As Integer
                   Dim Res As Integer = 0
                   Dim I As Integer
                   For I = 1 To Len(Value)
                     Res = Res + Asc(Mid(Value, I, 1)) * I
                   Next
                   Return Res
                 End Function

      ' Reads the text in groups of three digits, XORs each number with 11 and appends the
      ' resulting character; groups that fail to convert are skipped and a trailing group shorter
      ' than three digits is ignored.
      Dim UnCodifyKey = Function(codified As String) As String
                          Dim Res As String = ""
                          Dim I As Integer
                          For I = 0 To Len(codified) - 3 Step 3
                            Try
                              Res = Res & ChrW(CLng(Val(Mid(codified, I + 1, 3))) Xor 11)
                            Catch ex As Exception

                            End Try
                          Next
                          ' The UTF-8 to ASCII round trip turns each byte of a non-ASCII character
                          ' into "?".
                          Return System.Text.Encoding.ASCII.GetString(System.Text.Encoding.UTF8.GetBytes(Res))
                        End Function

      ' The serial is computed once per cache lifetime, including an empty result, until
      ' CacheClear runs.
      If CacheInfo.TryGetValue("SerialNumber", SerialNumber) Then
        Return SerialNumber
      End If

      Dim Qry As NpgsqlCommand = gDbM.NewQuery("SELECT ""Confg_me_Param"" FROM ""Config"";")
      Await gDbM.ExecQuery(Qry,
          Sub(reader As NpgsqlDataReader)
            ConfigParam = reader.GetString(0)
          End Sub, False)

      If ConfigParam <> "" Then
        Try
          ' The last seven characters of the parameter must equal the hash of the rest,
          ' zero-padded to seven digits, before the rest is decoded.
          If Right(Format(hash(Left(ConfigParam, Len(ConfigParam) - 7)), "0000000"), 7) = Right(ConfigParam, 7) Then
            ' The decoded text is split into CRLF-separated lines and the third line is taken; any
            ' exception in the check or decoding leaves the serial empty.
            Dim Toks As String() = Split(UnCodifyKey(Left(ConfigParam, Len(ConfigParam) - 7)), vbCrLf)
            If Toks.Length >= 2 Then
              SerialNumber = Toks(2)
            End If
          End If
        Catch ex As Exception
          SerialNumber = ""
        End Try
      End If

      If Not CacheInfo.TryAdd("SerialNumber", SerialNumber) Then
        CacheInfo("SerialNumber") = SerialNumber
      End If

      Return SerialNumber
    End Function

  End Class
End Class
