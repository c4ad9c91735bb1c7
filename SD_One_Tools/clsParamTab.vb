' SD_One_Tools: the extra per-case tables ("@IXVINOR_PARAMTAB"): a user table name, its menu caption and
' whether the case card offers it.
Public Class clsParamTab
    Public Code, Name, DisplayName As String
    Public Visible As Boolean

    ''' <summary>
    ''' Reads the row of that code; when none exists, Name and DisplayName stay Nothing and Visible
    ''' stays False, while Code is still kept, so a later Save creates the row.
    ''' </summary>
    Public Sub New(code As String)
        Me.Code = code
        Dim r = Rows("SELECT ""U_Name"", ""U_DisplayName"", ""U_Visible"" FROM ""@IXVINOR_PARAMTAB"" WHERE ""Code"" = ?", code).FirstOrDefault
        If r IsNot Nothing Then
            Name = Txt(r("U_Name"))
            DisplayName = Txt(r("U_DisplayName"))
            Visible = Txt(r("U_Visible")) = "Y"
        End If
    End Sub

    Public Sub New(code As String, table As String, menu As String, visible As Boolean)
        Me.Code = code : Name = table : DisplayName = menu : Me.Visible = visible
    End Sub

    ''' <summary>
    ''' Save deletes then inserts, so it serves both a new and an existing code; the row's Name is
    ''' always written equal to its Code.
    ''' </summary>
    Public Sub Save()
        Run("DELETE FROM ""@IXVINOR_PARAMTAB"" WHERE ""Code"" = ?", Code)
        Run("INSERT INTO ""@IXVINOR_PARAMTAB"" (""Code"", ""Name"", ""U_Name"", ""U_DisplayName"", ""U_Visible"") VALUES (?, ?, ?, ?, ?)",
            Code, Code, If(Name, ""), If(DisplayName, ""), If(Visible, "Y", "N"))
    End Sub

    ''' <summary>User table names (without @) of the extra tables, only the visible ones if asked.</summary>
    Public Shared Function TablesName(onlyVisible As Boolean) As IEnumerable(Of String)
        ' The "? = 'N'" test lets every row through when onlyVisible is False; blank names are
        ' dropped and a table named twice is returned once.
        Return Rows("SELECT ""U_Name"" FROM ""@IXVINOR_PARAMTAB"" WHERE ""U_Visible"" = 'Y' OR ? = 'N' ORDER BY ""Code""", If(onlyVisible, "Y", "N")) _
            .Select(Function(r) Txt(r("U_Name"))).Where(Function(n) n <> "").Distinct.ToList
    End Function

    Public Shared Sub TablesToGridSAP(grid As SAPbouiCOM.Grid)
        grid.DataTable.ExecuteQuery("SELECT ""Code"", ""U_Name"" AS ""Table"", ""U_DisplayName"" AS ""Menu affiché"", ""U_Visible"" AS ""Visible"" FROM ""@IXVINOR_PARAMTAB"" ORDER BY ""Code""")
    End Sub

    ''' <summary>
    ''' Empties the whole table, every code included.
    ''' </summary>
    Public Shared Sub DeleteAll()
        Run("DELETE FROM ""@IXVINOR_PARAMTAB""")
    End Sub
End Class
