' Form logic for a dossier: it searches and updates the task grid, reloads the time grid, creates
' a linked activity, and loads and saves the expense and attachment grids. Loader classes fill the
' grids using the dossier code in the CodeDos user data source. The code then adds combo values,
' hidden or read-only columns and the form's pane settings. Expenses are saved by deleting every
' expense of the dossier, reinserting the non-empty grid rows and reloading the grid from the
' database. Each method catches its own exceptions and passes them to LogError.
Imports System.ComponentModel
Imports SAPbobsCOM
Imports SAPbouiCOM
Imports IXVINOR_ClassLib.Objets
Imports IXVINOR_SBOClass.SBOTools
Imports SD_One_Tools

Partial Public Class frmDossier
#Region "Fields"

    'Formulaire
#End Region
#Region "Method"

#Region "Tasks"
    ''' <summary>
    ''' Searches in two passes with the asterisks stripped from the search text and case ignored, so
    ''' "*ab*" matches a code such as "XAB1". The first task whose code contains the text is
    ''' selected and the search stops. Only when no code matches is every task whose description
    ''' contains the text selected. An empty search text matches the first data row by code.
    ''' </summary>
    Private Sub SelectTache()
        Try
            Dim Rech As String = CType(SboFormItems.Item("tRechTache").Specific, SAPbouiCOM.EditText).Value
            Dim row As Integer

            ZeGridTache.SelectionMode = SAPbouiCOM.BoMatrixSelect.ms_Auto
            For row = 0 To ZeGridTache.Rows.Count - 1
                Dim RowReelle As Integer = ZeGridTache.GetDataTableRowIndex(row)
                ' Grid rows with no data-table row give a negative index and are skipped, so
                ' GetValue is never called with it.
                If RowReelle < 0 Then Continue For
                If ZeGridTache.DataTable.GetValue("CodeTache", RowReelle).ToString.ToUpper.Contains(Rech.Replace("*", "").ToUpper) Then
                    ' A matching leaf sits under a parent row that may be collapsed, so the parent
                    ' is expanded to make the selected row visible.
                    If ZeGridTache.Rows.IsLeaf(row) Then
                        'Position sur le parent du mot clé
                        ZeGridTache.Rows.Expand(ZeGridTache.Rows.GetParent(row))
                    End If
                    'Sélection du mot clé
                    ZeGridTache.Rows.SelectedRows.Add(row)
                    ' Leaving here keeps the description pass from running, so a code match always
                    ' wins over description matches.
                    Exit Sub
                End If
            Next
            'On efface l'ancienne sélection
            ZeGridTache.Rows.SelectedRows.Clear()
            ' Collapsing first means that after the description pass only the groups holding a
            ' match are left expanded.
            ZeGridTache.Rows.CollapseAll()
            'Sélection multiple, pour garder chaque description trouvée
            ZeGridTache.SelectionMode = SAPbouiCOM.BoMatrixSelect.ms_Auto
            For row = 0 To ZeGridTache.Rows.Count - 1
                Dim RowReelle As Integer = ZeGridTache.GetDataTableRowIndex(row)
                If RowReelle < 0 Then Continue For
                If ZeGridTache.DataTable.GetValue("Description tache", RowReelle).ToString.ToUpper.Contains(Rech.Replace("*", "").ToUpper) Then
                    If ZeGridTache.Rows.IsLeaf(row) Then
                        'Position sur le parent du mot clé
                        ZeGridTache.Rows.Expand(ZeGridTache.Rows.GetParent(row))
                    End If
                    'Sélection du mot clé
                    ZeGridTache.Rows.SelectedRows.Add(row)
                End If
            Next

        Catch ex As Exception
            LogError("frmDossier.SelectTache", ex, "")
        End Try
    End Sub
#End Region

    Private Sub UpdateDateFinTaches(ByVal pevent As SAPbouiCOM.ItemEvent)
        Try
            Dim RsTemp As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)

            RsTemp.DoQuery("Select ""U_UpdateDate"" from ""@IXVINOR_TACHESTATUS"" where ""Code""='" & StrClean(ZeGridTache.DataTable.GetValue("Statut", ZeGridTache.GetDataTableRowIndex(pevent.Row)).ToString, False) & "'")
            If Not RsTemp.EoF Then
                If RsTemp.Fields.Item(0).Value = "Y" Then
                    ZeGridTache.DataTable.SetValue("Date fin", ZeGridTache.GetDataTableRowIndex(pevent.Row), Now())
                End If
            End If
        Catch ex As Exception
            LogError("frmDossier.UpdateDateFinTaches", ex, "")
        End Try

    End Sub

    Private Sub RefreshTemps()
        Try
            'Select temp = -1
            Dim NumLigneTemp = -1

            If LastFormLoaded = FormUid Then Exit Sub

            'Récupère la sélection du grid des temps
            If ZeGridTemp.Rows.SelectedRows.Count > 0 Then
                ' Only the first selected row in row order is kept, as a position and not as the
                ' row's content.
                NumLigneTemp = ZeGridTemp.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder)
            End If


            ' The index is restored after the reload only if it still exists. For example, if row
            ' 7 was selected and 5 rows remain, Count - 1 = 4 < 7, so nothing is reselected.
            LoadTemps("Date début")

            'Reapplique la sélection
            If Not NumLigneTemp = -1 And ZeGridTemp.Rows.Count - 1 >= NumLigneTemp Then
                ZeGridTemp.Rows.SelectedRows.Add(NumLigneTemp)
            End If
        Catch ex As Exception
            LogError("frmDossier.RefreshTemps", ex, "")
        End Try

    End Sub

    ''' <summary>
    ''' Builds a meeting activity linked to the dossier through U_IXVINOR_Dossier. With isClient it
    ''' is tied to the CodeCli business partner; otherwise it is marked personal and has no card
    ''' code. The address, rate and working hours are looked up before Add.
    ''' </summary>
    Private Sub CreateActivity(Optional ByVal isClient As Boolean = True)
        Try
            Dim oRecordSet As SAPbobsCOM.Recordset = DirectCast(SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
            Dim dtNow As Date = Now()
            Dim oOACT As SAPbobsCOM.Contacts = DirectCast(SBOcomp.GetBusinessObject(BoObjectTypes.oContacts), SAPbobsCOM.Contacts)

            oOACT.Activity = SAPbobsCOM.BoActivities.cn_Meeting
            oOACT.Details = CType(SboFormItems.Item("tLibDos").Specific, SAPbouiCOM.EditText).Value.ToString & " : "
            If isClient Then
                oOACT.CardCode = SboUserDataSources.Item("CodeCli").ValueEx
            Else
                oOACT.Personalflag = SAPbobsCOM.BoYesNoEnum.tYES
            End If
            oOACT.UserFields.Fields.Item("U_IXVINOR_Dossier").Value = CType(SboFormItems.Item("tCodeDos").Specific, SAPbouiCOM.EditText).Value.ToString

            ' The ship-to address ('S') named in cAdresDos is copied when found. Any failure here,
            ' such as no combo selection, is ignored and the activity is still added without an
            ' address.
            Try
                oRecordSet.DoQuery("Select * from CRD1 where ""Address""='" & Replace(CType(SboFormItems.Item("cAdresDos").Specific, SAPbouiCOM.ComboBox).Selected.Value, "'", "''") & "' and ""CardCode""='" & Replace(oOACT.CardCode, "'", "''") & "' and ""AdresType""='S'")
                If Not oRecordSet.EoF Then
                    oOACT.Street = oRecordSet.Fields.Item("Street").Value.ToString
                    oOACT.City = oRecordSet.Fields.Item("City").Value.ToString
                    oOACT.Country = oRecordSet.Fields.Item("Country").Value.ToString
                End If
            Catch
            End Try
            ' The employee is found through OUSR by the company user's code. If no employee is
            ' linked, U_IXVINOR_Taux is left unset.
            oRecordSet.DoQuery("Select * from OHEM where ""userId""=(select ""USERID"" from OUSR where ""USER_CODE""='" & Replace(SBOcomp.UserName, "'", "''") & "')")
            If Not oRecordSet.EoF Then
                oOACT.UserFields.Fields.Item("U_IXVINOR_Taux").Value = oRecordSet.Fields.Item("U_IXVINOR_Taux").Value.ToString
            End If

            oOACT.StartTime = "09:00:00"

            'récupération de l'horaire de fin de l'activité dans la table des horaires par jour  
            Try
                ' The schedule is read for the weekday of dtNow, which is captured once at the
                ' start.
                Dim oHoraire = New clsParamHoraires(dtNow.DayOfWeek)
                Dim lEndTime = oHoraire.HeureFin
                ' HeureFin is an hhmm number: 1730 gives Int(1730/100) = 17 and 1730 Mod 100 = 30,
                ' so "17:30:00".
                oOACT.EndTime = CInt(Int(lEndTime / 100)).ToString & ":" & CInt(lEndTime Mod 100).ToString & ":00"

                oOACT.UserFields.Fields.Item("U_IXVINOR_Trajet").Value = oHoraire.Trajet
                oOACT.UserFields.Fields.Item("U_IXVINOR_Pause").Value = oHoraire.Pause
                oOACT.UserFields.Fields.Item("U_IXVINOR_Effectif").Value = oHoraire.Effectif

            Catch ex As Exception
                ' If the schedule cannot be read, fixed values are used: end at 18:00, travel 0,
                ' pause 1, effective 8.
                oOACT.EndTime = "18:00:00"
                oOACT.UserFields.Fields.Item("U_IXVINOR_Trajet").Value = 0
                oOACT.UserFields.Fields.Item("U_IXVINOR_Pause").Value = 1
                oOACT.UserFields.Fields.Item("U_IXVINOR_Effectif").Value = 8
            End Try

            ' Add returns 0 on success. On success, menu 2563 is activated, and when the active
            ' form has TypeEx 651 it is put in find mode with the new key in item 5 and item 1 is
            ' clicked to show the new record. A non-zero result is neither logged nor shown.
            If oOACT.Add() = 0 Then
                SBOapp.ActivateMenuItem("2563")

                If SboActiveForm.TypeEx = "651" Then
                    SboActiveForm.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE
                    CType(SboActiveForm.Items.Item("5").Specific, SAPbouiCOM.EditText).Value = SBOcomp.GetNewObjectKey
                    SboActiveForm.Items.Item("1").Click()
                End If
            End If

        Catch ex As Exception
            LogError("frmDossier.CreateActivity", ex, "")
        End Try
    End Sub

#Region "Frais"

    '''<summary>Permet de charger le grid des frais par rapport à un dossier</summary>
    Public Sub LoadFrais()
        Try
            Dim rs As SAPbobsCOM.Recordset = CType(SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)

            ' On pane 5, when the form settings do not point at an enabled ZeGridFrai, the form
            ' switches to pane 10 and is frozen while the grid is rebuilt. The block at the end
            ' enables the settings, unfreezes the form and returns it to pane 5.
            If SboForm.PaneLevel = 5 Then
                If SboForm.Settings.MatrixUID <> "ZeGridFrai" OrElse SboForm.Settings.Enabled = False Then SboForm.PaneLevel = 10
                SboForm.Freeze(True)
            End If

            clsFrais.ToGridSAP(ZeGridFrais, SboUserDataSources.Item("CodeDos").ValueEx)

            Me.ZeGridFrais.Columns.Item("Type").Type = BoGridColumnType.gct_ComboBox
            CType(Me.ZeGridFrais.Columns.Item("Type"), SAPbouiCOM.ComboBoxColumn).DisplayType = SAPbouiCOM.BoComboDisplayType.cdt_Value
            rs.DoQuery("Select * from ""@IXVINOR_FRAISTYPE""")
            Do While Not rs.EoF
                ' Each row of @IXVINOR_FRAISTYPE becomes a combo entry. Because the display type
                ' is cdt_Value, the cell shows the code rather than U_Description.
                CType(Me.ZeGridFrais.Columns.Item("Type"), SAPbouiCOM.ComboBoxColumn).ValidValues.Add(rs.Fields.Item("Code").Value.ToString, rs.Fields.Item("U_Description").Value.ToString)
                rs.MoveNext()
            Loop

            IXVINOR_SBOClass.SBOTools.SetRightJustifiedColumns(ZeGridFrais)

            ZeGridFrais.AutoResizeColumns()

            'Set Pane Value
            If SboForm.PaneLevel = 5 OrElse SboForm.PaneLevel = 10 Then
                SboForm.Settings.MatrixUID = "ZeGridFrai"
                SboForm.Settings.Enabled = True
                SboForm.Freeze(False)
                SboForm.PaneLevel = 5
            End If

            For Each col As SAPbouiCOM.GridColumn In Me.ZeGridFrais.Columns
                ' Edits in any column move the form into update mode, which gives SaveFrais a
                ' change to store.
                col.AffectsFormMode = True
            Next


        Catch ex As Exception
            LogError("frmDossier.LoadFrais", ex, "")
        End Try
    End Sub

    Public Sub LoadFraisPrice(ByVal pevent As SAPbouiCOM.ItemEvent)
        Try
            Dim CodeFrais As String
            Dim rs As SAPbobsCOM.Recordset = CType(SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
            Dim col As SAPbouiCOM.ComboBoxColumn = CType(Me.ZeGridFrais.Columns.Item("Type"), SAPbouiCOM.ComboBoxColumn)

            ' If no type is selected in the row, the price is left as it is. A selected type with
            ' no row in @IXVINOR_FRAISTYPE also leaves it unchanged.
            If Not col.GetSelectedValue(pevent.Row) Is Nothing Then
                CodeFrais = col.GetSelectedValue(pevent.Row).Value
                rs.DoQuery("Select * from ""@IXVINOR_FRAISTYPE"" where ""Code""='" & Replace(CodeFrais, "'", "''") & "'")
                If Not rs.EoF Then
                    ZeGridFrais.DataTable.SetValue("Prix", ZeGridFrais.GetDataTableRowIndex(pevent.Row), rs.Fields.Item("U_PrixBase").Value)
                End If
            End If


        Catch ex As Exception
            LogError("frmDossier.LoadFraisPrice", ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Stores the grid by deleting every expense of the dossier named in tCodeDos and inserting one
    ''' record per grid row. Rows with an empty Descriptif are therefore dropped. If an insert
    ''' throws, the remaining rows are not inserted and LoadFrais is not called.
    ''' </summary>
    Private Sub SaveFrais()
        Try
            Dim CodeDossier As String = CType(SboFormItems.Item("tCodeDos").Specific, SAPbouiCOM.EditText).Value.ToString
            Dim oFrais As SD_One_Tools.clsFrais

            clsFrais.DeleteForDossier(CodeDossier)

            'Pour chaque ligne de frais crée un enregistrement
            For r = 0 To ZeGridFrais.Rows.Count - 1
                If ZeGridFrais.DataTable.GetValue("Descriptif", ZeGridFrais.GetDataTableRowIndex(r)).ToString <> "" Then 'Permet de savoir que la ligne est le pas vide
                    oFrais = New clsFrais
                    oFrais.Dossier = CodeDossier
                    ' A date not later than 1 Jan 1900 is replaced by the current date and time.
                    If ZeGridFrais.DataTable.GetValue("Date", ZeGridFrais.GetDataTableRowIndex(r)) > #1/1/1900# Then
                        oFrais.DateFrais = CType(ZeGridFrais.DataTable.GetValue("Date", ZeGridFrais.GetDataTableRowIndex(r)), Date)
                    Else : oFrais.DateFrais = Now()
                    End If
                    oFrais.Type = ZeGridFrais.DataTable.GetValue("Type", ZeGridFrais.GetDataTableRowIndex(r)).ToString
                    oFrais.Descriptif = ZeGridFrais.DataTable.GetValue("Descriptif", ZeGridFrais.GetDataTableRowIndex(r)).ToString
                    ' The price cell must convert with CDbl; if it does not, the exception ends
                    ' the loop.
                    oFrais.Prix = CDbl(ZeGridFrais.DataTable.GetValue("Prix", ZeGridFrais.GetDataTableRowIndex(r)))
                    oFrais.InsertInDB()
                End If
            Next r

            'On recharge le grid des frais
            LoadFrais()


        Catch ex As Exception
            LogError("frmDossier.SaveFrais", ex, "")
        End Try
    End Sub
#End Region

#Region "PJ"

    ''' <summary>
    ''' Permet de charger le grid des PJ par rapport à un dossier
    ''' </summary>
    Public Sub LoadPJ()
        Try
            Dim oPJGrid As SAPbouiCOM.Grid = CType(SboFormItems.Item("ZeGridPJ").Specific, SAPbouiCOM.Grid)

            ' The grid is filled for the dossier in CodeDos. The identifying columns are then
            ' hidden, and the file name, extension and path are made read-only so only the other
            ' columns can be edited.
            clsDossierPJ.ToGridSAP(oPJGrid, SboUserDataSources.Item("CodeDos").ValueEx)

            'Manip pour les alignements bidouillés sous SAP
            oPJGrid.Columns.Item("Code").Visible = False
            oPJGrid.Columns.Item("Name").Visible = False
            oPJGrid.Columns.Item("U_Dossier").Visible = False

            'Interdiction de changer les paramètres du fichier
            oPJGrid.Columns.Item("Nom Fichier").Editable = False
            oPJGrid.Columns.Item("Extension").Editable = False
            oPJGrid.Columns.Item("Chemin").Editable = False


            oPJGrid.AutoResizeColumns()
            'Set Pane Value
            If SboForm.PaneLevel = 6 Then
                ' Only on pane 6 do the form settings target this grid; on other panes they keep
                ' their previous grid.
                SboForm.Settings.MatrixUID = "ZeGridPJ"
                SboForm.Settings.Enabled = True
            End If


        Catch ex As Exception
            LogError("frmDossier.Load_PJ", ex, "")
        End Try
    End Sub
#End Region

#End Region
End Class
