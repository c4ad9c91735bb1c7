''' <summary>
''' Existence checks and removal of the add-on's SQL objects, and column sizes, read from the
''' database catalogue (INFORMATION_SCHEMA on SQL Server, SYS on HANA).
''' </summary>
Public Module modTools

    ''' <summary>Runs new SQL on the add-on's ADO connection, the values bound in order to the "?" marks.</summary>
    Public Function Qry(ByVal sql As String, ByVal ParamArray args() As Object) As ADODB.Recordset
        ' Each call builds a new Command on ADOcnSBO and hands args to Execute as its Parameters
        ' argument, so the values bind by position to the "?" marks and no Parameter objects are
        ' needed.
        Dim cmd As New ADODB.Command
        cmd.ActiveConnection = ADOcnSBO
        cmd.CommandText = sql
        Return cmd.Execute(Nothing, args)
    End Function

    ''' <summary>
    ''' Uses the HANA text only for dst_HANADB and the SQL Server text for every other server type.
    ''' It binds args to the "?" marks and reads the first column of the first row. No row, or NULL
    ''' (as MAX gives when nothing matches), yields 0.
    ''' </summary>
    Private Function CatalogCount(ByVal cn As ADODB.Connection, ByVal pType As SAPbobsCOM.BoDataServerTypes, ByVal sqlServer As String, ByVal hana As String, ByVal ParamArray args() As Object) As Integer
        Dim cmd As New ADODB.Command
        cmd.ActiveConnection = cn
        cmd.CommandText = If(pType = SAPbobsCOM.BoDataServerTypes.dst_HANADB, hana, sqlServer)
        Dim rs As ADODB.Recordset = cmd.Execute(Nothing, args)
        If rs.EOF OrElse IsDBNull(rs.Fields(0).Value) Then Return 0
        Return CInt(rs.Fields(0).Value)
    End Function

    ''' <summary>
    ''' pKind is pasted into both texts: on SQL Server it filters ROUTINE_TYPE, and on HANA it names
    ''' the catalogue view and column, so "PROCEDURE" gives SYS.PROCEDURES and PROCEDURE_NAME. SQL
    ''' Server ignores case, while HANA compares the name exactly and looks in the current schema
    ''' only.
    ''' </summary>
    Private Function RoutineExists(ByVal cn As ADODB.Connection, ByVal pName As String, ByVal pKind As String, ByVal pType As SAPbobsCOM.BoDataServerTypes) As Boolean
        Return CatalogCount(cn, pType, "SELECT COUNT(*) FROM INFORMATION_SCHEMA.ROUTINES WHERE UPPER(ROUTINE_NAME) = UPPER(?) AND ROUTINE_TYPE = '" & pKind & "'",
                            "SELECT COUNT(*) FROM SYS." & pKind & "S WHERE SCHEMA_NAME = CURRENT_SCHEMA AND " & pKind & "_NAME = ?", pName) > 0
    End Function

    Public Function FunctionExists(ByVal cn As ADODB.Connection, ByVal pDataBase As String, ByVal pName As String, ByVal pType As SAPbobsCOM.BoDataServerTypes) As Boolean
        Return RoutineExists(cn, pName, "FUNCTION", pType)
    End Function

    Public Function ProcedureExists(ByVal cn As ADODB.Connection, ByVal pDataBase As String, ByVal pName As String, ByVal pType As SAPbobsCOM.BoDataServerTypes) As Boolean
        Return RoutineExists(cn, pName, "PROCEDURE", pType)
    End Function

    Public Function TableExists(ByVal cn As ADODB.Connection, ByVal pDataBase As String, ByVal pName As String, ByVal pType As SAPbobsCOM.BoDataServerTypes) As Boolean
        ' On SQL Server only base tables count, so a view with the same name gives False.
        Return CatalogCount(cn, pType, "SELECT COUNT(*) FROM INFORMATION_SCHEMA.TABLES WHERE UPPER(TABLE_NAME) = UPPER(?) AND TABLE_TYPE = 'BASE TABLE'",
                            "SELECT COUNT(*) FROM SYS.TABLES WHERE SCHEMA_NAME = CURRENT_SCHEMA AND TABLE_NAME = ?", pName) > 0
    End Function

    Public Function ViewExists(ByVal cn As ADODB.Connection, ByVal pDataBase As String, ByVal pName As String, ByVal pType As SAPbobsCOM.BoDataServerTypes) As Boolean
        Return CatalogCount(cn, pType, "SELECT COUNT(*) FROM INFORMATION_SCHEMA.VIEWS WHERE UPPER(TABLE_NAME) = UPPER(?)",
                            "SELECT COUNT(*) FROM SYS.VIEWS WHERE SCHEMA_NAME = CURRENT_SCHEMA AND VIEW_NAME = ?", pName) > 0
    End Function

    Public Sub DropFunction(ByVal cn As ADODB.Connection, ByVal pDataBase As String, ByVal pName As String, ByVal pType As SAPbobsCOM.BoDataServerTypes)
        ' The name is a quoted identifier, so it must match the stored name exactly, case
        ' included. A missing object makes the database raise an error, so test with the matching
        ' Exists function first.
        cn.Execute("DROP FUNCTION """ & pName & """")
    End Sub

    Public Sub DropProcedure(ByVal cn As ADODB.Connection, ByVal pDataBase As String, ByVal pName As String, ByVal pType As SAPbobsCOM.BoDataServerTypes)
        cn.Execute("DROP PROCEDURE """ & pName & """")
    End Sub

    Public Sub DropView(ByVal cn As ADODB.Connection, ByVal pDataBase As String, ByVal pName As String, ByVal pType As SAPbobsCOM.BoDataServerTypes)
        cn.Execute("DROP VIEW """ & pName & """")
    End Sub

    ''' <summary>Declared length of a character column, 0 when the column is not found.</summary>
    Public Function ColumnSize(ByVal cn As ADODB.Connection, ByVal pDataBase As String, ByVal pTable As String, ByVal pColumn As String, ByVal pType As SAPbobsCOM.BoDataServerTypes) As Integer
        ' A missing column makes MAX return NULL, which CatalogCount turns into 0. On SQL Server a
        ' non-character column also gives 0, and a varchar(max) or nvarchar(max) column gives -1.
        Return CatalogCount(cn, pType, "SELECT MAX(CHARACTER_MAXIMUM_LENGTH) FROM INFORMATION_SCHEMA.COLUMNS WHERE UPPER(TABLE_NAME) = UPPER(?) AND UPPER(COLUMN_NAME) = UPPER(?)",
                            "SELECT MAX(LENGTH) FROM SYS.TABLE_COLUMNS WHERE SCHEMA_NAME = CURRENT_SCHEMA AND TABLE_NAME = ? AND COLUMN_NAME = ?", pTable, pColumn)
    End Function
End Module
