Partial Module modSDOne

#Region "Installation (Options)"
    ''' <summary>
    ''' Installation steps that come after the permissions are loaded (Main, manager only). Nothing the
    ''' add-on reads needs a step beyond CheckInstall and SQLInstall on this version: the migration
    ''' helpers of "SpecificTools" (RenameUDF, AddValidValueInUDF, FusionUDFs, ResizeUDF, RemoveUDT)
    ''' stay at hand for the day a field or a table of an installed base has to change.
    ''' </summary>
    Public Sub CheckSpecificInstall()
    End Sub
#End Region

#Region "Installation des recherches formatées"
    ''' <summary>
    ''' The query category "IXVINOR_Dossiers" with its saved queries "Recherche_Dossiers" (whose result
    ''' form LoadFilters listens to) and "Tâches en retard", and the formatted searches of the case field
    ''' on the header and the lines of every document form of the lists built by Main. With overwrite,
    ''' what already exists is rewritten, so the user's changes are lost.
    ''' </summary>
    Public Sub CheckInstallFMS(ByVal overwrite As Boolean)
        Const CategoryName As String = "IXVINOR_Dossiers"
        Dim catID As String = QueryCategoryID(CategoryName)
        If catID = "" Then
            Dim oCat As SAPbobsCOM.QueryCategories = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oQueryCategories)
            oCat.Name = CategoryName
            oCat.Permissions = "YYYYYYYYYYYYYYY"
            If oCat.Add() <> 0 Then Fatal("Impossible de créer la catégorie de requêtes '" & CategoryName & "' : " & SBOcomp.GetLastErrorDescription)
            catID = QueryCategoryID(CategoryName)
        End If

        CheckUserQuery(CategoryName, catID, "Recherche_Dossiers", "SELECT T0.""Code"", T0.""U_Libelle"", T0.""U_CardCode"", T0.""U_Status"", T0.""U_Service"" FROM ""@IXVINOR_DOSSIER"" T0 ORDER BY T0.""Code""", overwrite)
        CheckUserQuery(CategoryName, catID, "Tâches en retard", QrySAP_TachesEnRetard, overwrite)

        ' One search per document form: several keys of the lists (20 and 20DC, 14- and 14-Acp...) are
        ' the same form, which gets its searches once.
        Dim rs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim done As New List(Of String)
        For Each lst As Dictionary(Of String, String) In {ListOfSalesDocType, ListOfPurchasesDocType, ListOfStockDocType}
            For Each docType As String In lst.Keys
                For Each formTable As String In FormsOfDocType(docType)
                    Dim formType As String = formTable.Split("|")(0)
                    If Not done.Contains(formType) Then
                        done.Add(formType)
                        loadRecherches(rs, catID, formType, formTable.Split("|")(1), formType, lst Is ListOfPurchasesDocType, lst Is ListOfStockDocType, docType <> "24" AndAlso docType <> "46", overwrite)
                    End If
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' The ERP forms ("form|table code") of a document type of the lists. The pseudo-types (20DC, 21D,
    ''' 14-Acp, 203-RE...) are documents of a form listed under their own type; the return requests
    ''' have no form hooked by the add-on.
    ''' </summary>
    Private Function FormsOfDocType(ByVal pDocType As String) As String()
        Select Case pDocType
            Case "23" : Return {"149|QUT"}
            Case "17" : Return {"139|RDR"}
            Case "15" : Return {"140|DLN"}
            Case "16" : Return {"180|RDN"}
            Case "13" : Return {"133|INV", "60091|INV"}
            Case "14-" : Return {"179|RIN"}
            Case "203-F" : Return {"65300|DPI"}
            Case "203-D" : Return {"65308|DPI"}
            Case "24" : Return {"170|RCT"}
            Case "1470000113" : Return {"1470000200|PRQ"}
            Case "540000006" : Return {"540000988|PQT"}
            Case "22" : Return {"142|POR"}
            Case "20" : Return {"143|PDN"}
            Case "21" : Return {"182|RPD"}
            Case "18" : Return {"141|PCH", "60092|PCH"}
            Case "19-" : Return {"181|RPC"}
            Case "204-F" : Return {"65301|DPO"}
            Case "204-D" : Return {"65309|DPO"}
            Case "46" : Return {"426|VPM"}
            Case "67" : Return {"940|WTR"}
            Case "59" : Return {"721|IGN"}
            Case "60" : Return {"720|IGE"}
            Case Else : Return {}
        End Select
    End Function

    ''' <summary>Adds the saved query to the category, or rewrites its text when overwrite is set.</summary>
    Private Sub CheckUserQuery(ByVal pCategoryName As String, ByVal pCatID As String, ByVal pQueryName As String, ByVal pSQL As String, ByVal pOverwrite As Boolean)
        Dim oQuery As SAPbobsCOM.UserQueries = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserQueries)
        If Not QueryIsExistsInCategory(pQueryName, CLng(pCatID)) Then
            oQuery.QueryCategory = CInt(pCatID)
            oQuery.QueryDescription = pQueryName
            oQuery.Query = pSQL
            If oQuery.Add() <> 0 Then Fatal("Impossible de créer la requête '" & pQueryName & "' : " & SBOcomp.GetLastErrorDescription)
        ElseIf pOverwrite AndAlso oQuery.GetByKey(CInt(GetInternalKeyQuery(pCategoryName, pQueryName)), CInt(pCatID)) Then
            oQuery.Query = pSQL
            If oQuery.Update() <> 0 Then Fatal("Impossible de modifier la requête '" & pQueryName & "' : " & SBOcomp.GetLastErrorDescription)
        End If
    End Sub

    ''' <summary>CategoryId of the query category of that name, "" when there is none.</summary>
    Private Function QueryCategoryID(ByVal pCategoryName As String) As String
        Dim rs As ADODB.Recordset = Qry("SELECT ""CategoryId"" FROM OQCN WHERE ""CatName"" = ?", pCategoryName)
        If rs.EOF Then Return ""
        Return rs.Fields(0).Value.ToString
    End Function
#End Region

End Module
