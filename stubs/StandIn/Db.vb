' Stand-in ERP server: the company database (PostgreSQL standing in for SQL Server). Every statement goes
' through Dialect.Rewrite; "?" parameters are bound in order; result columns keep the case written in the query.
Imports System.Text.RegularExpressions
Imports Npgsql

Namespace StandIn
    Public Module Db
        Public Function Open() As NpgsqlConnection
            Dim cn As New NpgsqlConnection(Settings.ConnectionString)
            cn.Open()
            Return cn
        End Function

        Public Function Query(sql As String, ParamArray args() As Object) As DataTable
            Using cn = Open()
                Return Run(cn, sql, args, Nothing)
            End Using
        End Function

        Public Function Execute(sql As String, ParamArray args() As Object) As Integer
            Dim n As Integer
            Using cn = Open()
                Run(cn, sql, args, n)
            End Using
            Return n
        End Function

        Public Function Scalar(sql As String, ParamArray args() As Object) As Object
            Dim t = Query(sql, args)
            Return If(t.Rows.Count = 0 OrElse t.Columns.Count = 0, Nothing, t.Rows(0)(0))
        End Function

        ''' <summary>Drops and creates database name from stubs/SAPbobsCOM/erp.sql and points Settings.ConnectionString at it.</summary>
        Public Sub CreateDatabase(name As String)
            Dim b As New NpgsqlConnectionStringBuilder(Settings.ConnectionString) With {.Database = "postgres"}
            NpgsqlConnection.ClearAllPools()
            Using cn As New NpgsqlConnection(b.ConnectionString)
                cn.Open()
                For Each s In {"DROP DATABASE IF EXISTS """ & name & """ WITH (FORCE)", "CREATE DATABASE """ & name & """"}
                    Using cmd As New NpgsqlCommand(s, cn) : cmd.ExecuteNonQuery() : End Using
                Next
            End Using
            b.Database = name
            Settings.ConnectionString = b.ConnectionString
            Using cn = Open(), cmd As New NpgsqlCommand(IO.File.ReadAllText(Script), cn)
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>The database script: erp.sql beside the program, else stubs/SAPbobsCOM/erp.sql above the
        ''' program or above the working directory.</summary>
        Friend Function Script() As String
            Dim f = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "erp.sql")
            If IO.File.Exists(f) Then Return f
            For Each start In {AppDomain.CurrentDomain.BaseDirectory, Environment.CurrentDirectory}
                Dim d = New IO.DirectoryInfo(start)
                Do While d IsNot Nothing
                    f = IO.Path.Combine(d.FullName, "stubs", "SAPbobsCOM", "erp.sql")
                    If IO.File.Exists(f) Then Return f
                    d = d.Parent
                Loop
            Next
            Throw New IO.FileNotFoundException("erp.sql (stubs/SAPbobsCOM) introuvable depuis " & AppDomain.CurrentDomain.BaseDirectory)
        End Function

        Private Seeded As Boolean

        ''' <summary>Names of the ERP's tables and the company's user fields, in their written case.</summary>
        Private Sub Seed(cn As NpgsqlConnection)
            Seeded = True
            Try
                For Each w As Match In Regex.Matches(IO.File.ReadAllText(Script), "\b\w*[A-Z]\w*\b")
                    Known.TryAdd(w.Value.ToLowerInvariant, w.Value)
                Next
                UserFields(cn)
            Catch
            End Try
        End Sub

        ''' <summary>Runs one statement (or script) on cn; returns its first result set (Nothing when none).</summary>
        Public Function Run(cn As NpgsqlConnection, sql As String, args() As Object, ByRef affected As Integer, Optional inTransaction As Boolean = False) As DataTable
            If Not Seeded Then Seed(cn)
            Client.Working()
            If String.IsNullOrWhiteSpace(sql) Then Return Nothing
            Dim names As New Dictionary(Of String, String), text = Dialect.Rewrite(sql, names)
            Dim routine = Regex.Match(sql, "^\s*(?:CREATE|ALTER)\s+(?:OR\s+ALTER\s+)?(PROC(?:EDURE)?|FUNCTION)\s+(?:\[?dbo\]?\.)?[\[""]?([\w@#$]+)", RegexOptions.IgnoreCase)
            If inTransaction Then Exec(cn, "SAVEPOINT sdone", Nothing)
            Try
                Using cmd As New NpgsqlCommand(text, cn)
                    For k = 0 To If(args Is Nothing, 0, args.Length) - 1
                        cmd.Parameters.AddWithValue("p" & (k + 1), If(args(k), DBNull.Value))
                    Next
                    Dim t As DataTable = Nothing
                    Using r = cmd.ExecuteReader
                        Do
                            If t Is Nothing AndAlso r.FieldCount > 0 Then t = Fill(r, names)
                        Loop While r.NextResult
                        affected = r.RecordsAffected
                    End Using
                    If t IsNot Nothing Then Declared(cn, t, names)
                    If inTransaction Then Exec(cn, "RELEASE SAVEPOINT sdone", Nothing)
                    Return t
                End Using
            Catch ex As PostgresException
                If inTransaction Then Exec(cn, "ROLLBACK TO SAVEPOINT sdone", Nothing)
                ' Any PostgreSQL error on a CREATE or ALTER of a procedure or function ends here.
                ' The statement returns Nothing, and its text is kept as a routine that raises an
                ' exception when called. So such a statement never reports its own error, where
                ' SQL Server reports the compile error of text it cannot accept.
                If routine.Success Then Return Catalog(cn, sql, routine.Groups(1).Value, routine.Groups(2).Value)
                If ex.SqlState = "P0001" OrElse ex.SqlState = "42883" Then
                    Dim stub = Exec(cn, "SELECT string_agg(proname, ',') FROM pg_proc WHERE obj_description(oid, 'pg_proc') LIKE 'T-SQL%' AND position(proname in lower(@s)) > 0", sql)
                    If Not IsDBNull(stub) Then Throw New InvalidOperationException("""" & stub.ToString & """ is T-SQL kept in the stand-in's catalog: it cannot run on PostgreSQL (" & ex.MessageText & ")", ex)
                End If
                Throw New InvalidOperationException(ex.MessageText & If(ex.Position > 0, " at: " & Mid(text, ex.Position, 60), "") & " [" & sql.Trim & "]", ex)
            End Try
        End Function

        Private Function Exec(cn As NpgsqlConnection, sql As String, arg As Object) As Object
            Using cmd As New NpgsqlCommand(sql, cn)
                If arg IsNot Nothing Then cmd.Parameters.AddWithValue("s", arg)
                Return cmd.ExecuteScalar
            End Using
        End Function

        ''' <summary>T-SQL procedure/function text PostgreSQL can't compile: kept as a stub routine (its comment holds
        ''' the text) that existence checks see and that fails with a clear message when run.</summary>
        Private Function Catalog(cn As NpgsqlConnection, sql As String, kind As String, name As String) As DataTable
            Dim isProc = kind.ToUpperInvariant.StartsWith("PROC"), q = """" & name.ToLowerInvariant & """"
            kind = If(isProc, "PROCEDURE", "FUNCTION")
            Exec(cn, "DROP " & kind & " IF EXISTS " & q, Nothing)
            Exec(cn, "CREATE " & kind & " " & q & "(VARIADIC a text[] DEFAULT '{}')" & If(isProc, "", " RETURNS text") &
                 " LANGUAGE plpgsql AS $$BEGIN RAISE EXCEPTION 'T-SQL % " & name.Replace("'", "''") & " cannot run on PostgreSQL', '" & kind & "'; END$$", Nothing)
            Exec(cn, "COMMENT ON " & kind & " " & q & " IS " & "'T-SQL: " & sql.Replace("'", "''") & "'", Nothing)
            Return Nothing
        End Function

        ''' <summary>User fields added since their names were read (by another client of the company) come back as declared too.</summary>
        Private Sub Declared(cn As NpgsqlConnection, t As DataTable, names As Dictionary(Of String, String))
            Dim cols = t.Columns.Cast(Of DataColumn).Where(Function(c) c.ColumnName.StartsWith("u_") AndAlso Not names.ContainsKey(c.ColumnName)).ToList()
            If cols.Count = 0 Then Return
            UserFields(cn)
            For Each c In cols
                Dim w As String = Nothing
                If Known.TryGetValue(c.ColumnName, w) Then c.ColumnName = w
            Next
        End Sub

        Private Sub UserFields(cn As NpgsqlConnection)
            Using cmd As New NpgsqlCommand("SELECT 'U_' || aliasid FROM cufd", cn), r = cmd.ExecuteReader
                While r.Read : Known.TryAdd(r.GetString(0).ToLowerInvariant, r.GetString(0)) : End While
            End Using
        End Sub

        Private Function Fill(r As NpgsqlDataReader, names As Dictionary(Of String, String)) As DataTable
            Dim t As New DataTable
            For c = 0 To r.FieldCount - 1
                Dim n = r.GetName(c), w As String = Nothing, ty = r.GetFieldType(c)
                If names.TryGetValue(n, w) OrElse Known.TryGetValue(n, w) Then n = w
                Do While t.Columns.Contains(n) : n &= "1" : Loop
                t.Columns.Add(n, If(ty Is GetType(Long), GetType(Integer), If(ty Is GetType(Object) OrElse ty.IsArray, GetType(String), ty)))
            Next
            Dim v(r.FieldCount - 1) As Object
            While r.Read
                For c = 0 To r.FieldCount - 1
                    v(c) = r.GetValue(c)
                    ' A 64-bit value comes back as Integer, clamped to Integer.MinValue or
                    ' Integer.MaxValue when it is out of range (5000000000 gives 2147483647). A
                    ' SQL Server bigint column would keep the full Int64. The column itself was
                    ' already typed Integer when the table was built.
                    If TypeOf v(c) Is Long Then v(c) = CInt(Math.Max(Math.Min(CLng(v(c)), Integer.MaxValue), Integer.MinValue))
                    If t.Columns(c).DataType Is GetType(String) AndAlso Not IsDBNull(v(c)) AndAlso Not TypeOf v(c) Is String Then v(c) = v(c).ToString
                Next
                t.Rows.Add(v)
            End While
            Return t
        End Function
    End Module
End Namespace
