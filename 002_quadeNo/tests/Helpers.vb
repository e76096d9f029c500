Imports System.IO
Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Reaches the program's private members, as the program itself joins them, and the PostgreSQL
''' database that the test command starts (stubs/postgres.sh quadeno_test).
''' </summary>
Public Module Helpers
    ''' <summary>
    ''' The port comes from PGPORT when that variable is set, and 55432 otherwise.
    ''' </summary>
    Public ReadOnly ConnectionString As String = "Host=127.0.0.1;Port=" & If(Environment.GetEnvironmentVariable("PGPORT"), "55432") & ";Username=postgres;Database=quadeno_test"
    ''' <summary>
    ''' Instance and Static together let one set of flags serve both an object and a Type passed in.
    ''' </summary>
    Private Const Flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.Static

    Public ReadOnly Property ConfigFile As String
        Get
            ' Tests overwrite this file and expect the program's settings calls to see the change,
            ' so it sits beside the program's assembly.
            Return Path.Combine(Path.GetDirectoryName(GetType(SyncDb).Assembly.Location), "quadeNo.cfg")
        End Get
    End Property

    ''' <summary>Runs SQL on the given database, as the clinic program would; args are @p0, @p1...</summary>
    Public Sub ExecSql(connection As String, sql As String, ParamArray args() As Object)
        Using c As New Npgsql.NpgsqlConnection(connection)
            c.Open()
            Using cmd As New Npgsql.NpgsqlCommand(sql, c)
                For i = 0 To args.Length - 1
                    ' Parameters are named p0, p1 and so on, in argument order, to match @p0, @p1
                    ' in the SQL.
                    cmd.Parameters.AddWithValue("p" & i, args(i))
                Next
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Public Function NewPrivate(owner As Type, name As String, ParamArray args() As Object) As Object
        ' Only a non-public nested type is looked up. args choose the constructor, and
        ' CreateInstance throws if the type or a matching constructor is not found.
        Return Activator.CreateInstance(owner.GetNestedType(name, BindingFlags.NonPublic), args)
    End Function

    Public Function GetPrivate(obj As Object, name As String) As Object
        ' Passing a Type reaches static members, with a target of Nothing. Passing an object
        ' reaches its instance members.
        Dim t As Type = If(TypeOf obj Is Type, obj, obj.GetType())
        Dim target As Object = If(TypeOf obj Is Type, Nothing, obj)
        ' A property of that name is preferred over a field. If neither exists, GetField gives
        ' Nothing and the call throws.
        Dim p = t.GetProperty(name, Flags)
        If p IsNot Nothing Then Return p.GetValue(target)
        Return t.GetField(name, Flags).GetValue(target)
    End Function

    Public Function CallPrivate(obj As Object, name As String, ParamArray args() As Object) As Object
        Dim t As Type = If(TypeOf obj Is Type, obj, obj.GetType())
        ' For a ByRef parameter the element type is checked, so a plain value can fill it. A
        ' Nothing argument fits no parameter, because IsInstanceOfType(Nothing) is False.
        Dim fits = Function(p As Reflection.ParameterInfo, a As Object) If(p.ParameterType.IsByRef, p.ParameterType.GetElementType(), p.ParameterType).IsInstanceOfType(a)
        ' First takes the first overload whose count and types match, and throws when none does.
        Dim m = t.GetMethods(Flags).First(Function(x) x.Name = name AndAlso x.GetParameters().Length = args.Length AndAlso
                                              x.GetParameters().Zip(args, fits).All(Function(ok) ok))
        Return m.Invoke(If(TypeOf obj Is Type, Nothing, obj), args)
    End Function
End Module
