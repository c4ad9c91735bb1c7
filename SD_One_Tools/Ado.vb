' SD_One_Tools plumbing: statements on the add-on's ADO connection (clsSDOne.ADOcnSBO), values bound in
' order to the "?" marks of the text.
Friend Module Ado
    Friend Function Run(sql As String, ParamArray args() As Object) As ADODB.Recordset
        Dim cmd As New ADODB.Command
        cmd.ActiveConnection = clsSDOne.ADOcnSBO
        cmd.CommandText = sql
        Return cmd.Execute(, args)
    End Function

    ''' <summary>Every row as a dictionary by column name (case ignored), NULL as Nothing.</summary>
    Friend Function Rows(sql As String, ParamArray args() As Object) As List(Of Dictionary(Of String, Object))
        Dim rs As ADODB.Recordset = Run(sql, args)
        Dim res As New List(Of Dictionary(Of String, Object))
        While Not rs.EOF
            Dim r As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            For i As Integer = 0 To rs.Fields.Count - 1
                r(rs.Fields.Item(i).Name) = If(IsDBNull(rs.Fields.Item(i).Value), Nothing, rs.Fields.Item(i).Value)
            Next
            res.Add(r)
            rs.MoveNext()
        End While
        rs.Close()
        Return res
    End Function

    Friend Function Scalar(sql As String, ParamArray args() As Object) As Object
        Dim r = Rows(sql, args)
        Return If(r.Count = 0, Nothing, r(0).Values.First)
    End Function

    Friend Function Txt(o As Object) As String
        Return If(o Is Nothing OrElse IsDBNull(o), "", o.ToString)
    End Function

    ''' <summary>Next numeric Code of a user table (1 for an empty table).</summary>
    Friend Function NextCode(table As String) As Integer
        Return CInt(Scalar("SELECT COALESCE(MAX(CAST(""Code"" AS INTEGER)), 0) + 1 FROM """ & table & """"))
    End Function

    ''' <summary>Quoted literal, for the grid queries (DataTable.ExecuteQuery takes no parameters).</summary>
    Friend Function Lit(s As String) As String
        Return "'" & If(s, "").Replace("'", "''") & "'"
    End Function
End Module
