' Routes SAP Business One UI events to dossier form instances and handles their menu commands,
' grid clicks and choose-from-list picks. The shared handlers look the instance up in ColForms and
' forward to instance methods; forms not registered there are ignored. Menu commands switch modes,
' add or remove task and fee rows by pane level, navigate, reload margins or open extra tabs. The
' pick handlers write the chosen values into user data sources, grid DataTables or the
' @IXVINOR_MARGES_PARAMS table, then reload dependent data such as customer details, contacts or
' margins.
Imports SAPbobsCOM
Imports SAPbouiCOM
Imports IXVINOR_SBOClass
Imports IXVINOR_ClassLib.Objets
Partial Public Class frmDossier




    ''' <summary>
    ''' Dispatches an item event to the frmDossier registered under pFormUID; an unknown UID is
    ''' dropped without error.
    ''' </summary>
    Public Shared Sub Shared_ItemEvent(pFormUID As String, ByRef pevent As ItemEvent)
        If ColForms.ContainsKey(pFormUID) Then
            CType(ColForms(pFormUID), frmDossier).Form_ItemEvent(pevent)
        End If

    End Sub
    ''' <summary>
    ''' Before-event counterpart: pBubbleEvent is passed ByRef so the instance can cancel the
    ''' default SAP handling.
    ''' </summary>
    Public Shared Sub Shared_BeforeItemEvent(pFormUID As String, ByRef pevent As Object, ByRef pBubbleEvent As Boolean)
        If ColForms.ContainsKey(pFormUID) Then
            CType(ColForms(pFormUID), frmDossier).Form_BeforeItemEvent(pevent, pBubbleEvent)
        End If

    End Sub

    ''' <summary>
    ''' Menu events carry no form UID, so the lookup uses the UniqueID of the currently active form.
    ''' </summary>
    Public Shared Sub Shared_MenuEvent(ByRef pEvent As MenuEvent, ByRef pBubbleEvent As Boolean)
        If ColForms.ContainsKey(SBOTools.SboActiveForm.UniqueID) Then
            CType(ColForms(SBOTools.SboActiveForm.UniqueID), frmDossier).Form_MenuEvent(pEvent, pBubbleEvent)
        End If

    End Sub

    ''' <summary>
    ''' Permet de sélectionner directement la ligne complete dans une grille
    ''' </summary>
    ''' <param name="pevent"></param>
    ''' <remarks></remarks>
    Private Sub Zegrid_selected(pevent As Object)
        Try
            ' pevent is late-bound, so ItemUID, ColUID and Row are resolved at run time and a
            ' missing member raises an exception that is logged below.
            Dim LaGrille As Grid = CType(SboFormItems.Item(pevent.ItemUID).Specific, Grid)
            Dim LeNom As String = pevent.ItemUID
            ' Forcing ms_Auto on these two grids makes the branch below replace any selection with
            ' the single clicked row.
            If LeNom = "ZeGridSui" Or LeNom = "ZeGridTemp" Then LaGrille.SelectionMode = BoMatrixSelect.ms_Auto
            If pevent.ColUID <> "RowsHeader" Then
                ' Row -1 is a click on a column header; for ZeGridTemp and ZeGridDoc the clicked
                ' column UID is passed to the matching loader.
                If pevent.Row <> -1 Then
                    If LaGrille.SelectionMode = BoMatrixSelect.ms_Auto Then
                        LaGrille.Rows.SelectedRows.Clear()
                        LaGrille.Rows.SelectedRows.Add(pevent.Row)
                    End If
                Else
                    If LeNom = "ZeGridTemp" Then
                        LoadTemps(pevent.colUID)
                    End If
                    If LeNom = "ZeGridDoc" Then
                        LoadDocuments(pevent.colUID)
                    End If
                End If
            End If
            ' The else branch runs for every grid other than ZeGridPJ as well, so a click on
            ' another grid also disables bDeletePJ and hides bOpenPJ. Deletion stays disabled in
            ' view mode even with a selection.
            If LeNom = "ZeGridPJ" AndAlso LaGrille.Rows.SelectedRows.Count > 0 Then
                If SboForm.Mode <> BoFormMode.fm_VIEW_MODE Then SboFormItems.Item("bDeletePJ").Enabled = True
                SboFormItems.Item("bOpenPJ").Visible = True
            Else
                SboFormItems.Item("bDeletePJ").Enabled = False
                SboFormItems.Item("bOpenPJ").Visible = False
            End If
        Catch ex As Exception
            LogError("frmDossier.Zegrid_selected", ex, "")
        End Try
    End Sub

    Private Sub Form_MenuEvent(ByRef pEvent As MenuEvent, ByRef pBubbleEvent As Boolean)
        Try
            ' Exit Try jumps past End Try, so menus raised on other form types get no handling
            ' here and keep bubbling.
            If SBOTools.SboActiveForm.TypeEx <> "IXVINOR_Dossier" Then Exit Try
            Select Case pEvent.MenuUID
                Case "1282"
                    ' Setting pBubbleEvent to False stops SAP's default processing, leaving the
                    ' mode change to setNewMode and setFindMode.
                    setNewMode()
                    pBubbleEvent = False
                Case "1281"
                    setFindMode()
                    pBubbleEvent = False

                Case "1292"
                    ' Pane 2 is the task tab and pane 5 the fee tab; the new row is added to the
                    ' grid's DataTable and the event still bubbles.
                    Select Case SboForm.PaneLevel
                        Case 2
                            ZeGridTache.DataTable.Rows.Add()
                        Case 5 'ajouter une ligne
                            ZeGridFrais.DataTable.Rows.Add()
                    End Select
                Case "1293"
                    Select Case SBOTools.SboActiveForm.PaneLevel
                        Case 2 'Supprimer une ligne dans l'onglet tache
                            If ZeGridTache.Rows.SelectedRows.Count > 0 Then
                                RemoveTache()
                                SboForm.Mode = BoFormMode.fm_UPDATE_MODE
                            End If
                            ' Bubbling is cancelled even when no row is selected, so the default
                            ' row removal never runs on these panes.
                            pBubbleEvent = False
                        Case 5 'supprimer une ligne dans l'onglet frais
                            If ZeGridFrais.Rows.SelectedRows.Count > 0 Then
                                ' Only the first selected row in row order is removed, even when
                                ' several are selected; GetDataTableRowIndex maps the grid row to
                                ' its DataTable index. Update mode lets the change be saved.
                                ZeGridFrais.DataTable.Rows.Remove(ZeGridFrais.GetDataTableRowIndex(ZeGridFrais.Rows.SelectedRows.Item(0, BoOrderType.ot_RowOrder)))
                                SboForm.Mode = BoFormMode.fm_UPDATE_MODE
                            End If
                            pBubbleEvent = False
                    End Select
                Case "1291", "1289", "1288", "1290"
                    ' The four navigation menus are forwarded with their UID so Navigate can tell
                    ' them apart.
                    Navigate(pEvent.MenuUID)
            End Select

            ' Checked after the Select Case, so a prefixed custom menu is handled here whatever
            ' happened above.
            If pEvent.MenuUID.StartsWith("IXVINOR_DetAct") Then
                LoadMarges(False, True)
            End If

            If pEvent.MenuUID.StartsWith("IXVINOR_TB-") Then
                ' The menu UID is "IXVINOR_TB-", then the form UID without "IXVINOR_Dos", then "-"
                ' and the tab key. For form "IXVINOR_Dos3" and menu "IXVINOR_TB-3-X", only "X" is
                ' passed.
                frmMoreTab.OpenTab(pEvent.MenuUID.Replace("IXVINOR_TB-" & SBOTools.SboActiveForm.UniqueID.Replace("IXVINOR_Dos", "") & "-", ""), SboUserDataSources.Item("CodeDos").ValueEx, SboForm.Mode)
            End If
        Catch ex As Exception
            LogError("frmDossier.MenuEvent", ex, "")
        End Try
    End Sub

    Public Sub ChooseFromList_CodeCli(ByRef pevent As ItemEvent)
        Try
            ' A cancelled pick returns no selection and leaves the customer as it was.
            If Not pevent Is Nothing AndAlso Not CObj(pevent).SelectedObjects Is Nothing Then
                ' Both fields are cleared and then overwritten per selected row, so the last row
                ' wins: with three rows picked, the values from row index 2 remain. Column 0 holds
                ' the code and column 1 the name.
                SboUserDataSources.Item("CodeCli").ValueEx = ""
                SboUserDataSources.Item("NomCli").ValueEx = ""
                For i As Integer = 0 To CType(pevent, ChooseFromListEvent).SelectedObjects.Rows.Count - 1
                    SboUserDataSources.Item("CodeCli").ValueEx = CObj(pevent).SelectedObjects.GetValue(0, i)
                    SboUserDataSources.Item("NomCli").ValueEx = CObj(pevent).SelectedObjects.GetValue(1, i)
                Next

                ' Customer details and contacts are reloaded only after the new code has been
                ' stored.
                LoadInfosClients(SboUserDataSources.Item("CodeCli").ValueEx)
                LoadContacts()
            End If

        Catch ex As Exception
            LogError("frmDossier.ChooseFromList_Codecli", ex, "")
        End Try
    End Sub
    Public Sub ChooseFromList_ZeGrid(ByRef pevent As ItemEvent)
        Try
            Dim ZeGrid As Grid
            Dim Rs As SAPbobsCOM.Recordset
            Rs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ZeGrid = SboFormItems.Item(pevent.ItemUID).Specific
            If Not pevent Is Nothing AndAlso Not CObj(pevent).SelectedObjects Is Nothing Then
                ' Every selected row writes into the same grid row, so with several picks only the
                ' last one remains.
                For i As Integer = 0 To CType(pevent, ChooseFromListEvent).SelectedObjects.Rows.Count - 1
                    Select Case pevent.ItemUID
                        Case "ZeGridSui"
                            ' Grid row numbers are mapped to DataTable rows, here and for ZeGridTemp
                            ' below (grouped by cTmpG1..3).
                            ZeGrid.DataTable.SetValue(pevent.ColUID, ZeGrid.GetDataTableRowIndex(pevent.Row), CType(pevent, ChooseFromListEvent).SelectedObjects.GetValue(0, i))
                            ZeGrid.DataTable.SetValue("Nom Partenaire", ZeGrid.GetDataTableRowIndex(pevent.Row), CType(pevent, ChooseFromListEvent).SelectedObjects.GetValue("CardName", i))
                            ' Only OK mode is moved to update mode; add or find mode is left as it
                            ' is.
                            If SboForm.Mode = BoFormMode.fm_OK_MODE Then SboForm.Mode = BoFormMode.fm_UPDATE_MODE
                        Case "ZeGridTemp"
                            ' The Code column takes the employee ID, builds "firstName lastName"
                            ' and copies U_IXVINOR_Taux from OHEM into "Taux horaire"; any other
                            ' column just takes selected column 0.
                            If pevent.ColUID = "Code" Then
                                ZeGrid.DataTable.SetValue(pevent.ColUID, ZeGrid.GetDataTableRowIndex(pevent.Row), CType(pevent, ChooseFromListEvent).SelectedObjects.GetValue("empID", i))
                                ZeGrid.DataTable.SetValue("Salarié", ZeGrid.GetDataTableRowIndex(pevent.Row), CType(pevent, ChooseFromListEvent).SelectedObjects.GetValue("firstName", i).ToString() + " " + CType(pevent, ChooseFromListEvent).SelectedObjects.GetValue("lastName", i))
                                ' CInt forces the ID into numeric text; a non-numeric value throws
                                ' and is logged. If no OHEM row matches, the hourly rate is left
                                ' unchanged.
                                Rs.DoQuery("Select * from OHEM where ""empID""=" + CInt(CType(pevent, ChooseFromListEvent).SelectedObjects.GetValue("empID", i)).ToString())
                                If Not Rs.EoF Then
                                    ZeGrid.DataTable.SetValue("Taux horaire", ZeGrid.GetDataTableRowIndex(pevent.Row), Rs.Fields.Item("U_IXVINOR_Taux").Value)
                                End If
                            Else
                                ZeGrid.DataTable.SetValue(pevent.ColUID, ZeGrid.GetDataTableRowIndex(pevent.Row), CType(pevent, ChooseFromListEvent).SelectedObjects.GetValue(0, i))
                            End If

                    End Select
                Next

            End If

        Catch ex As Exception
            LogError("frmDossier.ChooseFromList_Zegrid", ex, "")
        End Try
    End Sub
    Public Sub ChooseFromList_Documents(ByRef pevent As ChooseFromListEvent)
        Try
            Dim Rs As SAPbobsCOM.Recordset
            Rs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            If Not pevent Is Nothing AndAlso Not pevent.SelectedObjects Is Nothing Then
                ' All existing parameter rows for the dossier are deleted first, so a new pick
                ' replaces the previous set. A cancelled pick skips this and keeps the old rows.
                Rs.DoQuery("delete from ""@IXVINOR_MARGES_PARAMS"" where ""U_Dossier""='" & StrClean(SboUserDataSources.Item("CodeDos").ValueEx, False) & "'")
                ' DocMgEnt becomes a comma-separated list of DocNums, e.g. picks numbered 100, 105
                ' and 107 give "100,105,107".
                SboUserDataSources.Item("DocMgEnt").ValueEx = ""
                For i As Integer = 0 To pevent.SelectedObjects.Rows.Count - 1
                    If i <> 0 Then
                        SboUserDataSources.Item("DocMgEnt").ValueEx &= ","
                    End If
                    ' Code and Name are the highest numeric Code plus one, or '0' on an empty
                    ' table: existing codes 0 to 4 give 5. Each insert is its own query, so the
                    ' next iteration sees the row just added. TyMargDoc supplies U_DocType and
                    ' RegMethod supplies U_Type.
                    Rs.DoQuery("Insert Into ""@IXVINOR_MARGES_PARAMS"" (""Code"",""Name"",""U_Dossier"", ""U_DocType"", ""U_DocEntry"", ""U_Type"") " &
                               " Select cast(coalesce(max(cast(""Code"" as integer)+1),'0') as varchar(8)),cast(coalesce(max(cast(""Code"" as integer)+1),'0') as varchar(10)), " &
                               " '" & StrClean(SboUserDataSources.Item("CodeDos").ValueEx, False) & "', " & CInt(SboUserDataSources.Item("TyMargDoc").ValueEx).ToString() & ", " & CInt(pevent.SelectedObjects.GetValue("DocEntry", i)).ToString() & ", '" & StrClean(SboUserDataSources.Item("RegMethod").ValueEx.ToString(), False) & "' From ""@IXVINOR_MARGES_PARAMS""")
                    SboUserDataSources.Item("DocMgEnt").ValueEx &= pevent.SelectedObjects.GetValue("DocNum", i).ToString()
                Next
            End If
            ' Margins are reloaded even after a cancelled pick, so the display follows whatever
            ' parameter rows are stored.
            LoadMarges(False, False)

        Catch ex As Exception
            LogError("frmDossier.ChooseFromList_Documents", ex, "")
        End Try
    End Sub
End Class
