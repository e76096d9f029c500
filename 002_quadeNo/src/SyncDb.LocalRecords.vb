' Writes records that arrive as JSON into the local PostgreSQL tables. SaveRecord turns the JSON
' object into a column dictionary and resolves relation fields to local counter values. It applies
' table-specific rules and renames SyncID and Version to Fld1 and Fld3. It then passes the
' dictionary to InsertLocalRecord when hash is empty and to UpdateLocalRecord otherwise.
' UpdateLocalRecord and DeleteLocalRecord each open a transaction and match rows on Fld1, and they
' commit only when rows changed and a fresh sync id was stored as a HiDb property. Otherwise they
' roll back, and a failed property write sets SyncStatusNumber to 505.
Imports System.Windows.Forms.LinkLabel
Imports Npgsql
Imports Microsoft.VisualBasic.Logging
Imports Microsoft.VisualBasic.CompilerServices
Imports cxLiveSync.SyncDb
Imports Microsoft.VisualBasic.FileIO
Imports System.Reflection.Emit
Imports System.Web

#Disable Warning BC42105, BC42106, BC42107, BC42353, BC42354, BC42356

Partial Public Class SyncDb

    Private Async Function SaveRecord(table As String, jsonValues As System.Text.Json.JsonElement, hash As String) As Task
        RaiseEvent printLog(Me, "Save " & table)

        Dim fields As New Dictionary(Of String, Object)

        For Each jsonField In jsonValues.EnumerateObject
            RaiseEvent printLog(Me, jsonField.Name & ": " & jsonField.Value.GetRawText())

            HiDb.ProcessFieldValue(table, fields, jsonField)

            ' A non-empty result marks a relation field, whose value is set to 0 first so that a
            ' blank or unmatched sync id stores 0.
            Dim newTable As String = DbHiDoctor.GetRelationField(table, jsonField.Name)
            If newTable = "" Then Continue For

            fields(jsonField.Name) = 0

            ' A JSON null also counts as blank here, because GetString returns Nothing for it.
            If Trim(jsonField.Value.GetString()) = "" Then Continue For

            Dim m_stmt As NpgsqlCommand
            ' The related row is found by its sync id in Fld1, and the callback replaces the 0
            ' with that row's counter column value.
            m_stmt = Db.NewQuery("SELECT " & Chr(34) & HiDb.GetCounterName(newTable) & Chr(34) & " FROM " & Chr(34) & newTable & Chr(34) &
                                 " WHERE " & Chr(34) & "Fld1" & Chr(34) & " = @syncid")
            m_stmt.Parameters.AddWithValue("syncid", jsonField.Value.GetString())
            Await Db.ExecQuery(m_stmt, Function(reader As NpgsqlDataReader)
                                           fields(jsonField.Name) = reader.GetValue(0)
                                           Return True
                                       End Function, True)

        Next

        Dim addOk As Boolean = True
        If table = "Compromissos" Then
            Dim origLink As Integer
            If fields.TryGetValue("Comp_tx_Link", origLink) Then
                ' For example, a link of 42 becomes "P42", while 0 or a missing link becomes an
                ' empty string.
                If Val(origLink) = 0.0 Then
                    fields("Comp_tx_Link") = ""
                Else
                    fields("Comp_tx_Link") = "P" & origLink
                End If
            Else
                fields("Comp_tx_Link") = ""
            End If
        ElseIf table = "Pacientes" Then
            Dim origEntity As String = ""
            ' A Pacientes record is saved only when Entity is "Paciente", and then Entity and
            ' EntityID are dropped; any other entity ends the save with nothing written. A record
            ' without Entity goes through unchanged.
            If fields.TryGetValue("Entity", origEntity) Then
                If origEntity = "Paciente" Then
                    fields.Remove("Entity")
                    fields.Remove("EntityID")
                Else
                    addOk = False
                End If
            End If
        End If

        If Not addOk Then Return

        Dim counterFieldName As String = HiDb.GetCounterName(table)
        ' The counter column is dropped so the incoming counter value is never written over the
        ' local one.
        If counterFieldName <> "" Then fields.Remove(counterFieldName)

        Dim origSyncId As String = ""
        Dim origVersion As String = ""

        If fields.TryGetValue("SyncID", origSyncId) Then
            ' Dictionary.Add raises an error if Fld1 is already a key; the same holds for Fld3
            ' below.
            fields.Add("Fld1", origSyncId)
            fields.Remove("SyncID")
        End If

        If fields.TryGetValue("Version", origVersion) Then
            fields.Add("Fld3", origVersion)
            fields.Remove("Version")
        End If

        If hash = "" Then
            Await InsertLocalRecord(table, fields)
        Else
            Await UpdateLocalRecord(table, fields, hash)
        End If

    End Function

    ''' <summary>
    ''' Each dictionary key becomes both a quoted column name and a parameter of the same name, so
    ''' keys must be usable as parameter names.
    ''' </summary>
    Private Async Function UpdateLocalRecord(table As String, values As Dictionary(Of String, Object), atomicHash As String) As Task(Of Boolean)

        Dim mTrans As NpgsqlTransaction = Await Db.BeginTransaction()

        Dim m_Sql1 As String = "UPDATE " & Chr(34) & Replace(table, Chr(34), Chr(34) & Chr(34)) & Chr(34) & " SET"
        Dim m_Sql2 As String = ""

        For Each kvp In values
            m_Sql2 &= Chr(34) & Replace(kvp.Key, Chr(34), Chr(34) & Chr(34)) & Chr(34) & " = @" & kvp.Key & ", "
        Next

        Dim m_Sql3 As String = Chr(34) & "Fld1" & Chr(34) & " = @fld1"

        ' With a hash, the update only hits a row whose stored Fld3 and Fld4 still equal the
        ' expected values.
        If (atomicHash <> "") Then m_Sql3 &= " AND " & Chr(34) &
                "Fld3" & Chr(34) & " = @chkFld3 AND " & Chr(34) & "Fld4" &
                Chr(34) & " = @chkFld4"

        Dim m_stmt As NpgsqlCommand

        ' Mid cuts the trailing ", ", so values must hold at least one entry or the negative
        ' length raises an error.
        m_stmt = Db.NewQuery(m_Sql1 & " " &
                             Mid(m_Sql2, 1, Len(m_Sql2) - 2) & " WHERE " & m_Sql3)

        For Each kvp In values
            m_stmt.Parameters.AddWithValue(kvp.Key, kvp.Value)
        Next

        If (atomicHash <> "") Then
            ' For example, "7-abc-def" sets chkFld4 to "abc" and chkFld3 to "def", and the new
            ' Fld3 is encrypted with key 7. The third part keeps any further dashes.
            Dim hash = Split(atomicHash, "-", 3)
            m_stmt.Parameters.AddWithValue("chkFld4", hash(1))
            m_stmt.Parameters.AddWithValue("chkFld3", hash(2))

            Dim p As NpgsqlParameter = Nothing
            If m_stmt.Parameters.TryGetValue("Fld3", p) Then
                p.Value = Crypt.GetGRCrypt(CStr(p.Value), CInt(hash(0)))
            End If
        End If

        Dim rows = Await Db.ExecQueryUpdate(m_stmt, False)
        If rows > 0 Then
            ' The sx property for the table is written inside the open transaction, so the row
            ' change and the marker commit or roll back together.
            If (Await HiDb.SetHiDbProperty("sx" & table, SyncID.GenerateSyncID())) Then
                Await mTrans.CommitAsync()
            Else
                Await mTrans.RollbackAsync()
                SyncStatusNumber = 505
                Return False

            End If
            Return True
        End If

        ' Zero rows, from no Fld1 match or a stale hash, leaves the table untouched and returns
        ' False.
        Await mTrans.RollbackAsync()
        Return False
    End Function

    Private Async Function DeleteLocalRecord(table As String, recSyncID As String) As Task(Of Boolean)

        Dim mTrans As NpgsqlTransaction = Await Db.BeginTransaction()

        Dim m_stmt As NpgsqlCommand
        m_stmt = Db.NewQuery("DELETE FROM " & Chr(34) & Replace(table, Chr(34), Chr(34) & Chr(34)) & Chr(34) &
                             " WHERE " & Chr(34) & "Fld1" & Chr(34) & " = @syncid")
        m_stmt.Parameters.AddWithValue("syncid", recSyncID)
        Dim rows = Await Db.ExecQueryUpdate(m_stmt, False)

        If rows > 0 Then
            ' A delete writes its marker to sxRef, not to a property named after the table.
            If (Await HiDb.SetHiDbProperty("sxRef", SyncID.GenerateSyncID())) Then
                Await mTrans.CommitAsync()
            Else
                Await mTrans.RollbackAsync()
                SyncStatusNumber = 505
                Return False
            End If
            Return True
        End If

        Await mTrans.RollbackAsync()
        Return False
    End Function

End Class
