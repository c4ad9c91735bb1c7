' SD_One_Tools: the general settings, one row of "@IXVINOR_PARAMGENERAUX" with one column U_<name> per
' setting. The settings form (frmParamGen.srf) binds user data sources named like the settings (Names).
Public Class clsParamGeneraux
    ''' <summary>Every setting: column U_&lt;name&gt; and user data source &lt;name&gt; of the settings form.</summary>
    Public Shared ReadOnly Names As String() = {"CheminRpt", "RepScan", "RechAv", "NbNiveau", "ManualDoss", "SerieMod",
        "MsgHdrLine", "CtrVente", "RegrZU", "RegrSQL", "RegrName", "RegMethod", "TimeMarge", "ValConso", "DosAchSto",
        "DosFrais", "DosActClot", "DosActCour", "MargeISupN", "MargeISupR", "AVCBloque", "AVCRetype", "AVCRecode",
        "AVCRecSQL", "ASSVCSQL", "ASSVCZU", "SQLLogin", "SQLPasswd"}

    Public Class clsDossiersParams
        Public isDefined, AchSto, Frais, ActClot, ActCour As Boolean
    End Class
    Public Class clsMargeDossierParams
        Public isDefined As Boolean
        Public MargeISupN, MargeISupR As String
    End Class
    Public Class clsAssistantValidationCommandeParams
        Public isDefined, Bloque_commande_prospect, Retype_prospect, Recode_prospect As Boolean
        Public Recode_prospect_SQL As String
    End Class

    ''' <summary>The stored values by setting name ("" when unset or when there is no row yet).</summary>
    Private Shared Function Values() As Dictionary(Of String, String)
        Dim r = Rows("SELECT " & String.Join(", ", Names.Select(Function(n) """U_" & n & """")) & " FROM ""@IXVINOR_PARAMGENERAUX"" ORDER BY ""Code""")
        Dim v As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each n As String In Names
            v(n) = If(r.Count = 0, "", Txt(r(0)("U_" & n)))
        Next
        Return v
    End Function

    Private Shared Function Value(name As String) As String
        Return Values()(name)
    End Function

    Public Shared Function CheminRPT() As String
        Return Value("CheminRpt")
    End Function
    Public Shared Function RepScan() As String
        Return Value("RepScan")
    End Function
    ''' <summary>Levels of the advanced item search; -1 while that search is off.</summary>
    Public Shared Function NbNiveau() As Integer
        Dim v = Values()
        If v("RechAv") <> "Y" Then Return -1
        Return If(IsNumeric(v("NbNiveau")), CInt(v("NbNiveau")), 1)
    End Function
    Public Shared Function isManualDossier() As Boolean
        Return Value("ManualDoss") = "Y"
    End Function
    Public Shared Function SerieModele() As String
        Return Value("SerieMod")
    End Function
    Public Shared Function MessageDossierHeaderToLines() As Boolean
        Return Value("MsgHdrLine") = "Y"
    End Function
    ''' <summary>Case codes of sales documents must belong to the document's customer (unless set to N).</summary>
    Public Shared Function isControleVente() As Boolean
        Return Value("CtrVente") <> "N"
    End Function
    Public Shared Function SpecRegrZU() As String
        Return Value("RegrZU")
    End Function
    Public Shared Function SpecRegrSQL() As String
        Return Value("RegrSQL")
    End Function
    Public Shared Function SpecRegrName() As String
        Return Value("RegrName")
    End Function
    Public Shared Function ASSVCSQL() As String
        Return Value("ASSVCSQL")
    End Function
    ''' <summary>"Table.Column" list rewritten from the prospect code to the customer code.</summary>
    Public Shared Function ASSVC_RECODZU() As String
        Return Value("ASSVCZU")
    End Function
    Public Shared Function SQLLogin() As String
        Return Value("SQLLogin")
    End Function
    Public Shared Function SQLPassword() As String
        Return Value("SQLPasswd")
    End Function

    Public Shared Function DossiersParams() As clsDossiersParams
        Dim v = Values()
        Return New clsDossiersParams With {.isDefined = {"DosAchSto", "DosFrais", "DosActClot", "DosActCour"}.All(Function(n) v(n) <> ""),
            .AchSto = v("DosAchSto") = "Y", .Frais = v("DosFrais") = "Y", .ActClot = v("DosActClot") = "Y", .ActCour = v("DosActCour") = "Y"}
    End Function

    Public Shared Function MargeDossierParams() As clsMargeDossierParams
        Dim v = Values()
        Return New clsMargeDossierParams With {.isDefined = v("MargeISupN") <> "" AndAlso v("MargeISupR") <> "",
            .MargeISupN = v("MargeISupN"), .MargeISupR = v("MargeISupR")}
    End Function

    Public Shared Function AssistantValidationCommandeParams() As clsAssistantValidationCommandeParams
        Dim v = Values()
        Return New clsAssistantValidationCommandeParams With {.isDefined = v("AVCBloque") <> "", .Bloque_commande_prospect = v("AVCBloque") = "Y",
            .Retype_prospect = v("AVCRetype") = "Y", .Recode_prospect = v("AVCRecode") = "Y", .Recode_prospect_SQL = v("AVCRecSQL")}
    End Function

    ''' <summary>Copies every setting into the form's user data source of the same name, when it has one.</summary>
    Public Shared Sub LoadDataInFormDataSource(formUID As String)
        Dim v = Values()
        Dim uds As SAPbouiCOM.UserDataSources = clsSDOne.SBOforms.Item(formUID).DataSources.UserDataSources
        For i As Integer = 0 To uds.Count - 1
            If v.ContainsKey(uds.Item(i).UID) Then uds.Item(i).ValueEx = v(uds.Item(i).UID)
        Next
    End Sub

    ''' <summary>Saves the settings that the form has a user data source for; the others keep their value.</summary>
    Public Shared Sub UpdateWithFormData(formUID As Object)
        Dim uds As SAPbouiCOM.UserDataSources = clsSDOne.SBOforms.Item(CStr(formUID)).DataSources.UserDataSources
        Dim cols As New List(Of String), vals As New List(Of Object)
        For i As Integer = 0 To uds.Count - 1
            Dim uid As String = uds.Item(i).UID
            Dim n As String = Array.Find(Names, Function(s) s.Equals(uid, StringComparison.OrdinalIgnoreCase))
            If n IsNot Nothing Then
                cols.Add("""U_" & n & """ = ?")
                vals.Add(If(uds.Item(i).ValueEx, ""))
            End If
        Next
        If cols.Count = 0 Then Return
        If CInt(Scalar("SELECT COUNT(*) FROM ""@IXVINOR_PARAMGENERAUX""")) = 0 Then Run("INSERT INTO ""@IXVINOR_PARAMGENERAUX"" (""Code"", ""Name"") VALUES ('1', '1')")
        Run("UPDATE ""@IXVINOR_PARAMGENERAUX"" SET " & String.Join(", ", cols), vals.ToArray)
    End Sub
End Class
