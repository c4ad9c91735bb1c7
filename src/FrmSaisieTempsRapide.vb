' Runs a quick time-entry form whose grid rows become calendar activities. Load builds the form
' from an SRF layout under a new unique ID and fills the grid. The item and menu handlers keep
' each row's derived columns in step: edits flow from itemEvent into UpdateDuration, UpdateDossier
' and UpdateTauxHoraire, and each of these ends by calling RecalculTotal, so Total stays the rate
' times the counted hours. Day schedules come from clsParamHoraires for each weekday, with fixed
' values used when one cannot be built, and getValue splits a date-and-hour span into worked,
' travel and break hours. Validation then writes the rows one by one through the DI API.
Imports System.Xml
Imports IXVINOR_SBOClass
Imports IXVINOR_ClassLib
Imports SD_One_Tools
Imports SAPbobsCOM

Partial Public Class FrmSaisieTempsRapide
    ''' <summary>
    ''' Counter appended to "IXVINOR_Tmp" to give each opened form its own UID. It is shared by all
    ''' instances and only ever grows, so several quick-entry forms can be open at once without UID
    ''' clashes.
    ''' </summary>
    Private Shared IXVINOR_SaisieTemps As Integer = 0
    Public Shared Sub Load()
        Dim oDoc As New XmlDocument
        Dim oFormUniqueID As String
        Dim oForm As SAPbouiCOM.Form

        ' When SBOTools.IsB1HVersion reports true, the user gets a short error message in the
        ' status bar and no form is created.
        If SBOTools.IsB1HVersion Then
            SBOTools.SetStatusBarMessage("Cette fonctionalité n'est pas disponible sur cette version", SAPbouiCOM.BoMessageTime.bmt_Short, True)
            Exit Sub
        End If

        Try
            ' The counter is read before it is incremented, so the first form is IXVINOR_Tmp0, the
            ' next IXVINOR_Tmp1, and so on.
            oFormUniqueID = "IXVINOR_Tmp" & FrmSaisieTempsRapide.IXVINOR_SaisieTemps
            FrmSaisieTempsRapide.IXVINOR_SaisieTemps += 1
            oDoc = SBOTools.LoadAndCleanSRF(AppPath & "frmSaisieTemps.srf")

            ' The form uid in the SRF XML is overwritten before LoadBatchActions so the batch
            ' creates the form under the new ID. Without this, opening the form a second time
            ' would reuse the UID of a form that is already open.
            oDoc.SelectSingleNode("/Application/forms/action/form/@uid").Value = oFormUniqueID
            SBOapp.LoadBatchActions(oDoc.InnerXml)

            ' Menus 1292 and 1293 are the ones menuEvent handles as add-row and
            ' remove-selected-row for this form; 5890 is enabled as well.
            SBOforms.Item(oFormUniqueID).EnableMenu("1292", True)
            SBOforms.Item(oFormUniqueID).EnableMenu("1293", True)
            SBOforms.Item(oFormUniqueID).EnableMenu("5890", True)

            oForm = SBOforms.Item(oFormUniqueID)
            SBOforms.Item(oFormUniqueID).AutoManaged = True
            ' The form stays frozen while settings and grid data load, so cells are not redrawn
            ' one by one.
            oForm.Freeze(True)

            ' Restores the saved layout for this form; itemEvent saves it again with
            ' FormSaveSettings when the form closes.
            SBOTools.FormLoadSettings("SD-One", oFormUniqueID, True)

            ' LoadSelect fills the grid. Validation calls it again after a successful save to
            ' reload the rows.
            LoadSelect(oFormUniqueID)
            oForm.Freeze(False)
        Catch ex As Exception
            LogError("FrmSaisieTempsRapide.Load", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Runs before the UI handles the event. A left or right click on a grid row makes that row the
    ''' only selected one, which the remove menu and RemoveActivity read as SelectedRows.Item(0).
    ''' </summary>
    Public Shared Sub beforeItemEvent(ByVal pFormUID As String, ByRef pevent As Object, ByRef pBubbleEvent As Boolean)

        Try
            Select Case pevent.EventType
                Case SAPbouiCOM.BoEventTypes.et_CLICK, SAPbouiCOM.BoEventTypes.et_RIGHT_CLICK
                    ' Negative row values are ignored, so only clicks on real rows change the
                    ' selection.
                    If pevent.ItemUID = "ZeGrid" AndAlso pevent.row >= 0 Then
                        CType(SBOforms.Item(pFormUID).Items.Item("ZeGrid").Specific, SAPbouiCOM.Grid).Rows.SelectedRows.Clear()
                        CType(SBOforms.Item(pFormUID).Items.Item("ZeGrid").Specific, SAPbouiCOM.Grid).Rows.SelectedRows.Add(pevent.row)
                    End If
                ' Pressing bOk runs Validation, and pBubbleEvent = False cancels the UI's own
                ' handling of the button.
                Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                    If pevent.ItemUID = "bOk" Then
                        Validation(pFormUID)
                        pBubbleEvent = False
                    End If
            End Select
        Catch ex As Exception
            LogError("FrmSaisieTempsRapide.BeforeItemEvent", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Runs after the UI has handled the event, and mostly reacts to edits of grid cells.
    ''' </summary>
    Public Shared Sub itemEvent(ByVal pFormUID As String, ByVal pEvent As SAPbouiCOM.ItemEvent)
        Try
            Select Case pEvent.EventType
                Case SAPbouiCOM.BoEventTypes.et_GOT_FOCUS
                    If pEvent.ItemUID = "ZeGrid" Then
                        Try
                            ' Stores the cell value at the moment the grid takes focus, for
                            ' comparison at lost focus. Any read failure stores an empty string.
                            ValOnGetFocus = CType(CType(SBOforms.Item(pFormUID).Items.Item("ZeGrid").Specific, SAPbouiCOM.Grid).DataTable.GetValue(pEvent.ColUID, pEvent.Row), String)
                        Catch ex As Exception
                            ValOnGetFocus = ""
                        End Try
                    End If
                Case SAPbouiCOM.BoEventTypes.et_LOST_FOCUS
                    If pEvent.ItemUID = "ZeGrid" Then
                        Try
                            ValOnLostFocus = CType(CType(SBOforms.Item(pFormUID).Items.Item("ZeGrid").Specific, SAPbouiCOM.Grid).DataTable.GetValue(pEvent.ColUID, pEvent.Row), String)
                        Catch ex As Exception
                            ValOnLostFocus = ""
                        End Try

                        ' Recalculation and queries run only when the value changed between
                        ' got-focus and lost-focus, so tabbing through cells without typing
                        ' triggers nothing.
                        If ValOnGetFocus <> ValOnLostFocus Then
                            ' ColUID is upper-cased, so every case label is compared in upper
                            ' case; "Date Début".ToUpper() yields the accented upper-case ID. The
                            ' UpdateDuration flags are (Debut, fin, IsDate): date columns pass
                            ' IsDate True so the hours are reset from the schedule, while hour
                            ' columns pass False so only the durations are recomputed.
                            Select Case pEvent.ColUID.ToUpper()
                                Case "TAUX HORAIRE", "EFFECTIF (HR)", "TRAJET (HR)", "PAUSE (HR)"
                                    RecalculTotal(pFormUID, pEvent.Row)
                                Case "DOSSIER"
                                    ' A new file reloads its label, partner, name and contact, and
                                    ' then the total, because the file's type decides which hours
                                    ' count.
                                    UpdateDossier(pFormUID, pEvent.Row)
                                    RecalculTotal(pFormUID, pEvent.Row)
                                Case "Date Début".ToUpper()
                                    UpdateDuration(pFormUID, pEvent.Row, True, False, True)
                                Case "DATE FIN"
                                    UpdateDuration(pFormUID, pEvent.Row, False, True, True)
                                Case "HR début".ToUpper()
                                    UpdateDuration(pFormUID, pEvent.Row, True, False, False)
                                Case "HR FIN"
                                    UpdateDuration(pFormUID, pEvent.Row, False, True, False)
                            End Select
                        End If

                    End If
                Case SAPbouiCOM.BoEventTypes.et_COMBO_SELECT
                    ' Picking an employee reloads the hourly rate (and through it the total), and
                    ' picking a new Type clears Sujet.
                    If pEvent.ItemUID = "ZeGrid" And pEvent.ColUID.StartsWith("Salarie") Then
                        UpdateTauxHoraire(pFormUID, pEvent.Row)
                    End If
                    If pEvent.ItemUID = "ZeGrid" And pEvent.ColUID.StartsWith("Type") Then
                        CleanSujet(pFormUID, pEvent.Row)
                    End If
                Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                    ' Only the Partenaire column's choose-from-list is handled here.
                    If pEvent.ItemUID = "ZeGrid" And pEvent.ColUID = "Partenaire" Then
                        ChooseFromList_CodeCli(pFormUID, pEvent)
                    End If
                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    ' Saves the layout that Load restores with FormLoadSettings.
                    SBOTools.FormSaveSettings("SD-One", pFormUID, True)
            End Select
        Catch ex As Exception
            ' Unfreezes the form so that a handler which failed part-way through an update does
            ' not leave it frozen.
            SBOforms.Item(pFormUID).Freeze(False)
            LogError("FrmSaisieTempsRapide.itemEvent", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Fills a newly added row with defaults. Row arrives as a grid row and is converted to a
    ''' data-table row, while GridRow keeps the grid index for UpdateDossier and UpdateTauxHoraire,
    ''' which convert it themselves.
    ''' </summary>
    Private Shared Sub LoadDefault(ByVal pFormUID As String, ByVal Row As Integer)
        Dim oGrid As SAPbouiCOM.Grid
        Dim oRecord As Recordset
        Dim oContact As Contacts
        Dim oParams As clsParamHoraires

        oGrid = SBOforms.Item(pFormUID).Items.Item("ZeGrid").Specific
        Dim GridRow As Integer = Row
        Row = oGrid.GetDataTableRowIndex(Row)
        Try
            ' Defaults come from today's weekday schedule. If the clsParamHoraires constructor
            ' throws, fixed values are used: hours 900 to 1800 (HHMM integers, which Validation
            ' splits with \ 100 and Mod 100 into 9:00 and 18:00), 8 worked hours, no travel and a
            ' 1-hour break.
            oParams = New clsParamHoraires(Now.DayOfWeek)
            oGrid.DataTable.SetValue("Date début", Row, Now)
            oGrid.DataTable.SetValue("Date fin", Row, Now)
            oGrid.DataTable.SetValue("Hr début", Row, oParams.HeureDebut)
            oGrid.DataTable.SetValue("Hr fin", Row, oParams.HeureFin)
            oGrid.DataTable.SetValue("Effectif (Hr)", Row, oParams.Effectif)
            oGrid.DataTable.SetValue("Trajet (Hr)", Row, oParams.Trajet)
            oGrid.DataTable.SetValue("Pause (Hr)", Row, oParams.Pause)

        Catch ex As Exception
            oGrid.DataTable.SetValue("Date début", Row, Now)
            oGrid.DataTable.SetValue("Date fin", Row, Now)
            oGrid.DataTable.SetValue("Hr début", Row, 900)
            oGrid.DataTable.SetValue("Hr fin", Row, 1800)
            oGrid.DataTable.SetValue("Effectif (Hr)", Row, 8)
            oGrid.DataTable.SetValue("Trajet (Hr)", Row, 0)
            oGrid.DataTable.SetValue("Pause (Hr)", Row, 1)
        End Try

        oRecord = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
        oContact = SBOcomp.GetBusinessObject(BoObjectTypes.oContacts)

        ' For each optional field from OptSaisies(True) whose activity user field has valid
        ' values, the grid column named by the field's Description becomes a combo box, and the
        ' row gets that field's default value from CUFD for table OCLG.
        Dim oFields As Dictionary(Of String, clsOptSaisie) = clsOptSaisie.OptSaisies(True)
        For Each oField As clsOptSaisie In oFields.Values
            If oContact.UserFields.Fields.Item("U_" & oField.FieldID).ValidValues.Count > 0 Then
                oGrid.Columns.Item(oField.Description).Type = SAPbouiCOM.BoGridColumnType.gct_ComboBox
                ' COALESCE turns a missing default into an empty string, so the row receives ''
                ' rather than a null value.
                oRecord.DoQuery("SELECT COALESCE(""Dflt"", '') FROM CUFD WHERE ""TableId"" = 'OCLG' AND ""AliasID"" = '" & Objets.StrClean(oField.FieldID) & "'")
                If Not oRecord.EoF Then
                    oGrid.DataTable.SetValue(oField.Description, Row, oRecord.Fields.Item(0).Value.ToString())
                End If
            End If
        Next

        ' Type starts at "-1". For rows after the first it is then overwritten by the value in the
        ' row above.
        oGrid.DataTable.SetValue("Type", Row, "-1")

        ' Rows after the first copy the file, the employee (only when set) and the type from the
        ' row above. UpdateDossier and UpdateTauxHoraire, which take the grid row, then refresh
        ' label, partner, contact, rate and total from those values.
        If Row > 0 Then
            oGrid.DataTable.SetValue("Dossier", Row, oGrid.DataTable.GetValue("Dossier", Row - 1))

            If oGrid.DataTable.GetValue("Salarie", Row - 1) <> "" Then
                oGrid.DataTable.SetValue("Salarie", Row, oGrid.DataTable.GetValue("Salarie", Row - 1))
            End If
            oGrid.DataTable.SetValue("Type", Row, oGrid.DataTable.GetValue("Type", Row - 1))

            UpdateDossier(pFormUID, GridRow)
            UpdateTauxHoraire(pFormUID, GridRow)
        Else
            oGrid.DataTable.SetValue("Type", Row, "-1")
        End If
    End Sub

    ''' <summary>
    ''' Acts only when the active form's TypeEx is IXVINOR_TempsRapide, so the same menu IDs on
    ''' other forms are left alone. The form is frozen for the whole operation and unfrozen on every
    ''' exit path.
    ''' </summary>
    Public Shared Sub menuEvent(ByRef pEvent As SAPbouiCOM.MenuEvent, ByRef pBubbleEvent As Boolean)
        Try
            If SBOTools.SboActiveForm.TypeEx <> "IXVINOR_TempsRapide" Then
                Exit Sub
            End If

            SBOTools.SboActiveForm.Freeze(True)
            Dim oGrid As SAPbouiCOM.Grid = SBOforms.Item(SBOTools.SboActiveForm.UniqueID).Items.Item("ZeGrid").Specific

            Select Case pEvent.MenuUID
                Case "1292"
                    ' Menu 1292 appends one data-table row and fills its defaults. The last
                    ' data-table index is passed to LoadDefault, which converts it as a grid row.
                    oGrid.DataTable.Rows.Add(1)
                    LoadDefault(SBOTools.SboActiveForm.UniqueID, oGrid.DataTable.Rows.Count - 1)
                Case "1293"
                    ' Menu 1293 without a selection does nothing. The form is unfrozen here
                    ' because this early exit skips the unfreeze at the end.
                    If oGrid.Rows.SelectedRows.Count = 0 Then
                        SBOTools.SboActiveForm.Freeze(False)
                        Exit Sub
                    End If
                    Dim id As Integer = oGrid.GetDataTableRowIndex(oGrid.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder))
                    ' When the grid has a single row, a default row is added before the removal,
                    ' so the grid never becomes empty. For example, with one selected row the
                    ' count goes to 2, the selected row is removed, and one fresh row remains.
                    If oGrid.Rows.Count = 1 Then
                        oGrid.DataTable.Rows.Add(1)
                        LoadDefault(SBOTools.SboActiveForm.UniqueID, oGrid.DataTable.Rows.Count - 1)
                    End If
                    ' A row that is already saved has its activity marked through RemoveActivity
                    ' before the row disappears. This has to happen before SelectedRows.Clear,
                    ' because RemoveActivity reads the selection.
                    If oGrid.DataTable.GetValue("Activité", id).ToString().Length > 0 Then
                        RemoveActivity(SBOTools.SboActiveForm.UniqueID)
                    End If
                    oGrid.Rows.SelectedRows.Clear()
                    oGrid.DataTable.Rows.Remove(id)
                    ' Cancels the UI's default handling of the remove menu, since the row has
                    ' already been removed here.
                    pBubbleEvent = False
            End Select
            SBOTools.SboActiveForm.Freeze(False)
        Catch ex As Exception
            SBOTools.SboActiveForm.Freeze(False)
            LogError("FrmSaisieTempsRapide.MenuEvent", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Writes each row, in display order, to an activity: an update when Activité holds a key, an
    ''' add otherwise. It stops at the first failing row, selects that row and shows a message; rows
    ''' already processed stay saved. The event filter is replaced for the run and the saved filter
    ''' is restored on every exit path.
    ''' </summary>
    Private Shared Sub Validation(ByVal pFormUID As String)
        Dim oActivity As Contacts
        Dim oRecord As Recordset
        Dim RetCode As Integer
        Dim oGrid As SAPbouiCOM.Grid
        Dim FilterSave As SAPbouiCOM.EventFilters = SBOapp.GetFilter()
        Dim SendMessage As Boolean = False

        SBOapp.SetFilter(Nothing)
        Try
            oRecord = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
            oGrid = SBOforms.Item(pFormUID).Items.Item("ZeGrid").Specific
            oActivity = SBOcomp.GetBusinessObject(BoObjectTypes.oContacts)
            oGrid.Rows.SelectedRows.Clear()
            ' Single selection ensures that the failing row selected on error is the only
            ' highlighted row.
            oGrid.SelectionMode = SAPbouiCOM.BoMatrixSelect.ms_Single
            For i As Integer = 0 To oGrid.Rows.Count - 1
                Dim RowId As Integer = oGrid.GetDataTableRowIndex(i)

                If oGrid.DataTable.GetValue("Activité", RowId).ToString().Length > 0 Then
                    ' An existing key loads that activity. Otherwise a new Contacts object is
                    ' created, because oActivity may still hold the activity loaded for the
                    ' previous row.
                    oActivity.GetByKey(oGrid.DataTable.GetValue("Activité", RowId))
                Else
                    oActivity = SBOcomp.GetBusinessObject(BoObjectTypes.oContacts)
                    oActivity.Activity = BoActivities.cn_Meeting
                End If
                oActivity.Details = oGrid.DataTable.GetValue("Description", RowId)
                oActivity.Notes = oGrid.DataTable.GetValue("Remarques", RowId)
                ' With a partner, the contact person is looked up in OCPR by card code and contact
                ' name, with single quotes doubled. Without a partner, the activity is flagged as
                ' personal.
                If oGrid.DataTable.GetValue("Partenaire", RowId).ToString().Length > 0 Then
                    oActivity.CardCode = oGrid.DataTable.GetValue("Partenaire", RowId).ToString()
                    oRecord.DoQuery("Select * from OCPR where CardCode='" & Replace(oGrid.DataTable.GetValue("Partenaire", RowId).ToString(), "'", "''") & "' and Name='" & Replace(oGrid.DataTable.GetValue("Contact", RowId).ToString(), "'", "''") & "'")
                    If Not oRecord.EoF Then
                        oActivity.ContactPersonCode = CType(oRecord.Fields.Item("CntctCode").Value, Integer)
                    End If
                Else
                    oActivity.Personalflag = BoYesNoEnum.tYES
                End If
                ' Type must parse as an integer. Rows that were never changed still carry the
                ' default "-1".
                oActivity.ActivityType = CType(oGrid.DataTable.GetValue("Type", RowId).ToString(), Integer)

                ' Subject is set only when GetOCLSCodeWithName returns a nonzero code; otherwise
                ' the activity keeps its current subject.
                Dim SubjectId As Integer = GetOCLSCodeWithName(oGrid.DataTable.GetValue("Sujet", RowId).ToString)
                If SubjectId <> 0 Then
                    oActivity.Subject = SubjectId.ToString()
                End If

                oActivity.UserFields.Fields.Item("U_IXVINOR_Dossier").Value = oGrid.DataTable.GetValue("Dossier", RowId).ToString()

                Try
                    ' The street, city and country come from the partner's type-'S' address that
                    ' matches the cAdresDos combo. Any failure in this block is swallowed, and the
                    ' address fields stay as they were.
                    oRecord.DoQuery("Select * from CRD1 where Address='" & Replace(CType(SBOforms.Item(pFormUID).Items.Item("cAdresDos").Specific, SAPbouiCOM.ComboBox).Selected.Value, "'", "''") & "' and CardCode='" & Replace(oActivity.CardCode, "'", "''") & "' and AdresType='S'")
                    If Not oRecord.EoF Then
                        oActivity.Street = oRecord.Fields.Item("Street").Value.ToString()
                        oActivity.City = oRecord.Fields.Item("City").Value.ToString()
                        oActivity.Country = oRecord.Fields.Item("Country").Value.ToString()
                    End If
                Catch
                End Try
                ' The employee must be linked to a user in OHEM. If not, the row is selected, a
                ' message is shown and the run stops. The hourly rate is stored only in the
                ' success branch.
                oRecord.DoQuery("Select * from OHEM where empId='" & Replace(oGrid.DataTable.GetValue("Salarie", RowId).ToString(), "'", "''") & "'")
                If Not oRecord.EoF Then
                    oActivity.HandledBy = CType(oRecord.Fields.Item("UserId").Value, Integer)
                    oActivity.UserFields.Fields.Item("U_IXVINOR_Taux").Value = oGrid.DataTable.GetValue("Taux horaire", RowId)
                Else
                    oGrid.Rows.SelectedRows.Add(i)
                    SBOapp.MessageBox("Le salarié n'est pas lié à un utilisateur. Impossible de créer l'actitvité.")
                    SBOapp.SetFilter(FilterSave)
                    Exit Sub
                End If

                oActivity.UserFields.Fields.Item("U_IXVINOR_Trajet").Value = oGrid.DataTable.GetValue("Trajet (Hr)", RowId)
                oActivity.UserFields.Fields.Item("U_IXVINOR_Pause").Value = oGrid.DataTable.GetValue("Pause (Hr)", RowId)
                oActivity.UserFields.Fields.Item("U_IXVINOR_Effectif").Value = oGrid.DataTable.GetValue("Effectif (Hr)", RowId)

                oActivity.Recontact = CType(oGrid.DataTable.GetValue("Date début", RowId), Date)
                oActivity.EndDuedate = CType(oGrid.DataTable.GetValue("Date fin", RowId), Date)
                ' Hours are HHMM integers on a fixed 1900-01-01 date part. For example, 1430 gives
                ' 1430 \ 100 = 14 hours and 1430 Mod 100 = 30 minutes.
                oActivity.StartTime = New Date(1900, 1, 1, oGrid.DataTable.GetValue("Hr début", RowId) \ 100, oGrid.DataTable.GetValue("Hr début", RowId) Mod 100, 0)
                oActivity.EndTime = New Date(1900, 1, 1, oGrid.DataTable.GetValue("Hr fin", RowId) \ 100, oGrid.DataTable.GetValue("Hr fin", RowId) Mod 100, 0)

                ' Confirmation is asked at most once per run, and SendMessage records that it was
                ' accepted. An answer of 2 (the "Non" button) stops the run, and rows processed
                ' before it stay saved.
                If oGrid.DataTable.GetValue("Terminé", RowId) = "Y" Then
                    If Not SendMessage Then
                        If SBOapp.MessageBox("Attention, les activités cochées ""terminé"" ne pourront plus être modifiée. Confirmer?", , "Oui", "Non") = 2 Then
                            SBOapp.SetFilter(FilterSave)
                            Exit Sub
                        End If
                    End If
                    SendMessage = True
                    oActivity.Closed = BoYesNoEnum.tYES
                End If

                ' Each displayed optional field is copied from the grid column named by
                ' U_Description into the user field U_ plus U_FieldId. The query runs again for
                ' every row.
                oRecord.DoQuery("Select U_FieldId, U_Description from [@IXVINOR_OptSaisie] where U_IsDisplayed = 'Y'")
                While Not oRecord.EoF
                    oActivity.UserFields.Fields.Item("U_" & oRecord.Fields.Item(0).Value.ToString()).Value = oGrid.DataTable.GetValue(oRecord.Fields.Item(1).Value.ToString(), RowId)
                    oRecord.MoveNext()
                End While

                If oGrid.DataTable.GetValue("Activité", RowId).ToString().Length > 0 Then
                    RetCode = oActivity.Update()
                Else
                    ' After a successful add, the new key is written into Activité. If a later row
                    ' fails and the user presses OK again, this row is updated instead of added a
                    ' second time.
                    RetCode = oActivity.Add()
                    If RetCode = 0 Then
                        oGrid.DataTable.SetValue("Activité", RowId, SBOcomp.GetNewObjectKey())
                    End If
                End If

                If RetCode <> 0 Then
                    oGrid.Rows.SelectedRows.Add(i)
                    SBOapp.MessageBox("Impossible de créer l'activité : " & SBOcomp.GetLastErrorDescription)
                    SBOapp.SetFilter(FilterSave)
                    Exit Sub
                End If
            Next

            SBOTools.SetStatusBarMessage("Sauvegardes des temps effectué.")
            ' The grid is reloaded only after every row has been saved.
            LoadSelect(pFormUID)
        Catch ex As Exception
            LogError("frmDossier.CreateActivity", ex)
        End Try
        SBOapp.SetFilter(FilterSave)

    End Sub

    ''' <summary>
    ''' Copies the chosen partner's code (column 0 of SelectedObjects) and name into the event's
    ''' row, plus the partner's default contact from OCRD. Each selected object writes to the same
    ''' row, so with several selections the last one wins.
    ''' </summary>
    Public Shared Sub ChooseFromList_CodeCli(ByVal pformUID As String, ByRef pevent As SAPbouiCOM.ItemEvent)

        Try

            Dim oGrid As SAPbouiCOM.Grid = SBOforms.Item(pformUID).Items.Item("ZeGrid").Specific
            Dim oRecordset As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            If Not pevent Is Nothing Then
                If pevent.SelectedObjects IsNot Nothing Then


                    For i As Integer = 0 To CType(pevent, SAPbouiCOM.ChooseFromListEvent).SelectedObjects.Rows.Count - 1
                        oGrid.DataTable.SetValue("Partenaire", oGrid.GetDataTableRowIndex(pevent.Row), pevent.SelectedObjects.GetValue(0, i))
                        oGrid.DataTable.SetValue("Nom", oGrid.GetDataTableRowIndex(pevent.Row), pevent.SelectedObjects.GetValue("CardName", i))

                        oRecordset.DoQuery("Select cntctprsn from OCRD where cardCode='" & Replace(pevent.SelectedObjects.GetValue(0, i), "'", "''") & "'")
                        If Not oRecordset.EoF Then
                            oGrid.DataTable.SetValue("Contact", oGrid.GetDataTableRowIndex(pevent.Row), oRecordset.Fields.Item(0).Value.ToString())
                        End If

                    Next

                End If
            End If

        Catch ex As Exception
            LogError("FrmSaisieTempsRapide.ChooseFromList_Codecli", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Debut and fin say which side was edited, and IsDate says whether a date or an hour column
    ''' changed. The method repairs crossed hours, then crossed dates, walks the days to reset
    ''' schedule hours on date edits, and finally rewrites travel, break and worked hours through
    ''' getValue before recalculating the total.
    ''' </summary>
    Private Shared Sub UpdateDuration(ByVal pFormUID As String, ByVal Row As Integer, ByVal Debut As Boolean, ByVal fin As Boolean, ByVal IsDate As Boolean)
        Dim oGrid As SAPbouiCOM.Grid = SBOforms.Item(pFormUID).Items.Item("ZeGrid").Specific
        Dim DateStart As Date = oGrid.DataTable.GetValue("Date début", oGrid.GetDataTableRowIndex(Row))
        Dim DateEnd As Date = oGrid.DataTable.GetValue("Date fin", oGrid.GetDataTableRowIndex(Row))
        SBOforms.Item(pFormUID).Freeze(True)
        Dim pause As Double = 0
        Dim effectif As Double = 0
        Dim trajet As Double = 0

        ' On a single day whose start hour is after its end hour, an edited end hour pulls the
        ' start hour to it and an edited start hour pushes the end hour to it. For example, Hr
        ' début edited to 1400 with Hr fin 1200 sets Hr fin to 1400. Date edits skip this step.
        If DateStart = DateEnd And oGrid.DataTable.GetValue("Hr début", oGrid.GetDataTableRowIndex(Row)) > oGrid.DataTable.GetValue("Hr fin", oGrid.GetDataTableRowIndex(Row)) Then
            If (Not IsDate) And fin Then
                oGrid.DataTable.SetValue("Hr début", oGrid.GetDataTableRowIndex(Row), oGrid.DataTable.GetValue("Hr fin", oGrid.GetDataTableRowIndex(Row)))
            End If
            If (Not IsDate) And Debut Then
                oGrid.DataTable.SetValue("Hr fin", oGrid.GetDataTableRowIndex(Row), oGrid.DataTable.GetValue("Hr début", oGrid.GetDataTableRowIndex(Row)))
            End If
        End If

        ' When the dates cross, the date that was not edited follows the edited one, and that side
        ' is flagged so the loop below resets its hour too. For example, Date début set to the
        ' 12th with Date fin on the 10th moves Date fin to the 12th and sets fin.
        If DateStart > DateEnd Then
            If Debut Then
                DateEnd = DateStart
                fin = True
                oGrid.DataTable.SetValue("Date fin", oGrid.GetDataTableRowIndex(Row), oGrid.DataTable.GetValue("Date début", oGrid.GetDataTableRowIndex(Row)))
            Else
                Debut = True
                DateStart = DateEnd
                oGrid.DataTable.SetValue("Date début", oGrid.GetDataTableRowIndex(Row), oGrid.DataTable.GetValue("Date fin", oGrid.GetDataTableRowIndex(Row)))
            End If
        End If

        ' Walks each day from start to end inclusive. On date edits, the first day's schedule
        ' start goes into Hr début and the last day's schedule end into Hr fin.
        While DateStart <= DateEnd
            Dim params As clsParamHoraires
            Try
                params = New clsParamHoraires(DateStart.DayOfWeek)
            Catch ex As Exception
                effectif += 8
                pause += 1
                ' When a day's schedule cannot be built, the fixed hours 900 and 1800 are used in
                ' place of the schedule.
                If Debut And IsDate Then
                    oGrid.DataTable.SetValue("Hr début", oGrid.GetDataTableRowIndex(Row), 900)
                    Debut = False
                End If
                DateStart = DateStart.AddDays(1)
                If fin And IsDate And DateStart = DateEnd Then
                    oGrid.DataTable.SetValue("Hr fin", oGrid.GetDataTableRowIndex(Row), 1800)
                End If
                Continue While
            End Try

            effectif += params.Effectif
            pause += params.Pause
            trajet += params.Trajet

            If Debut And IsDate Then
                oGrid.DataTable.SetValue("Hr début", oGrid.GetDataTableRowIndex(Row), params.HeureDebut)
                Debut = False
            End If
            DateStart = DateStart.AddDays(1)
            If fin And IsDate And DateStart > DateEnd Then
                oGrid.DataTable.SetValue("Hr fin", oGrid.GetDataTableRowIndex(Row), params.HeureFin)
            End If
        End While

        ' getValue receives the dates and hours as they are after the corrections above, read back
        ' from the row.
        oGrid.DataTable.SetValue("Trajet (Hr)", oGrid.GetDataTableRowIndex(Row), getValue("Trajet",
                                                                                          oGrid.DataTable.GetValue("Date début", oGrid.GetDataTableRowIndex(Row)),
                                                                                          oGrid.DataTable.GetValue("Hr début", oGrid.GetDataTableRowIndex(Row)),
                                                                                          oGrid.DataTable.GetValue("Date fin", oGrid.GetDataTableRowIndex(Row)),
                                                                                          oGrid.DataTable.GetValue("Hr fin", oGrid.GetDataTableRowIndex(Row))))
        oGrid.DataTable.SetValue("Pause (Hr)", oGrid.GetDataTableRowIndex(Row), getValue("Pause",
                                                                                         oGrid.DataTable.GetValue("Date début", oGrid.GetDataTableRowIndex(Row)),
                                                                                         oGrid.DataTable.GetValue("Hr début", oGrid.GetDataTableRowIndex(Row)),
                                                                                         oGrid.DataTable.GetValue("Date fin", oGrid.GetDataTableRowIndex(Row)),
                                                                                         oGrid.DataTable.GetValue("Hr fin", oGrid.GetDataTableRowIndex(Row))))
        oGrid.DataTable.SetValue("Effectif (Hr)", oGrid.GetDataTableRowIndex(Row), getValue("Effectif",
                                                                                            oGrid.DataTable.GetValue("Date début", oGrid.GetDataTableRowIndex(Row)),
                                                                                            oGrid.DataTable.GetValue("Hr début", oGrid.GetDataTableRowIndex(Row)),
                                                                                            oGrid.DataTable.GetValue("Date fin", oGrid.GetDataTableRowIndex(Row)),
                                                                                            oGrid.DataTable.GetValue("Hr fin", oGrid.GetDataTableRowIndex(Row))))

        SBOforms.Item(pFormUID).Freeze(False)
        ' The form is unfrozen before RecalculTotal, which freezes and unfreezes the form itself.
        RecalculTotal(pFormUID, Row)
    End Sub

    Private Shared Sub UpdateDossier(ByVal pFormUID As String, ByVal Row As Integer)
        Dim oGrid As SAPbouiCOM.Grid
        Dim oRecord As Recordset
        Dim sDossierCode As String

        SBOforms.Item(pFormUID).Freeze(True)
        oGrid = SBOforms.Item(pFormUID).Items.Item("ZeGrid").Specific

        sDossierCode = CType(oGrid.DataTable.GetValue("Dossier", oGrid.GetDataTableRowIndex(Row)), String)

        oRecord = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
        oRecord.DoQuery("Select U_Libelle, U_CardCode, CardName,cntctprsn from ""@IXVINOR_DOSSIER"" inner join OCRD on U_CardCode=CardCode where Code='" & Replace(sDossierCode, "'", "''") & "'")
        If Not oRecord.EoF Then
            ' The fields are rewritten only when the stored label differs, so re-entering the same
            ' file keeps any partner or contact the user changed by hand.
            If oGrid.DataTable.GetValue("Libellé dossier", oGrid.GetDataTableRowIndex(Row)) <> oRecord.Fields.Item("U_Libelle").Value.ToString() Then
                oGrid.DataTable.SetValue("Libellé dossier", oGrid.GetDataTableRowIndex(Row), oRecord.Fields.Item("U_Libelle").Value.ToString())
                oGrid.DataTable.SetValue("Partenaire", oGrid.GetDataTableRowIndex(Row), oRecord.Fields.Item("U_CardCode").Value.ToString())
                oGrid.DataTable.SetValue("Nom", oGrid.GetDataTableRowIndex(Row), oRecord.Fields.Item("CardName").Value.ToString())
                oGrid.DataTable.SetValue("Contact", oGrid.GetDataTableRowIndex(Row), oRecord.Fields.Item("cntctprsn").Value.ToString())
            End If
        End If
        SBOforms.Item(pFormUID).Freeze(False)

    End Sub

    ''' <summary>
    ''' Reads the employee's U_IXVINOR_Taux from OHEM into Taux horaire. An empty employee or no
    ''' match leaves the rate as it is, and the total is recalculated either way.
    ''' </summary>
    Private Shared Sub UpdateTauxHoraire(ByVal pFormUID As String, ByVal Row As Integer)
        Dim oGrid As SAPbouiCOM.Grid
        Dim oRecord As Recordset

        SBOforms.Item(pFormUID).Freeze(True)

        oRecord = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
        oGrid = SBOforms.Item(pFormUID).Items.Item("ZeGrid").Specific

        If oGrid.DataTable.GetValue("Salarie", oGrid.GetDataTableRowIndex(Row)).ToString().Length > 0 Then
            oRecord.DoQuery("Select * from OHEM where EmpID='" & Replace(oGrid.DataTable.GetValue("Salarie", oGrid.GetDataTableRowIndex(Row)).ToString(), "'", "''") & "'")
            If Not oRecord.EoF Then
                oGrid.DataTable.SetValue("Taux horaire", oGrid.GetDataTableRowIndex(Row), oRecord.Fields.Item("U_IXVINOR_Taux").Value)
            End If
        End If

        SBOforms.Item(pFormUID).Freeze(False)
        RecalculTotal(pFormUID, Row)
    End Sub

    Private Shared Sub CleanSujet(ByVal pFormUID As String, ByVal Row As Integer)
        Dim oGrid As SAPbouiCOM.Grid = SBOforms.Item(pFormUID).Items.Item("ZeGrid").Specific
        oGrid.DataTable.SetValue("Sujet", oGrid.GetDataTableRowIndex(Row), "")
    End Sub

    Private Shared Sub RecalculTotal(ByVal pFormUID As String, ByVal Row As Integer)
        SBOforms.Item(pFormUID).Freeze(True)

        Dim oGrid As SAPbouiCOM.Grid = SBOforms.Item(pFormUID).Items.Item("ZeGrid").Specific
        Dim oRecord As Recordset = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
        oRecord.DoQuery("Select * from [@IXVINOR_PARAMTEMPS] where U_TypeDossier = (Select U_TypeDossier from ""@IXVINOR_DOSSIER"" where Code='" & Replace(oGrid.DataTable.GetValue("Dossier", oGrid.GetDataTableRowIndex(Row)), "'", "''") & "')")
        Dim TotalHr As Double

        If Not oRecord.EoF Then
            TotalHr = 0
            If oRecord.Fields.Item("U_Pause").Value = "Y" Then
                TotalHr += oGrid.DataTable.GetValue("Pause (Hr)", oGrid.GetDataTableRowIndex(Row))
            End If
            If oRecord.Fields.Item("U_Effectif").Value = "Y" Then
                TotalHr += oGrid.DataTable.GetValue("Effectif (Hr)", oGrid.GetDataTableRowIndex(Row))
            End If
            If oRecord.Fields.Item("U_Trajet").Value = "Y" Then
                TotalHr += oGrid.DataTable.GetValue("Trajet (Hr)", oGrid.GetDataTableRowIndex(Row))
            End If
        Else
            TotalHr = oGrid.DataTable.GetValue("Effectif (Hr)", oGrid.GetDataTableRowIndex(Row)) + oGrid.DataTable.GetValue("Trajet (Hr)", oGrid.GetDataTableRowIndex(Row))
        End If

        oGrid.DataTable.SetValue("Total", oGrid.GetDataTableRowIndex(Row), oGrid.DataTable.GetValue("Taux horaire", oGrid.GetDataTableRowIndex(Row)) * TotalHr)
        SBOforms.Item(pFormUID).Freeze(False)
    End Sub

    ''' <summary>
    ''' Marks the selected row's activity with "SUPPRIME" in U_IXVINOR_Dossier instead of removing
    ''' it. An update failure is thrown to the caller.
    ''' </summary>
    Private Shared Sub RemoveActivity(ByVal pformUID As String)
        Dim oGrid As SAPbouiCOM.Grid = SBOforms.Item(pformUID).Items.Item("ZeGrid").Specific
        Dim oActivity As Contacts = SBOcomp.GetBusinessObject(BoObjectTypes.oContacts)

        ' If no activity matches the key, nothing is marked and no error is raised.
        If oActivity.GetByKey(CInt(oGrid.DataTable.GetValue("Activité", oGrid.GetDataTableRowIndex(oGrid.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder))).ToString())) Then
            oActivity.UserFields.Fields.Item("U_IXVINOR_Dossier").Value = "SUPPRIME"
            If oActivity.Update() <> 0 Then
                Throw New Exception(SBOcomp.GetLastErrorDescription)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns the worked ("Effectif"), travel ("Trajet") or break ("Pause") hours between a start
    ''' and an end date, with HHMM start and end hours, based on each day's schedule. Any other type
    ''' returns 0.
    ''' </summary>
    Public Shared Function getValue(ByVal type As String, ByVal StartDate As Date, ByVal hrDeb As Integer, ByVal EndDate As Date, ByVal hrFin As Integer) As Double
        Dim oDate As Date
        Dim Effectif As Double = 0
        Dim Trajet As Double = 0
        Dim Pause As Double = 0

        oDate = StartDate

        While oDate <= EndDate
            ' A day whose schedule cannot be built counts no hours, as UpdateDuration lets it through.
            Dim params As clsParamHoraires
            Try
                params = New clsParamHoraires(oDate.DayOfWeek)
            Catch ex As Exception
                oDate = oDate.AddDays(1)
                Continue While
            End Try
            ' Handles a single day whose hours differ from the schedule. The span in hours is
            ' Temps. If it is at most half the scheduled worked hours, all of it counts as worked;
            ' otherwise the break and travel are taken out. For example, with a 900-1800 schedule,
            ' 8 worked and 1 break: an entry of 900-1200 gives 3 ≤ 4, so 3 worked; an entry of
            ' 900-1700 gives 8 > 4, so 8 − 1 − 0 = 7 worked.
            If StartDate = EndDate And ((params.HeureDebut <> hrDeb) Or (params.HeureFin <> hrFin)) Then

                Dim tmpdate As Date = oDate.AddHours(hrDeb \ 100)
                Dim oHeureDebut As Date = tmpdate.AddMinutes(hrDeb Mod 100)
                tmpdate = EndDate.AddHours(hrFin \ 100)
                Dim oHeureFin As Date = tmpdate.AddMinutes(hrFin Mod 100)

                Dim Temps As Double = DateDiff(DateInterval.Minute, oHeureDebut, oHeureFin) / 60

                If Temps <= params.Effectif / 2 Then
                    Effectif = Temps
                    Exit While
                Else
                    Pause += params.Pause

                    Trajet += params.Trajet
                    Effectif = Temps - Pause - Trajet
                    Exit While
                End If
            Else
                ' Première étape, Effectif normal
                Dim end_pause As Double = 0
                ' Each day adds its full schedule. The first day is then shortened by a late start
                ' and the last day by an early end.
                Effectif += params.Effectif
                Pause += params.Pause
                Trajet += params.Trajet

                If oDate = StartDate And (params.HeureDebut <> hrDeb) Then
                    Dim tmpdate As Date = oDate.AddHours(hrDeb \ 100)
                    Dim oHeureDebut As Date = tmpdate.AddMinutes(hrDeb Mod 100)

                    tmpdate = oDate.AddHours(params.HeureDebut \ 100)
                    Dim Param_heureDebut As Date = tmpdate.AddMinutes(params.HeureDebut Mod 100)

                    ' A late start of more than half the worked hours drops the break. For
                    ' example, with a 900-1800 schedule and 8 worked hours, starting at 1400 gives
                    ' 5 > 4, so the break is dropped and worked hours become 8 − 5 = 3.
                    If (DateDiff(DateInterval.Minute, Param_heureDebut, oHeureDebut) / 60 > (Effectif / 2)) Then
                        end_pause = params.Pause
                    End If

                    Effectif -= (DateDiff(DateInterval.Minute, Param_heureDebut, oHeureDebut) / 60)
                End If
                If oDate = EndDate And (params.HeureFin <> hrFin) Then
                    Dim tmpdate As Date = oDate.AddHours(hrFin \ 100)
                    Dim oHeureFin As Date = tmpdate.AddMinutes(hrFin Mod 100)

                    tmpdate = oDate.AddHours(params.HeureFin \ 100)
                    Dim Param_heureFin As Date = tmpdate.AddMinutes(params.HeureFin Mod 100)
                    ' Compared against the worked hours accumulated over all days so far, already
                    ' reduced by any late start. At most one break is dropped, because end_pause
                    ' is set only when it is still 0.
                    If (DateDiff(DateInterval.Minute, oHeureFin, Param_heureFin) / 60) > (Effectif / 2) And end_pause = 0 Then
                        end_pause = params.Pause
                    End If

                    Effectif -= (DateDiff(DateInterval.Minute, oHeureFin, Param_heureFin) / 60)
                End If
                ' Removes the dropped break, if any, at most once for this day.
                Pause -= end_pause
            End If
            oDate = oDate.AddDays(1)
        End While

        Select Case type
            Case "Effectif"
                Return Effectif
            Case "Trajet"
                Return Trajet
            Case "Pause"
                Return Pause
        End Select


        ' Reached only when type matches none of the three names.
        Return 0
    End Function

End Class
