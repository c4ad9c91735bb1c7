' SD_One_Tools: the report settings ("@IXVINOR_SD_IMPR"): menu reports (U_IsMenu Y, in U_Ordre) and reports
' of a form type (U_IsMenu N, U_FormType); a report is active unless U_Active is N.
Public Class clsSDImpr
    Private Const Cols As String = "SELECT ""Code"", ""U_RptFile"", ""U_ParamFile"", ""U_MenuName"", ""U_FormType"", ""U_IsMenu"", ""U_Ordre"", ""U_Active"" FROM ""@IXVINOR_SD_IMPR"" "
    Private Const Active As String = "COALESCE(""U_Active"", 'Y') <> 'N'"
    Public Code, RptFile, ParamFile, MenuName, FormType As String
    Public IsMenu, IsActive As Boolean
    Public Ordre As Integer

    Private Sub New()
    End Sub

    Public Sub New(code As String)
        Dim r = Rows(Cols & "WHERE ""Code"" = ?", code).FirstOrDefault
        If r Is Nothing Then Throw New ArgumentException("SD-One : impression " & code & " introuvable")
        Fill(r)
    End Sub

    Private Sub Fill(r As Dictionary(Of String, Object))
        Code = Txt(r("Code")) : RptFile = Txt(r("U_RptFile")) : ParamFile = Txt(r("U_ParamFile"))
        MenuName = Txt(r("U_MenuName")) : FormType = Txt(r("U_FormType")) : IsMenu = Txt(r("U_IsMenu")) = "Y"
        Ordre = CInt(If(r("U_Ordre"), 0)) : IsActive = Txt(r("U_Active")) <> "N"
    End Sub

    Private Shared Function Load(where As String, ParamArray args() As Object) As List(Of clsSDImpr)
        Return Rows(Cols & where, args).Select(Function(r)
                                                    Dim i As New clsSDImpr
                                                    i.Fill(r)
                                                    Return i
                                                End Function).ToList
    End Function

    ''' <summary>Reports by Code: the active ones only if asked, the menu reports only if asked, in menu order if asked.</summary>
    Public Shared Function get_SDImpressions(onlyActive As Boolean, onlyMenu As Boolean, sorted As Boolean) As Dictionary(Of String, clsSDImpr)
        Dim l = Load("WHERE (" & Active & " OR ? = 'N') AND (""U_IsMenu"" = 'Y' OR ? = 'N')" & If(sorted, " ORDER BY ""U_Ordre"", ""Code""", ""),
                     If(onlyActive, "Y", "N"), If(onlyMenu, "Y", "N"))
        Return l.ToDictionary(Function(i) i.Code)
    End Function

    ''' <summary>The active report of a form type when it is the only one (or the first, unless onlyIfSingle); else Nothing.</summary>
    Public Shared Function GetSDImprWithFormTypeEx(typeEx As String, onlyIfSingle As Boolean) As clsSDImpr
        Dim l = Load("WHERE ""U_IsMenu"" = 'N' AND " & Active & " AND ""U_FormType"" = ? ORDER BY ""U_MenuName""", typeEx)
        Return If(l.Count = 1 OrElse (l.Count > 1 AndAlso Not onlyIfSingle), l(0), Nothing)
    End Function

    ''' <summary>The active reports of a form type: Code, "Nom Fichier", "Impression".</summary>
    Public Shared Sub SDImpressionsToGridSAP(grid As SAPbouiCOM.Grid, typeEx As String)
        grid.DataTable.ExecuteQuery("SELECT ""Code"", ""U_RptFile"" AS ""Nom Fichier"", ""U_MenuName"" AS ""Impression"" FROM ""@IXVINOR_SD_IMPR"" WHERE ""U_IsMenu"" = 'N' AND " & Active & " AND ""U_FormType"" = " & Lit(typeEx) & " ORDER BY ""U_MenuName""")
    End Sub

    ''' <summary>Form types that have an active report.</summary>
    Public Shared Function FormTypes() As IEnumerable(Of String)
        Return Rows("SELECT DISTINCT ""U_FormType"" FROM ""@IXVINOR_SD_IMPR"" WHERE ""U_IsMenu"" = 'N' AND " & Active).Select(Function(r) Txt(r("U_FormType"))).Where(Function(t) t <> "").ToList
    End Function
End Class
