Imports IXVINOR_SBOClass

Partial Public Class frmAssistantActivites

    ''' <summary>
    ''' Lists the dossiers in GR_1. With filtrer, only those of the responsible (UDS "Resp", an
    ''' empID) and of the client (UDS "Client", a CardCode) chosen in the combos.
    ''' </summary>
    Private Shared Sub LoadGR_1(ByVal pFormUID As String, ByVal filtrer As Boolean)
        Dim oForm As SAPbouiCOM.Form = SBOforms.Item(pFormUID)
        Dim oGrid1 As SAPbouiCOM.Grid = oForm.Items.Item("GR_1").Specific
        Dim req As String = "SELECT T0.""Code"" AS ""Dossier"", T0.""U_Libelle"" AS ""Libellé"", T0.""U_CardCode"" AS ""Client"", T1.""CardName"" AS ""Nom"" " & _
                            "FROM ""@IXVINOR_DOSSIER"" T0 LEFT JOIN OCRD T1 ON T1.""CardCode"" = T0.""U_CardCode"" WHERE 1 = 1"
        If filtrer Then
            Dim resp As String = oForm.DataSources.UserDataSources.Item("Resp").ValueEx
            Dim client As String = oForm.DataSources.UserDataSources.Item("Client").ValueEx
            If resp <> "" Then req &= " AND T0.""U_Responsable"" = " & CInt(resp).ToString
            If client <> "" Then req &= " AND T0.""U_CardCode"" = '" & IXVINOR_ClassLib.Objets.StrClean(client, False) & "'"
        End If
        oForm.Freeze(True)
        ' The selection of an earlier list would point at other rows.
        oGrid1.Rows.SelectedRows.Clear()
        oGrid1.DataTable.ExecuteQuery(req & " ORDER BY T0.""Code""")
        SBOTools.UI.Grid.EditableAllColumns(oGrid1, False)
        oGrid1.AutoResizeColumns()
        oForm.Freeze(False)
    End Sub

    ''' <summary>
    ''' Builds GR_3, the activities to create. sansTache gives one row per dossier (the rows selected
    ''' in GR_1, or the "codeDoss" codes of a "dossier" wizard); otherwise each GR_2 task gets as many
    ''' rows as its "Nombre d'activités".
    ''' </summary>
    Private Shared Sub LoadGR_3(ByVal pFormUID As String, ByVal sansTache As Boolean)
        Dim oForm As SAPbouiCOM.Form = SBOforms.Item(pFormUID)
        Dim oGrid3 As SAPbouiCOM.Grid = oForm.Items.Item("GR_3").Specific
        ' The query returns no row: it only gives the columns and their types. Each input option
        ' adds a column named by its Description, which CreationActiviteGR_3 reads back.
        Dim req As String = "SELECT CAST('' AS NVARCHAR(50)) AS ""Dossier"", CAST('' AS NVARCHAR(254)) AS ""Libelle"", CAST('' AS NVARCHAR(50)) AS ""Tâche liée"", " & _
            "CAST('' AS NVARCHAR(2)) AS ""Type de document"", CAST('' AS NVARCHAR(20)) AS ""Document lié"", CAST(0 AS INT) AS ""Ligne de document"", " & _
            "CAST('' AS NVARCHAR(11)) AS ""Traité par"", CAST(0 AS FLOAT) AS ""Taux horaire"", CAST('' AS NVARCHAR(254)) AS ""Remarques"", " & _
            "CAST('' AS NVARCHAR(15)) AS ""Partenaire"", CAST('' AS NVARCHAR(100)) AS ""Nom"", CAST('' AS NVARCHAR(50)) AS ""Contact"", " & _
            "CAST('' AS NVARCHAR(11)) AS ""Type"", CAST('' AS NVARCHAR(100)) AS ""Sujet"", CURRENT_TIMESTAMP AS ""Date de début"", CAST(0 AS INT) AS ""Heure de début"", " & _
            "CURRENT_TIMESTAMP AS ""Date de fin"", CAST(0 AS INT) AS ""Heure de fin"", CAST(0 AS FLOAT) AS ""Heures effectives"", CAST(0 AS FLOAT) AS ""Heures de déplacement"", " & _
            "CAST(0 AS FLOAT) AS ""Heures de pause"", CAST(0 AS FLOAT) AS ""Total"", CAST('' AS NVARCHAR(11)) AS ""Lieu"", CAST('' AS NVARCHAR(4000)) AS ""Contenus"", " & _
            "CAST('' AS NVARCHAR(1)) AS ""Facturable"", CAST(0 AS FLOAT) AS ""Facturation HT"""
        For Each asi As SD_One_Tools.clsOptSaisie In SD_One_Tools.clsOptSaisie.OptSaisies(True).Values
            req &= ", CAST('' AS NVARCHAR(254)) AS """ & asi.Description.Replace("""", "") & """"
        Next
        oForm.Freeze(True)
        oGrid3.DataTable.ExecuteQuery(req & " WHERE 1 = 2")
        ' An empty result still leaves one blank row, which is removed.
        oGrid3.DataTable.Rows.Clear()

        ' AjoutLigneGR_3 starts each new row on the first value of these four combos.
        Dim cbCol As SAPbouiCOM.ComboBoxColumn
        oGrid3.Columns.Item("Traité par").Type = SAPbouiCOM.BoGridColumnType.gct_ComboBox
        cbCol = oGrid3.Columns.Item("Traité par")
        cbCol.DisplayType = SAPbouiCOM.BoComboDisplayType.cdt_Description
        Dim users As Dictionary(Of String, clsPerson) = clsOHEM.UsersID()
        For Each userID As String In users.Keys
            cbCol.ValidValues.Add(userID, users(userID).FirstName & " " & users(userID).LastName)
        Next
        oGrid3.Columns.Item("Type").Type = SAPbouiCOM.BoGridColumnType.gct_ComboBox
        cbCol = oGrid3.Columns.Item("Type")
        cbCol.DisplayType = SAPbouiCOM.BoComboDisplayType.cdt_Description
        Dim types As Dictionary(Of String, String) = clsOCLT.ActivityTypes()
        For Each code As String In types.Keys
            cbCol.ValidValues.Add(code, types(code))
        Next
        oGrid3.Columns.Item("Lieu").Type = SAPbouiCOM.BoGridColumnType.gct_ComboBox
        cbCol = oGrid3.Columns.Item("Lieu")
        cbCol.DisplayType = SAPbouiCOM.BoComboDisplayType.cdt_Description
        Dim lieux As Dictionary(Of String, String) = clsOCLO.MeetingLocations()
        For Each code As String In lieux.Keys
            cbCol.ValidValues.Add(code, lieux(code))
        Next
        oGrid3.Columns.Item("Facturable").Type = SAPbouiCOM.BoGridColumnType.gct_ComboBox
        cbCol = oGrid3.Columns.Item("Facturable")
        cbCol.DisplayType = SAPbouiCOM.BoComboDisplayType.cdt_Description
        cbCol.ValidValues.Add("Y", "Oui")
        cbCol.ValidValues.Add("N", "Non")

        ' The partner comes from the OCRD list of the form; the linked document opens through
        ' beforeItemEvent, which reads the row's own document type.
        CType(oGrid3.Columns.Item("Partenaire"), SAPbouiCOM.EditTextColumn).ChooseFromListUID = "CFL_OCRD"
        CType(oGrid3.Columns.Item("Partenaire"), SAPbouiCOM.EditTextColumn).ChooseFromListAlias = "CardCode"
        CType(oGrid3.Columns.Item("Document lié"), SAPbouiCOM.EditTextColumn).LinkedObjectType = "17"
        oGrid3.Columns.Item("Libelle").Editable = False
        oGrid3.Columns.Item("Nom").Editable = False
        oGrid3.Columns.Item("Total").Editable = False

        If sansTache Then
            If oForm.DataSources.UserDataSources.Item("ptEntree").ValueEx = "dossier" Then
                For Each code As String In oForm.DataSources.UserDataSources.Item("codeDoss").ValueEx.Split(";"c)
                    AjoutActiviteGR_3(pFormUID, code, "")
                Next
            Else
                Dim oGrid1 As SAPbouiCOM.Grid = oForm.Items.Item("GR_1").Specific
                For i As Integer = 0 To oGrid1.Rows.SelectedRows.Count - 1
                    AjoutActiviteGR_3(pFormUID, oGrid1.DataTable.GetValue("Dossier", oGrid1.Rows.SelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_RowOrder)).ToString(), "")
                Next
            End If
        Else
            Dim oDT2 As SAPbouiCOM.DataTable = CType(oForm.Items.Item("GR_2").Specific, SAPbouiCOM.Grid).DataTable
            For i As Integer = 0 To oDT2.Rows.Count - 1
                For n As Integer = 1 To CInt(oDT2.GetValue("Nombre d'activités", i))
                    AjoutActiviteGR_3(pFormUID, oDT2.GetValue("Dossier", i).ToString(), oDT2.GetValue("Code Tâche", i).ToString())
                Next
            Next
        End If
        oGrid3.AutoResizeColumns()
        oForm.Freeze(False)
    End Sub

    ''' <summary>
    ''' Adds a GR_3 row for the dossier and task: dossier label and partner, the task's remarks and
    ''' contents, the rate of the handler, and today's schedule for the dates, hours and total.
    ''' </summary>
    Private Shared Sub AjoutActiviteGR_3(ByVal pFormUID As String, ByVal dossier As String, ByVal tache As String)
        AjoutLigneGR_3(pFormUID)
        Dim oDT3 As SAPbouiCOM.DataTable = CType(SBOforms.Item(pFormUID).Items.Item("GR_3").Specific, SAPbouiCOM.Grid).DataTable
        Dim r As Integer = oDT3.Rows.Count - 1
        oDT3.SetValue("Dossier", r, dossier)
        oDT3.SetValue("Tâche liée", r, tache)
        oDT3.SetValue("Date de début", r, Today)
        oDT3.SetValue("Date de fin", r, Today)
        ' Without a schedule for today, UpdateDuration's own defaults apply: 0900 to 1800.
        Try
            Dim oParamsH As New SD_One_Tools.clsParamHoraires(Today.DayOfWeek)
            oDT3.SetValue("Heure de début", r, oParamsH.HeureDebut)
            oDT3.SetValue("Heure de fin", r, oParamsH.HeureFin)
        Catch ex As Exception
            oDT3.SetValue("Heure de début", r, 900)
            oDT3.SetValue("Heure de fin", r, 1800)
        End Try
        MAJLibelleDossier(pFormUID, r)
        If tache <> "" Then MAJRemarquesContenu(pFormUID, r)
        MAJTauxHoraire(pFormUID, r)
        ' Fills the effective, travel and break hours from the times, then the total.
        UpdateDuration(pFormUID, r, True, False, False)
    End Sub

    ''' <summary>
    ''' Lists in GR_4, grouped by dossier, the open lines of non-stock items on the orders (17) and
    ''' reserve invoices (13) of the GR_3 dossiers. Returns True when there is none.
    ''' </summary>
    Private Shared Function LoadGR_4(ByVal pFormUID As String) As Boolean
        Dim oForm As SAPbouiCOM.Form = SBOforms.Item(pFormUID)
        Dim oDT3 As SAPbouiCOM.DataTable = CType(oForm.Items.Item("GR_3").Specific, SAPbouiCOM.Grid).DataTable
        Dim oGrid4 As SAPbouiCOM.Grid = oForm.Items.Item("GR_4").Specific
        Dim listDoss As String = "''"
        For i As Integer = 0 To oDT3.Rows.Count - 1
            listDoss &= ", '" & IXVINOR_ClassLib.Objets.StrClean(oDT3.GetValue("Dossier", i), False) & "'"
        Next
        Dim req As String = "SELECT T1.""U_IXVINOR_Dossier"" AS ""Dossier"", '{{Type}}' AS ""Type de document"", T0.""DocNum"" AS ""Document"", T1.""LineNum"" AS ""N° de la ligne"", " & _
                            "T1.""ItemCode"" AS ""Article"", T1.""Quantity"" AS ""Quantité"", T1.""Price"" AS ""Prix Unitaire"" " & _
                            "FROM O{{Table}} T0 INNER JOIN {{Table}}1 T1 ON T1.""DocEntry"" = T0.""DocEntry"" " & _
                            "INNER JOIN OITM T2 ON T2.""ItemCode"" = T1.""ItemCode"" AND T2.""InvntItem"" = 'N' " & _
                            "WHERE T1.""LineStatus"" <> 'C' AND T1.""U_IXVINOR_Dossier"" IN (" & listDoss & ")"
        oForm.Freeze(True)
        oGrid4.Rows.SelectedRows.Clear()
        oGrid4.DataTable.ExecuteQuery(req.Replace("{{Type}}", "17").Replace("{{Table}}", "RDR") & " UNION ALL " & _
                                      req.Replace("{{Type}}", "13").Replace("{{Table}}", "INV") & " AND T0.""isIns"" = 'Y' ORDER BY 1, 2, 3, 4")
        oGrid4.CollapseLevel = 1
        SBOTools.UI.Grid.EditableAllColumns(oGrid4, False)
        CType(oGrid4.Columns.Item("Document"), SAPbouiCOM.EditTextColumn).LinkedObjectType = "17"
        oGrid4.AutoResizeColumns()
        oForm.Freeze(False)
        Return oGrid4.DataTable.IsEmpty
    End Function

    ''' <summary>
    ''' For the document line selected in GR_4, lists in GR_6 the activities linked to it and in
    ''' GR_5 those of its dossier linked to no line: first the existing activities (OCLG), then the
    ''' GR_3 rows, whose "Index nouvelle activité" is their GR_3 row.
    ''' </summary>
    Private Shared Sub LoadGR_56(ByVal pFormUID As String)
        Dim oForm As SAPbouiCOM.Form = SBOforms.Item(pFormUID)
        Dim oGrid4 As SAPbouiCOM.Grid = oForm.Items.Item("GR_4").Specific
        If oGrid4.Rows.SelectedRows.Count = 0 Then Exit Sub
        Dim oDT3 As SAPbouiCOM.DataTable = CType(oForm.Items.Item("GR_3").Specific, SAPbouiCOM.Grid).DataTable
        Dim oGrid5 As SAPbouiCOM.Grid = oForm.Items.Item("GR_5").Specific
        Dim oGrid6 As SAPbouiCOM.Grid = oForm.Items.Item("GR_6").Specific
        Dim r4 As Integer = oGrid4.GetDataTableRowIndex(oGrid4.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder))
        Dim dossier As String = oGrid4.DataTable.GetValue("Dossier", r4).ToString()
        Dim typeDoc As String = oGrid4.DataTable.GetValue("Type de document", r4).ToString()
        Dim doc As String = oGrid4.DataTable.GetValue("Document", r4).ToString()
        Dim ligne As Integer = oGrid4.DataTable.GetValue("N° de la ligne", r4)

        Dim req As String = "SELECT CAST('' AS NVARCHAR(10)) AS ""Index nouvelle activité"", T0.""ClgCode"" AS ""Code activité"", T0.""Recontact"" AS ""Date"", " & _
                            "T0.""Details"" AS ""Remarques"", COALESCE(T0.""U_IXVINOR_FactuHT"", 0) AS ""Facturation HT"" " & _
                            "FROM OCLG T0 WHERE T0.""U_IXVINOR_Dossier"" = '" & IXVINOR_ClassLib.Objets.StrClean(dossier, False) & "' AND "
        oForm.Freeze(True)
        oGrid5.Rows.SelectedRows.Clear()
        oGrid6.Rows.SelectedRows.Clear()
        oGrid5.DataTable.ExecuteQuery(req & "COALESCE(T0.""U_IXVINOR_LinkedOrder"", '') = '' ORDER BY 2")
        oGrid6.DataTable.ExecuteQuery(req & "T0.""U_IXVINOR_LinkedObj"" = '" & typeDoc & "' AND T0.""U_IXVINOR_LinkedOrder"" = '" & IXVINOR_ClassLib.Objets.StrClean(doc, False) & "' AND T0.""U_IXVINOR_LinkOrdrL"" = " & ligne.ToString & " ORDER BY 2")
        ' An empty result still leaves one blank row, which is removed before the GR_3 rows.
        If oGrid5.DataTable.IsEmpty Then oGrid5.DataTable.Rows.Clear()
        If oGrid6.DataTable.IsEmpty Then oGrid6.DataTable.Rows.Clear()

        For i As Integer = 0 To oDT3.Rows.Count - 1
            If oDT3.GetValue("Dossier", i).ToString() = dossier Then
                Dim oDT As SAPbouiCOM.DataTable = Nothing
                If oDT3.GetValue("Document lié", i).ToString() = "" Then
                    oDT = oGrid5.DataTable
                ElseIf oDT3.GetValue("Type de document", i).ToString() = typeDoc And oDT3.GetValue("Document lié", i).ToString() = doc And CInt(oDT3.GetValue("Ligne de document", i)) = ligne Then
                    oDT = oGrid6.DataTable
                End If
                If oDT IsNot Nothing Then
                    oDT.Rows.Add()
                    oDT.SetValue("Index nouvelle activité", oDT.Rows.Count - 1, i.ToString())
                    oDT.SetValue("Date", oDT.Rows.Count - 1, oDT3.GetValue("Date de début", i))
                    oDT.SetValue("Remarques", oDT.Rows.Count - 1, oDT3.GetValue("Remarques", i))
                    oDT.SetValue("Facturation HT", oDT.Rows.Count - 1, oDT3.GetValue("Facturation HT", i))
                End If
            End If
        Next

        For Each oGrid As SAPbouiCOM.Grid In New SAPbouiCOM.Grid() {oGrid5, oGrid6}
            SBOTools.UI.Grid.EditableAllColumns(oGrid, False)
            oGrid.Columns.Item("Facturation HT").Editable = True
            oGrid.AutoResizeColumns()
        Next
        oForm.Freeze(False)
    End Sub

End Class
