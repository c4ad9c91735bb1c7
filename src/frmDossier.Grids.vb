Imports SAPbouiCOM

Partial Public Class frmDossier

    ''' <summary>The case code as an SQL literal, for the grid queries (a DataTable query takes no parameters).</summary>
    Private Function LitDossier() As String
        Return IXVINOR_ClassLib.Objets.StrClean(SboUserDataSources.Item("CodeDos").ValueEx, True)
    End Function

    ''' <summary>
    ''' The case's tasks. With SousTache every task, grouped under its parent task; without, the task groups
    ''' only (recipe model, first column "Groupe de taches"). Retard keeps the late ones: planned end passed,
    ''' status empty or flagged late. The task sCodeTache, when given, is selected.
    ''' </summary>
    Public Sub LoadSuivi(ByVal sCodeTache As String)
        Try
            ' One filter on the case code is shared by both queries, and the late-task condition
            ' is appended to it.
            Dim sWhere As String = " WHERE T0.""U_Dossier"" = " & LitDossier()
            ' A planned end at or before 1900-01-01 never counts as late, and a task is late when
            ' its status is empty or is a status whose U_Retard is "Y".
            If SboUserDataSources.Item("Retard").ValueEx = "Y" Then sWhere &= " AND T0.""U_FinDatePrev"" > '19000101' AND T0.""U_FinDatePrev"" < CURRENT_TIMESTAMP " &
                "AND (COALESCE(T0.""U_Status"", '') = '' OR T0.""U_Status"" IN (SELECT ""Code"" FROM ""@IXVINOR_TACHESTATUS"" WHERE ""U_Retard"" = 'Y'))"
            Dim bStandard As Boolean = SboUserDataSources.Item("SousTache").ValueEx = "Y"
            If bStandard Then
                ' "Tâche mère" is the parent of the task definition when it has one, else the
                ' task's own code, so a top-level task heads its own group. Ordering on column 1
                ' and then U_Ordre keeps each group together for the grouping set below.
                ZeGridTache.DataTable.ExecuteQuery("SELECT COALESCE(NULLIF(T1.""U_TacheSup"", ''), T0.""U_Tache"") AS ""Tâche mère"", T0.""Code"", T0.""U_Tache"" AS ""CodeTache"", " &
                    "COALESCE(NULLIF(T0.""U_ShortDesc"", ''), T1.""U_Description"") AS ""Tache"", T0.""U_Service"" AS ""Service"", T0.""U_Responsable"" AS ""Responsable"", " &
                    "T0.""U_Description"" AS ""Description tache"", T0.""U_CardCode"" AS ""Partenaire"", T2.""CardName"" AS ""Nom Partenaire"", T0.""U_Contact"" AS ""Contact"", " &
                    "T0.""U_DebDate"" AS ""Date début"", T0.""U_FinDatePrev"" AS ""Date fin prévue"", T0.""U_FinDate"" AS ""Date fin"", T0.""U_Status"" AS ""Statut"", " &
                    "T0.""U_Commentaires"" AS ""Commentaires"", T0.""U_Ordre"" AS ""Ordre"", T0.""U_NbActivites"" AS ""Nombre activités"", T0.""U_Type"" AS ""Type"", " &
                    "T0.""U_Sujet"" AS ""Sujet"" FROM ""@IXVINOR_SUIVITACHE"" T0 LEFT JOIN ""@IXVINOR_TACHE"" T1 ON T1.""Code"" = T0.""U_Tache"" " &
                    "LEFT JOIN OCRD T2 ON T2.""CardCode"" = T0.""U_CardCode""" & sWhere & " ORDER BY 1, T0.""U_Ordre""")
            Else
                ' The inner join drops tasks whose definition row is missing or has a parent,
                ' leaving the top-level groups only.
                ZeGridTache.DataTable.ExecuteQuery("SELECT T0.""U_Tache"" AS ""Groupe de taches"", COALESCE(T0.""U_Description"", T1.""U_Description"") AS ""Description tache"", " &
                    "T0.""U_DebDate"" AS ""Date début"", T0.""U_FinDatePrev"" AS ""Date fin prévue"", T0.""U_FinDate"" AS ""Date fin"", T0.""U_Status"" AS ""Statut"", " &
                    "T0.""U_Ordre"" AS ""Ordre"" FROM ""@IXVINOR_SUIVITACHE"" T0 INNER JOIN ""@IXVINOR_TACHE"" T1 ON T1.""Code"" = T0.""U_Tache"" " &
                    "AND COALESCE(T1.""U_TacheSup"", '') = ''" & sWhere & " ORDER BY T0.""U_Ordre""")
            End If
            ' Level 1 collapses the rows under the first column ("Tâche mère"), and level 0 shows
            ' the group query as a flat list.
            ZeGridTache.CollapseLevel = If(bStandard, 1, 0)
            For Each oCol As GridColumn In ZeGridTache.Columns
                ' Columns absent from the group query, such as Type or Sujet, are never matched,
                ' so the same rules serve both layouts.
                oCol.Editable = Not {"Tâche mère", "Code", "CodeTache", "Nom Partenaire", "Nombre activités", "Groupe de taches"}.Contains(oCol.UniqueID)
                oCol.Visible = Not {"Code", "Type", "Sujet"}.Contains(oCol.UniqueID)
            Next
            ' The column type must be set to combo box before the column can be used as a
            ' ComboBoxColumn.
            ZeGridTache.Columns.Item("Statut").Type = BoGridColumnType.gct_ComboBox
            Dim oStatut As ComboBoxColumn = ZeGridTache.Columns.Item("Statut")
            oStatut.DisplayType = BoComboDisplayType.cdt_Description
            Dim rs As ADODB.Recordset = Qry("SELECT ""Code"", ""Name"" FROM ""@IXVINOR_TACHESTATUS"" ORDER BY ""Code""")
            ' A blank entry comes first, so a task with no status shows an empty cell and can be
            ' set back to empty.
            oStatut.ValidValues.Add("", "")
            While Not rs.EOF
                oStatut.ValidValues.Add(rs.Fields.Item(0).Value.ToString, rs.Fields.Item(1).Value.ToString)
                rs.MoveNext()
            End While
            ' Only the full query has a "Partenaire" column, so its choose-from-list is set in
            ' that layout only.
            If bStandard Then ZeGridTache.Columns.Item("Partenaire").ChooseFromListUID = "CFL_Sui"
            If sCodeTache <> "" AndAlso bStandard Then
                For iRow As Integer = 0 To ZeGridTache.Rows.Count - 1
                    ' Group header rows have no data row and give a negative index, so they are
                    ' skipped, and every task row with the code is selected.
                    Dim iData As Integer = ZeGridTache.GetDataTableRowIndex(iRow)
                    If iData >= 0 AndAlso ZeGridTache.DataTable.GetValue("CodeTache", iData).ToString = sCodeTache Then ZeGridTache.Rows.SelectedRows.Add(iRow)
                Next
            End If
        Catch ex As Exception
            LogError("frmDossier.LoadSuivi", ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' The case's activities (times), grouped on the columns chosen in cTmpG1..3 (Partenaire, Statut,
    ''' Salarié, Date début, in that order), then sorted on sortCol.
    ''' </summary>
    Public Sub LoadTemps(ByVal sortCol As String)
        Try
            ' Maps each grouping key from the cTmpG combos to its SQL column, and the empty
            ' "Sélectionner" key is not in it.
            Dim dCols As New Dictionary(Of String, String) From {
                {"Salarie", "CONCAT(T2.""firstName"", ' ', T2.""lastName"") AS ""Salarié"""},
                {"Date", "T0.""Recontact"" AS ""Date début"""},
                {"CardCode", "T0.""CardCode"" AS ""Partenaire"""},
                {"Statut", "CASE WHEN T0.""Closed"" = 'Y' THEN 'Clôturée' ELSE 'En cours' END AS ""Statut"""}}
            ' Keeps the keys chosen in the three combos in combo order, dropping empty or unknown
            ' values and repeats, e.g. "Statut", "Statut", "" gives ["Statut"].
            Dim lGroupes As List(Of String) = {"TmpG1", "TmpG2", "TmpG3"}.Select(Function(u) CStr(SboUserDataSources.Item(u).ValueEx)).Where(Function(g) dCols.ContainsKey(g)).Distinct.ToList
            Dim lSelect As List(Of String) = lGroupes.Select(Function(g) dCols(g)).ToList
            lSelect.AddRange({"T0.""ClgCode"" AS ""Activité""", "T2.""empID"" AS ""Code"""})
            ' The grouped columns come first, then the activity and employee code, then the
            ' ungrouped ones in dictionary order, so each column appears once.
            lSelect.AddRange(dCols.Keys.Except(lGroupes).Select(Function(k) dCols(k)))
            lSelect.AddRange({"T0.""U_IXVINOR_Taux"" AS ""Taux horaire""", "T0.""Details"" AS ""Objet"""})
            ' The groups are sorted by position and then the sort column by name, e.g. two groups
            ' and an empty sortCol give 1, 2, "Date début". Quotes are stripped so sortCol cannot
            ' close the identifier.
            Dim sOrdre As String = String.Join(", ", Enumerable.Range(1, lGroupes.Count).Select(Function(i) i.ToString).Concat({"""" & If(sortCol = "", "Date début", sortCol.Replace("""", "")) & """"}))
            ZeGridTemp.DataTable.ExecuteQuery("SELECT " & String.Join(", ", lSelect) & " FROM OCLG T0 LEFT JOIN OHEM T2 ON T2.""userId"" = T0.""AttendUser"" " &
                "WHERE T0.""U_IXVINOR_Dossier"" = " & LitDossier() & " ORDER BY " & sOrdre)
            ' The first lGroupes.Count columns are collapsed, and with no grouping the grid stays
            ' flat.
            ZeGridTemp.CollapseLevel = lGroupes.Count
            For Each oCol As GridColumn In ZeGridTemp.Columns
                ' Only the employee code is editable, through CFL_Emp.
                oCol.Editable = oCol.UniqueID = "Code"
            Next
            ZeGridTemp.Columns.Item("Code").ChooseFromListUID = "CFL_Emp"
            IXVINOR_SBOClass.SBOTools.SetRightJustifiedColumns(ZeGridTemp)
        Catch ex As Exception
            LogError("frmDossier.LoadTemps", ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' The case's documents from IXVINOR_SD1_ListeDocs (prepared for the case first): the chosen type, else
    ''' the checked families; open (line and document open) and/or closed ones; between tDebDoc and tFinDoc;
    ''' one line per document line with cDetailDoc, else per document; sorted on sortCol.
    ''' </summary>
    Public Sub LoadDocuments(ByVal sortCol As String)
        Try
            ' Without a case code the grid keeps its current rows.
            If SboUserDataSources.Item("CodeDos").ValueEx = "" Then Exit Sub
            ' Runs before the query, since IXVINOR_SD1_ListeDocs is read for this case right
            ' after.
            Exec_PrepareListDocDossier(SboUserDataSources.Item("CodeDos").ValueEx)
            ' Builds a CASE that turns ObjType into a label: -1, -2 and -3 are fixed, and each
            ' listed document type adds its name with quotes doubled.
            Dim sType As String = "CASE v.""ObjType"" WHEN '-1' THEN 'Stock' WHEN '-2' THEN 'Activité' WHEN '-3' THEN 'Frais'"
            For Each kv As KeyValuePair(Of String, String) In ListOfSalesDocType.Concat(ListOfPurchasesDocType).Concat(ListOfStockDocType)
                sType &= " WHEN '" & kv.Key & "' THEN '" & kv.Value.Replace("'", "''") & "'"
            Next
            sType &= " ELSE v.""ObjType"" END"
            Dim sWhere As String
            With SboUserDataSources
                If .Item("TypeDoc").ValueEx <> "" Then
                    ' A comma list becomes an SQL list, e.g. "20DC,21D" gives '20DC','21D'.
                    sWhere = "'" & .Item("TypeDoc").ValueEx.Replace("'", "''").Replace(",", "','") & "'"
                Else
                    ' The list starts with '' so the IN clause stays valid, and with no family
                    ' checked it holds only ''.
                    sWhere = "''" & If(.Item("DocVentes").ValueEx = "Y", "," & SQLFiltre_SalesDocs, "") & If(.Item("DocAchat").ValueEx = "Y", "," & SQLFiltre_PurDocs, "") &
                        If(.Item("DocStock").ValueEx = "Y", "," & SQLFiltre_StockDocs, "")
                End If
                ' Checks the first three characters as well as the whole type, so "203-F" passes
                ' when "203" is in ListObjAccess.
                sWhere = " WHERE v.""U_IXVINOR_Dossier"" = " & LitDossier() & " AND v.""ObjType"" IN (" & sWhere & ") AND (LEFT(v.""ObjType"", 3) IN (" & ListObjAccess &
                    ") OR v.""ObjType"" IN (" & ListObjAccess & "))"
                ' Open means both line and document are open. With both boxes checked no state
                ' filter is added, and with neither checked the two conditions exclude every row.
                Const OUVERT As String = "(v.""LineStatus"" = 'O' AND v.""DocStatus"" = 'O')"
                If .Item("DocOpen").ValueEx <> "Y" Then sWhere &= " AND NOT " & OUVERT
                If .Item("DocClosed").ValueEx <> "Y" Then sWhere &= " AND " & OUVERT
                ' Both date bounds are inclusive and are compared with the data source value as
                ' given.
                If .Item("DebDoc").ValueEx <> "" Then sWhere &= " AND v.""DocDate"" >= '" & .Item("DebDoc").ValueEx & "'"
                If .Item("FinDoc").ValueEx <> "" Then sWhere &= " AND v.""DocDate"" <= '" & .Item("FinDoc").ValueEx & "'"
                Dim sOrdre As String = " ORDER BY """ & If(sortCol = "", "Date", sortCol.Replace("""", "")) & """, ""N°"""
                ' The detail layout shows one row per line with its own line status, and the other
                ' layout sums LineTotal per document and takes the status from DocStatus alone.
                If .Item("DetailDoc").ValueEx = "Y" Then
                    ZeGridDoc.DataTable.ExecuteQuery("SELECT " & sType & " AS ""Type"", v.""DocNum"" AS ""N°"", v.""DocDate"" AS ""Date"", v.""CardCode"" AS ""Tiers"", " &
                        "v.""ItemCode"" AS ""Article"", i.""ItemName"" AS ""Désignation"", v.""Quantity"" AS ""Quantité"", v.""LineTotal"" AS ""Montant"", " &
                        "CASE WHEN " & OUVERT & " THEN 'Ouvert' ELSE 'Clôturé' END AS ""Statut"" FROM ""IXVINOR_SD1_ListeDocs"" v LEFT JOIN OITM i ON i.""ItemCode"" = v.""ItemCode""" &
                        sWhere & sOrdre)
                Else
                    ZeGridDoc.DataTable.ExecuteQuery("SELECT " & sType & " AS ""Type"", v.""DocNum"" AS ""N°"", v.""DocDate"" AS ""Date"", v.""CardCode"" AS ""Tiers"", " &
                        "SUM(v.""LineTotal"") AS ""Montant"", CASE WHEN v.""DocStatus"" = 'O' THEN 'Ouvert' ELSE 'Clôturé' END AS ""Statut"" FROM ""IXVINOR_SD1_ListeDocs"" v" &
                        sWhere & " GROUP BY v.""ObjType"", v.""DocEntry"", v.""DocNum"", v.""DocDate"", v.""CardCode"", v.""DocStatus""" & sOrdre)
                End If
            End With
            For Each oCol As GridColumn In ZeGridDoc.Columns
                oCol.Editable = False
            Next
            IXVINOR_SBOClass.SBOTools.SetRightJustifiedColumns(ZeGridDoc)
        Catch ex As Exception
            LogError("frmDossier.LoadDocuments", ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' The margins of the documents chosen for the case (@IXVINOR_MARGES_PARAMS), regrouped as cRegMethod
    ''' says, computed by the procedure IXVINOR_SDOne_Marge into SDONE_Marge; pDetailAct adds one line per
    ''' activity of the case (its rate times its hours). pInit only empties the tab.
    ''' </summary>
    Public Sub LoadMarges(ByVal pInit As Boolean, ByVal pDetailAct As Boolean)
        Try
            Dim sCode As String = SboUserDataSources.Item("CodeDos").ValueEx
            ' Defaults to 17 (sales order) before anything else, so even an emptied tab has a
            ' document type for the choose-from-list.
            If SboUserDataSources.Item("TyMargDoc").ValueEx = "" Then SboUserDataSources.Item("TyMargDoc").ValueEx = "17"
            ' Clearing DocMgEnt too keeps the document field in step with the emptied grid.
            If pInit OrElse sCode = "" Then
                ZeGridMarge.DataTable.Clear()
                SboUserDataSources.Item("DocMgEnt").ValueEx = ""
                Exit Sub
            End If
            ' U_DocType picks the table: 17 joins ORDR and 23 joins OQUT, and the DocNum comes
            ' from whichever matched.
            Dim rs As ADODB.Recordset = Qry("SELECT COALESCE(T1.""DocNum"", T2.""DocNum"") AS ""DocNum"", T0.""U_Type"" FROM ""@IXVINOR_MARGES_PARAMS"" T0 " &
                "LEFT JOIN ORDR T1 ON T0.""U_DocType"" = 17 AND T1.""DocEntry"" = T0.""U_DocEntry"" LEFT JOIN OQUT T2 ON T0.""U_DocType"" = 23 AND T2.""DocEntry"" = T0.""U_DocEntry"" " &
                "WHERE T0.""U_Dossier"" = ? ORDER BY 1", sCode)
            Dim lDocs As New List(Of String)
            While Not rs.EOF
                lDocs.Add(Texte(rs.Fields.Item(0).Value))
                ' The stored method is taken only when none is chosen, so a method picked in
                ' cRegMethod wins over U_Type.
                If SboUserDataSources.Item("RegMethod").ValueEx = "" Then SboUserDataSources.Item("RegMethod").ValueEx = Texte(rs.Fields.Item(1).Value)
                rs.MoveNext()
            End While
            ' The document numbers are shown comma-separated, e.g. "1001,1002".
            SboUserDataSources.Item("DocMgEnt").ValueEx = String.Join(",", lDocs)
            If SboUserDataSources.Item("RegMethod").ValueEx = "" Then SboUserDataSources.Item("RegMethod").ValueEx = "Aucun"
            ' Stored on every parameter row of the case before the margin procedure runs, so a
            ' later load with an empty RegMethod takes this method back from U_Type.
            Qry("UPDATE ""@IXVINOR_MARGES_PARAMS"" SET ""U_Type"" = ? WHERE ""U_Dossier"" = ?", SboUserDataSources.Item("RegMethod").ValueEx, sCode)
            Qry("EXEC ""IXVINOR_SDOne_Marge"" ?", sCode)
            ' Each activity line has Temps equal to rate times hours and the negative as Marge,
            ' e.g. rate 50 and 3 hours give 150 and -150, with missing values counting as 0. ORDER
            ' BY 1 sorts on Regroupement, so the activity lines are labelled "Activité <ClgCode>".
            ZeGridMarge.DataTable.ExecuteQuery("SELECT ""Regroupement"", ""Description"", ""Vente"", ""Achat"", ""Temps"", ""Marge"", ""Taux"" FROM ""SDONE_Marge"" WHERE ""Dossier"" = " &
                LitDossier() & If(pDetailAct, " UNION ALL SELECT CONCAT('Activité ', ""ClgCode""), ""Details"", 0, 0, COALESCE(""U_IXVINOR_Taux"", 0) * COALESCE(""U_IXVINOR_Effectif"", 0), " &
                "-COALESCE(""U_IXVINOR_Taux"", 0) * COALESCE(""U_IXVINOR_Effectif"", 0), 0 FROM OCLG WHERE ""U_IXVINOR_Dossier"" = " & LitDossier(), "") & " ORDER BY 1")
            For Each oCol As GridColumn In ZeGridMarge.Columns
                oCol.Editable = False
            Next
            IXVINOR_SBOClass.SBOTools.SetRightJustifiedColumns(ZeGridMarge)
        Catch ex As Exception
            LogError("frmDossier.LoadMarges", ex, "")
        End Try
    End Sub

End Class
