' SD_One_Tools: the expenses of a case ("@IXVINOR_FRAIS") and the expense types ("@IXVINOR_FRAISTYPE").
Public Class clsFrais
    Public Dossier As String = "", Type As String = "", Descriptif As String = ""
    Public DateFrais As Date = Now
    Public Prix As Double

    Public Sub InsertInDB()
        Dim code As String = NextCode("@IXVINOR_FRAIS").ToString
        Run("INSERT INTO ""@IXVINOR_FRAIS"" (""Code"", ""Name"", ""U_Dossier"", ""U_DateFrais"", ""U_Type"", ""U_Descriptif"", ""U_Prix"") VALUES (?, ?, ?, ?, ?, ?, ?)",
            code, code, If(Dossier, ""), DateFrais.Date, If(Type, ""), If(Descriptif, ""), Prix)
    End Sub

    ''' <summary>The expenses of a case: Date, Type, Descriptif, Prix.</summary>
    Public Shared Sub ToGridSAP(grid As SAPbouiCOM.Grid, dossier As String)
        grid.DataTable.ExecuteQuery("SELECT ""U_DateFrais"" AS ""Date"", ""U_Type"" AS ""Type"", ""U_Descriptif"" AS ""Descriptif"", ""U_Prix"" AS ""Prix"" " &
            "FROM ""@IXVINOR_FRAIS"" WHERE ""U_Dossier"" = " & Lit(dossier) & " ORDER BY ""U_DateFrais"", CAST(""Code"" AS INTEGER)")
    End Sub

    Public Shared Sub DeleteForDossier(dossier As String)
        Run("DELETE FROM ""@IXVINOR_FRAIS"" WHERE ""U_Dossier"" = ?", dossier)
    End Sub
End Class

Public Class clsFraisType
    ''' <summary>The expense types that every new case gets: Code -> base price.</summary>
    Public Shared Function DefaultFraisTypes() As Dictionary(Of String, Double)
        Return Rows("SELECT ""Code"", ""U_PrixBase"" FROM ""@IXVINOR_FRAISTYPE"" WHERE ""U_Defaut"" = 'Y' ORDER BY ""Code""").ToDictionary(Function(r) Txt(r("Code")), Function(r) CDbl(If(r("U_PrixBase"), 0)))
    End Function
End Class
