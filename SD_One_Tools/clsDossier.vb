' SD_One_Tools: the cases ("@IXVINOR_DOSSIER"), their types ("@IXVINOR_DOSSIERSTYPE") and attachments
' ("@IXVINOR_DOSSIER_PJ").
Public Class clsDossier
    ''' <summary>The add-on's own fields of the case table; every other user field is a customer field (ZU).</summary>
    Private Shared ReadOnly Fields As String() = {"Libelle", "CardCode", "Contact", "CodeAdresse", "Adresse", "CodeProjet", "Service",
        "Responsable", "Commercial", "TypeDossier", "Status", "DateDebut", "DateFin", "Retenue", "DateRete", "AchSto", "FraisInt",
        "ActClot", "ActEnCour", "DateCrea", "UserCrea", "DateMaj", "UserMaj"}

    Public Class ZuDossier
        Public Name, Dflt, TypeID As String
    End Class

    Public Code, CardCode, CodeProjet, Libelle, Status, CodeAdresse, Adresse, TypeDossier As String
    Public Service, Commercial, Responsable As Integer
    Public DateDebut As Date = Today
    Public AchSto As String = "Y", FraisInt As String = "Y", ActClot As String = "Y", ActEnCour As String = "Y"

    ''' <summary>Adds the case row (created today by the company user).</summary>
    Public Sub Add()
        Run("INSERT INTO ""@IXVINOR_DOSSIER"" (""Code"", ""Name"", ""U_Libelle"", ""U_CardCode"", ""U_CodeProjet"", ""U_Service"", ""U_Responsable"", ""U_Commercial"", " &
            """U_TypeDossier"", ""U_Status"", ""U_CodeAdresse"", ""U_Adresse"", ""U_DateDebut"", ""U_AchSto"", ""U_FraisInt"", ""U_ActClot"", ""U_ActEnCour"", ""U_DateCrea"", ""U_UserCrea"") " &
            "VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)", Code, Code, If(Libelle, ""), If(CardCode, ""), If(CodeProjet, ""), Service, Responsable,
            Commercial, If(TypeDossier, ""), If(Status, ""), If(CodeAdresse, ""), If(Adresse, ""), DateDebut.Date, AchSto, FraisInt, ActClot, ActEnCour, Today, clsSDOne.sbocomp.UserName)
    End Sub

    ''' <summary>The add-on's own field names, quoted and comma separated (for an IN list).</summary>
    Public Shared Function FieldNameList() As String
        Return String.Join(",", Fields.Select(Function(f) "'" & f & "'"))
    End Function

    ''' <summary>The customer fields (ZU) of the case table, keyed 0..n-1 in field order.</summary>
    Public Shared Function GetListOfZuDossier() As Dictionary(Of Integer, ZuDossier)
        Dim res As New Dictionary(Of Integer, ZuDossier)
        For Each r In Rows("SELECT ""AliasID"", ""Dflt"", ""TypeID"" FROM CUFD WHERE ""TableID"" = '@IXVINOR_DOSSIER' ORDER BY ""FieldID""")
            If Not Fields.Contains(Txt(r("AliasID")), StringComparer.OrdinalIgnoreCase) Then res.Add(res.Count, New ZuDossier With {.Name = Txt(r("AliasID")), .Dflt = Txt(r("Dflt")), .TypeID = Txt(r("TypeID"))})
        Next
        Return res
    End Function

    ''' <summary>A prospect that became a customer under a new code: its cases and their tasks follow.</summary>
    Public Shared Sub ReplaceCardCodeInDB(oldCardCode As String, newCardCode As String)
        Run("UPDATE ""@IXVINOR_DOSSIER"" SET ""U_CardCode"" = ? WHERE ""U_CardCode"" = ?", newCardCode, oldCardCode)
        Run("UPDATE ""@IXVINOR_SUIVITACHE"" SET ""U_CardCode"" = ? WHERE ""U_CardCode"" = ?", newCardCode, oldCardCode)
    End Sub
End Class

Public Class clsDossierType
    ''' <summary>Case types: Code -> Name.</summary>
    Public Shared Function DossierTypes() As Dictionary(Of String, String)
        Return Rows("SELECT ""Code"", ""Name"" FROM ""@IXVINOR_DOSSIERSTYPE"" ORDER BY ""Code""").ToDictionary(Function(r) Txt(r("Code")), Function(r) Txt(r("Name")))
    End Function
End Class

Public Class clsDossierPJ
    Public Shared Function GetNextCode() As Integer
        Return NextCode("@IXVINOR_DOSSIER_PJ")
    End Function

    ''' <summary>The attachments of a case: Code, Name, U_Dossier, "Nom Fichier", Extension, Chemin.</summary>
    Public Shared Sub ToGridSAP(grid As SAPbouiCOM.Grid, dossier As String)
        grid.DataTable.ExecuteQuery("SELECT ""Code"", ""Name"", ""U_Dossier"", ""U_FileName"" AS ""Nom Fichier"", ""U_FileExt"" AS ""Extension"", ""U_FileAccess"" AS ""Chemin"" " &
            "FROM ""@IXVINOR_DOSSIER_PJ"" WHERE ""U_Dossier"" = " & Lit(dossier) & " ORDER BY CAST(""Code"" AS INTEGER)")
    End Sub
End Class
