' Maintains a two-level list of tasks: top-level tasks have an empty U_TacheSup, and sub-tasks
' hold their parent's code there. Load creates a separately named form from the SRF template,
' fills the grid through LoadSelect, and then fills the detail fields through LoadDetails.
' itemEvent routes the form's button, combo, double-click and choose-from-list events to the other
' methods. The "Filtre" data source controls which rows LoadSelect shows. LoadDetails either
' copies the selected grid row into the user data sources or resets them for a new task. The
' counter below is shared by every instance, so each Load gets its own form UID.
Imports SAPbobsCOM
Imports SAPbouiCOM
Imports System.Xml
Imports IXVINOR_SBOClass

Partial Public Class FrmTaches
    ''' <summary>
    ''' Shared by all instances and only ever incremented, so while several task forms are open each
    ''' one has a different UID suffix.
    ''' </summary>
    Private Shared IXVINOR_Taches As Integer = 0

    ''' <summary>
    ''' The order of steps matters here. The template's form uid is replaced before
    ''' LoadBatchActions, because otherwise every instance would be created with the same UID.
    ''' LoadSelect runs before LoadDetails because LoadDetails reads the grid's columns and
    ''' selection. The form stays frozen while it is being filled.
    ''' </summary>
    Public Shared Sub Load()
        Dim xmlDoc As New Xml.XmlDocument
        Try
            Dim FormUID As String
            Dim oform As SAPbouiCOM.Form

            ' The UID is built before the increment, so the first form is "IXVINOR_Tac0", the next
            ' "IXVINOR_Tac1".
            FormUID = "IXVINOR_Tac" + IXVINOR_Taches.ToString
            IXVINOR_Taches = IXVINOR_Taches + 1

            ' The template is edited as XML before the form exists, so the uid and the data source
            ' sizes below take effect when LoadBatchActions creates the form.
            xmlDoc = SBOTools.LoadAndCleanSRF(AppPath & "frmTaches.srf")

            xmlDoc.SelectSingleNode("/Application/forms/action/form/@uid").Value = FormUID

            ' IdTache and TacheSup hold task codes, so they are given the task code size.
            ' Partenaire is filled from the partner chooser, so it is given the card code size.
            ' Every other user data source keeps the size set in the template.
            For Each oChild As XmlNode In xmlDoc.SelectSingleNode("/Application/forms/action/form/datasources/userdatasources/action").ChildNodes
                Select Case oChild.Attributes("uid").Value
                    Case "IdTache", "TacheSup"
                        oChild.Attributes("size").Value = SizeOfCodeTU
                    Case "Partenaire"
                        oChild.Attributes("size").Value = SizeOfCardCode
                End Select
            Next

            SBOapp.LoadBatchActions(xmlDoc.InnerXml)
            oform = SBOforms.Item(FormUID)
            oform.Freeze(True)

            Dim oNewConditions As SAPbouiCOM.Conditions
            Dim oNewCondition As SAPbouiCOM.Condition

            ' Restricts the CFLPart chooser to business partners whose CardType is "S".
            ' ChooseFromList_CodeCli later copies the chosen code into Partenaire.
            oNewConditions = SBOapp.CreateObject(SAPbouiCOM.BoCreatableObjectType.cot_Conditions)
            oNewCondition = oNewConditions.Add()
            oNewCondition.Alias = "CardType"
            oNewCondition.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL
            oNewCondition.CondVal = "S"

            oform.ChooseFromLists.Item("CFLPart").SetConditions(oNewConditions)

            ' Ordering by "Tache Supérieure" puts each parent next to its sub-tasks, and
            ' LoadSelect adds "Ordre" as the second sort key.
            LoadSelect(FormUID, "Tache Supérieure")

            LoadDetails(FormUID)

            With oform.Settings
                ' Form settings are bound to the grid ZeGrid so that the user's column settings
                ' apply to it.
                .MatrixUID = "ZeGrid"
                .Enabled = True
            End With

            ' The form opens with no grid row selected, so New and Delete start out disabled.
            oform.Items.Item("bNew").Enabled = False
            oform.Items.Item("bDelete").Enabled = False

            SBOTools.FormLoadSettings("SD-One", FormUID, True, False, "")

            LoadComboBox(oform.UniqueID)

            oform.Freeze(False)
        Catch ex As Exception
            LogError("frmTaches.Load", ex, "")
        End Try

    End Sub

    ''' <summary>
    ''' Partenaire is cleared first, so a cancelled or empty choice leaves the field blank. The loop
    ''' writes column 0 of each selected row into the same data source, so with several rows the
    ''' last one wins: choosing A then B leaves B. Late binding through Object is used to reach
    ''' SelectedObjects.
    ''' </summary>
    Public Shared Sub ChooseFromList_CodeCli(ByVal pformUID As String, ByRef pevent As SAPbouiCOM.ItemEvent)
        Dim i As Integer
        Dim oUserDataSource As SAPbouiCOM.UserDataSource
        Try
            SBOapp.Forms.Item(pformUID).DataSources.UserDataSources.Item("Partenaire").ValueEx = ""
            If Not pevent Is Nothing Then
                If Not CType(pevent, Object).SelectedObjects Is Nothing Then
                    For i = 0 To CType(CType(pevent, SAPbouiCOM.ChooseFromListEvent).SelectedObjects, SAPbouiCOM.IDataTable).Rows.Count - 1
                        oUserDataSource = SBOapp.Forms.Item(pformUID).DataSources.UserDataSources.Item("Partenaire")
                        oUserDataSource.ValueEx = CType(pevent, Object).SelectedObjects.GetValue(0, i)
                    Next
                End If
            End If
        Catch ex As Exception
            LogError("frmTaches.ChooseFromList_Codecli", ex, "")
        End Try

    End Sub

    ''' <summary>
    ''' Routes events by type and then by item UID. The recordset is created for every event but is
    ''' used only by the cTacheSup branch, and it is released at the end.
    ''' </summary>
    Public Shared Sub itemEvent(ByVal pFormUID As String, ByVal pEvent As SAPbouiCOM.ItemEvent)
        Dim orecordset As SAPbobsCOM.Recordset
        orecordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Try
            Select Case pEvent.EventType
                Case (SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED)
                    Select Case pEvent.ItemUID
                        ''Events sur la grille
                        Case "ZeGrid"
                            Zegrid_selected(pFormUID, pEvent)
                        Case "bAdd"
                            AddTaches(pFormUID)
                        Case "bDelete"
                            DeleteTaches(pFormUID)
                        Case "bEnd"
                            SBOforms.Item(pFormUID).Close()

                        Case "bNew"
                            ''désélectionner ligne courante
                            SBOforms.Item(pFormUID).Items.Item("ZeGrid").Specific.Rows.SelectedRows.Clear()
                            ' The selection was cleared just above, so Zegrid_selected runs with
                            ' no selected row.
                            Zegrid_selected(pFormUID, pEvent)
                    End Select
                Case (SAPbouiCOM.BoEventTypes.et_COMBO_SELECT)
                    Select Case pEvent.ItemUID
                        Case "cFiltre"
                            ' The chosen filter is also copied into TacheSup, so the parent combo
                            ' for a new task defaults to the parent being filtered on. The grid is
                            ' then reloaded with the new filter.
                            SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("TacheSup").ValueEx = SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Filtre").ValueEx
                            LoadSelect(pFormUID)
                            Zegrid_selected(pFormUID, pEvent)
                        Case "cTacheSup"
                            ' A task with no parent is shown with order 0 (matching LoadSelect),
                            ' so Ordre is set to 0 and locked. Otherwise the next order is the
                            ' highest order among that parent's sub-tasks plus 10. For example,
                            ' siblings at 10, 20 and 30 give 40. No rows, or a highest value that
                            ' is not above zero, gives 10.
                            If SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("TacheSup").ValueEx = "" Then
                                SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Ordre").Value = 0
                                SBOforms.Item(pFormUID).Items.Item("tOrdre").Enabled = False
                            Else

                                orecordset.DoQuery("Select Max(""U_Ordre"") from ""@IXVINOR_TACHE"" where ""U_TacheSup""='" + Replace(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("TacheSup").ValueEx, "'", "''") + "'")
                                If Not orecordset.EoF Then
                                    If orecordset.Fields.Item(0).Value > 0 Then
                                        SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Ordre").Value = orecordset.Fields.Item(0).Value + 10
                                    Else
                                        SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Ordre").Value = 10
                                    End If
                                Else
                                    SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Ordre").Value = 10

                                End If


                                SBOforms.Item(pFormUID).Items.Item("tOrdre").Enabled = True

                            End If

                        Case "cbType"

                            LoadSujet(pFormUID)
                    End Select
                Case (SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK)

                    Select Case pEvent.ItemUID
                        Case "tContenus"
                            ' Passes the calling form and item UIDs and the field's current text
                            ' to frmTexteLibre.load.
                            frmTexteLibre.load(pFormUID, pEvent.ItemUID, "", 0, SBOforms.Item(pFormUID).Items.Item(pEvent.ItemUID).Specific.Value.ToString)
                    End Select

                Case (SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST)
                    Select Case pEvent.ItemUID

                        Case "tCardCode"

                            ChooseFromList_CodeCli(pFormUID, pEvent)
                    End Select
            End Select
        Catch ex As Exception
            LogError("frmTaches.itemEvent", ex, "")
        End Try
        orecordset = Nothing
    End Sub

    ''' <summary>
    ''' Deleting requires confirmation. Button 2 ("Non") ends the method with nothing changed. The
    ''' two usage checks below must both pass before any row is deleted.
    ''' </summary>
    Private Shared Sub DeleteTaches(ByVal pFormUID As String)
        Try
            Dim orecordset As SAPbobsCOM.Recordset
            orecordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            Dim ogrid As SAPbouiCOM.Grid
            ogrid = SBOforms.Item(pFormUID).Items.Item("ZeGrid").Specific

            If SBOapp.MessageBox("Confirmer-vous la suppression de la tâche? S'il s'agit d'une têche supérieure, l'ensemble de ses sous-tâches seront également supprimés. ", 1, "Oui", "Non") = 2 Then Exit Sub

            ' The selected row is in grid order and GetDataTableRowIndex maps it to the data table
            ' row. The task is refused if a tracking row refers to it or to one of its sub-tasks,
            ' which the delete below removes with it.
            Dim sCodeTache As String = Replace(CStr(ogrid.DataTable.GetValue("Code Tache", ogrid.GetDataTableRowIndex(ogrid.Rows.SelectedRows.Item(0, BoOrderType.ot_RowOrder)))), "'", "''")
            orecordset.DoQuery("Select 1 from ""@IXVINOR_SUIVITACHE"" where ""U_Tache"" in (Select ""Code"" from ""@IXVINOR_TACHE"" where ""Code""='" + sCodeTache + "' Or ""U_TacheSup""='" + sCodeTache + "') ")

            '     suiviactivite
            If Not orecordset.EoF Then
                SBOapp.MessageBox("Impossible de supprimer la tâche. Celle-ci est utilisé.", 1, "Ok")
                Exit Sub
            End If

            ' The task is also refused if a folder refers to it or to one of its sub-tasks.
            orecordset.DoQuery("Select 1 from ""@IXVINOR_TACHESDOSSIERS"" where ""U_IdTache"" in (Select ""Code"" from ""@IXVINOR_TACHE"" where ""Code"" ='" + sCodeTache + "' Or ""U_TacheSup""='" + sCodeTache + "') ")

            If Not orecordset.EoF Then

                SBOapp.MessageBox("Impossible de supprimer la tâche. Celle-ci est utilisé.", 1, "Ok")
                Exit Sub
            End If

            ' cTacheSup only offers top-level tasks as parents, so matching on Code or U_TacheSup
            ' removes the selected task together with all of its sub-tasks.
            If ogrid.Rows.SelectedRows.Count > 0 Then
                orecordset.DoQuery("Delete from ""@IXVINOR_TACHE"" where ""Code"" ='" + Replace(CStr(ogrid.DataTable.GetValue("Code Tache", ogrid.GetDataTableRowIndex(ogrid.Rows.SelectedRows.Item(0, BoOrderType.ot_RowOrder)))), "'", "''") + "' Or ""U_TacheSup""='" + Replace(CStr(ogrid.DataTable.GetValue("Code Tache", ogrid.GetDataTableRowIndex(ogrid.Rows.SelectedRows.Item(0, BoOrderType.ot_RowOrder)))), "'", "''") + "'")


            End If

            ' After the delete the grid is reloaded. TacheSup is cleared before LoadDetails so
            ' that, if no row is selected, the new-task defaults give Ordre 0 and do not compute
            ' an order under the parent that was just deleted.
            LoadSelect(pFormUID, "Tache Supérieure")

            SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("TacheSup").ValueEx = ""
            LoadDetails(pFormUID)
        Catch ex As Exception
            LogError("frmTaches.DeleteTaches", ex, "")
        End Try

    End Sub

    ''' <summary>
    ''' pOrderBy is placed in quotes as a column alias, so it must be one of the column names this
    ''' query returns. An empty Filtre matches every row through the '' = '' clause. Any other value
    ''' returns the task with that code plus its direct sub-tasks.
    ''' </summary>
    Private Shared Sub LoadSelect(ByVal pformuid As String, Optional pOrderBy As String = "Tache Supérieure")
        Try
            Dim ogrid As SAPbouiCOM.Grid
            ogrid = SBOforms.Item(pformuid).Items.Item("ZeGrid").Specific


            ' The self-join finds the parent row. When there is none, COALESCE gives the task's
            ' own code and Ordre is forced to 0. For a parent P with sub-tasks at orders 20 and
            ' 10, the rows sort as P (P, 0), then (P, 10), then (P, 20). A U_TacheSup that points
            ' at a missing code is also shown as top-level.
            Dim sQuery As String = "Select T1.""Code"" as ""Code Tache"", T1.""U_Description"" as ""Titre Tache"", " & _
                " COALESCE(T2.""Code"",T1.""Code"")as ""Tache Supérieure"" ," & _
                " Case When T2.""Code"" is null then 0 else T1.""U_Ordre"" end as ""Ordre"", T1.""U_Commentaire"" as ""Description"", " & _
                "T1.""U_Partenaire"" as ""Partenaire"", cast(T1.""U_Service"" as varchar)as ""Service"", cast(T1.""U_Responsable"" as varchar)as ""Responsable"", T1.""U_Contenus"" as ""Contenus activités"", " & _
                "T1.""U_TypeAct"" as ""Type"", T1.""U_Sujet"" as ""Sujet"" " & _
                "from ""@IXVINOR_TACHE"" T1 left Join ""@IXVINOR_TACHE"" T2 On T2.""Code""=" & _
                    "T1.""U_TacheSup"" where T1.""Code""='" & Replace(SBOforms.Item(pformuid).DataSources.UserDataSources.Item("Filtre").ValueEx, "'", "''") & _
                    "' or T1.""U_TacheSup""='" & Replace(SBOforms.Item(pformuid).DataSources.UserDataSources.Item("Filtre").ValueEx, "'", "''") & _
                    "' or '" & Replace(SBOforms.Item(pformuid).DataSources.UserDataSources.Item("Filtre").ValueEx, "'", "''") & "'='' Order BY """ & pOrderBy & """ "

            ' "Ordre" is added as the second sort key only when it is not already the first, so
            ' the same column never appears twice in ORDER BY.
            If pOrderBy <> "Ordre" Then
                sQuery = sQuery & ", ""Ordre"""
            End If

            ogrid.DataTable.ExecuteQuery(sQuery)

            Dim rs As SAPbobsCOM.Recordset
            rs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            ' Service and Responsable are cast to varchar in the query so their values can match
            ' the string codes added as combo valid values. Each cell then shows the description
            ' instead of the code.
            ogrid.Columns.Item("Service").Type = SAPbouiCOM.BoGridColumnType.gct_ComboBox
            Dim oComboColumn As SAPbouiCOM.ComboBoxColumn
            oComboColumn = ogrid.Columns.Item("Service")
            oComboColumn.DisplayType = SAPbouiCOM.BoComboDisplayType.cdt_Description
            rs.DoQuery("Select ""Code"",""Name"" from OUDP")
            Do While Not rs.EoF
                oComboColumn.ValidValues.Add(CType(rs.Fields.Item(0).Value, String), CType(rs.Fields.Item(1).Value, String))
                rs.MoveNext()
            Loop


            ogrid.Columns.Item("Responsable").Type = SAPbouiCOM.BoGridColumnType.gct_ComboBox
            oComboColumn = ogrid.Columns.Item("Responsable")
            oComboColumn.DisplayType = SAPbouiCOM.BoComboDisplayType.cdt_Description
            rs.DoQuery("select ""empID"", ""firstName"",""lastName"" from OHEM")
            Do While Not rs.EoF
                ' Each employee is shown as first name followed by the last name in upper case,
                ' keyed by empID.
                oComboColumn.ValidValues.Add(rs.Fields.Item(0).Value.ToString, rs.Fields.Item(1).Value.ToString + " " + rs.Fields.Item(2).Value.ToString.ToUpper)
                rs.MoveNext()
            Loop


            ''On ne modifie jamais le contenu de la grille
            SBOforms.Item(pformuid).Settings.Enabled = True
            ' Every column is made read-only. Changes go through the detail fields, and the grid
            ' is refreshed by calling LoadSelect again.
            For Each ocol As SAPbouiCOM.GridColumn In ogrid.Columns
                ocol.Editable = False
            Next

            ogrid.AutoResizeColumns()
            ' The fixed width is set after AutoResizeColumns, which would otherwise replace it.
            ogrid.Columns.Item("Contenus activités").Width = 200

        Catch ex As Exception
            LogError("frmTaches.LoadSelect", ex, "")
        End Try

    End Sub

    ''' <summary>
    ''' LoadTachesSup runs first to rebuild the parent and filter combos, so the TacheSup value set
    ''' below is one of the combo's valid values. Each field is read from the data-table row behind
    ''' the first selected grid row, because grid order and data-table order can differ.
    ''' </summary>
    Private Shared Sub LoadDetails(ByVal pFormUID As String)
        Try
            Dim ogrid As SAPbouiCOM.Grid

            ogrid = SBOforms.Item(pFormUID).Items.Item("ZeGrid").Specific

            LoadTachesSup(pFormUID)


            ' Column 0 is "Code Tache". A selected row with an empty code is handled the same way
            ' as having no selection.
            If ogrid.Rows.SelectedRows.Count > 0 AndAlso ogrid.DataTable.GetValue(0, ogrid.GetDataTableRowIndex(ogrid.Rows.SelectedRows.Item(0, BoOrderType.ot_RowOrder))) <> "" Then
                ' In LoadSelect a task with no parent shows its own code as "Tache Supérieure", so
                ' equal values mean a top-level task. That case gets an empty TacheSup and a
                ' locked order field.
                If ogrid.DataTable.GetValue("Code Tache", ogrid.GetDataTableRowIndex(ogrid.Rows.SelectedRows.Item(0, BoOrderType.ot_RowOrder))) = ogrid.DataTable.GetValue("Tache Supérieure", ogrid.GetDataTableRowIndex(ogrid.Rows.SelectedRows.Item(0, BoOrderType.ot_RowOrder))) Then

                    SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("TacheSup").ValueEx = ""
                    SBOforms.Item(pFormUID).Items.Item("tOrdre").Enabled = False

                Else

                    SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("TacheSup").ValueEx = ogrid.DataTable.GetValue("Tache Supérieure", ogrid.GetDataTableRowIndex(ogrid.Rows.SelectedRows.Item(0, BoOrderType.ot_RowOrder)))
                    SBOforms.Item(pFormUID).Items.Item("tOrdre").Enabled = True

                End If
                SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("IdTache").Value = ogrid.DataTable.GetValue("Code Tache", ogrid.GetDataTableRowIndex(ogrid.Rows.SelectedRows.Item(0, BoOrderType.ot_RowOrder)))
                SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("LibTache").Value = ogrid.DataTable.GetValue("Titre Tache", ogrid.GetDataTableRowIndex(ogrid.Rows.SelectedRows.Item(0, BoOrderType.ot_RowOrder)))
                SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DescTache").Value = ogrid.DataTable.GetValue("Description", ogrid.GetDataTableRowIndex(ogrid.Rows.SelectedRows.Item(0, BoOrderType.ot_RowOrder)))
                SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Partenaire").Value = ogrid.DataTable.GetValue("Partenaire", ogrid.GetDataTableRowIndex(ogrid.Rows.SelectedRows.Item(0, BoOrderType.ot_RowOrder)))
                SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Ordre").Value = ogrid.DataTable.GetValue("Ordre", ogrid.GetDataTableRowIndex(ogrid.Rows.SelectedRows.Item(0, BoOrderType.ot_RowOrder)))

                SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Service").Value = ogrid.DataTable.GetValue("Service", ogrid.GetDataTableRowIndex(ogrid.Rows.SelectedRows.Item(0, BoOrderType.ot_RowOrder)))
                SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Respons").Value = ogrid.DataTable.GetValue("Responsable", ogrid.GetDataTableRowIndex(ogrid.Rows.SelectedRows.Item(0, BoOrderType.ot_RowOrder)))
                SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Contenus").Value = ogrid.DataTable.GetValue("Contenus activités", ogrid.GetDataTableRowIndex(ogrid.Rows.SelectedRows.Item(0, BoOrderType.ot_RowOrder)))
                SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Type").Value = ogrid.DataTable.GetValue("Type", ogrid.GetDataTableRowIndex(ogrid.Rows.SelectedRows.Item(0, BoOrderType.ot_RowOrder)))

                SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Sujet").Value = ogrid.DataTable.GetValue("Sujet", ogrid.GetDataTableRowIndex(ogrid.Rows.SelectedRows.Item(0, BoOrderType.ot_RowOrder)))


            Else
                ' New-task path: the selection is dropped and the detail fields are blanked.
                ' TacheSup and Filtre are kept, so a new task defaults to the current parent.
                ogrid.Rows.SelectedRows.Clear()

                SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("IdTache").Value = ""
                SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("LibTache").Value = ""
                SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DescTache").Value = ""
                SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Partenaire").Value = ""

                SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Service").Value = ""
                SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Respons").Value = ""
                SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Contenus").Value = ""


                ''traitement nouvelle ligne

                If SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("TacheSup").ValueEx = "" Then
                    ' This is the same rule as the cTacheSup branch of itemEvent. No parent gives
                    ' order 0. Otherwise the order is the highest sibling order plus 10, or 10
                    ' when there is none.
                    SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Ordre").Value = 0
                    SBOforms.Item(pFormUID).Items.Item("tOrdre").Enabled = False
                Else
                    Dim rs As SAPbobsCOM.Recordset

                    rs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                    rs.DoQuery("Select Max(""U_Ordre"") from ""@IXVINOR_TACHE"" where ""U_TacheSup""='" + Replace(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("TacheSup").ValueEx, "'", "''") + "'")
                    If Not rs.EoF Then
                        If rs.Fields.Item(0).Value > 0 Then
                            SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Ordre").Value = rs.Fields.Item(0).Value + 10
                        Else
                            SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Ordre").Value = 10
                        End If
                    Else
                        SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Ordre").Value = 10
                    End If
                    SBOforms.Item(pFormUID).Items.Item("tOrdre").Enabled = True

                End If

                ' Type is reset to -1, and LoadSujet then rebuilds the subject list for that type.
                SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Type").Value = -1


                LoadSujet(pFormUID)

                Dim ocombobox As SAPbouiCOM.ComboBox

                ocombobox = SBOforms.Item(pFormUID).Items.Item("cbSujet").Specific


                ' The first subject is preselected. If the list is empty, Sujet keeps the value it
                ' already had, because this branch does not clear it.
                If ocombobox.ValidValues.Count > 0 Then

                    SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Sujet").Value = ocombobox.ValidValues.Item(0).Value
                End If


            End If

            ' Widths are applied again here because LoadDetails is called on its own after
            ' deletes, not only after LoadSelect.
            ogrid.AutoResizeColumns()

            ogrid.Columns.Item("Contenus activités").Width = 200
        Catch ex As Exception
            LogError("frmTaches.LoadDetails", ex, "")
        End Try

    End Sub

    ''' <summary>
    ''' Both combos are rebuilt the same way. The bound value is saved first, the old valid values
    ''' are removed, the top-level tasks are added, and the saved value is written back so the
    ''' selection still shows. The removal loop runs from the last index down to 0 so the remaining
    ''' indexes stay valid while items are removed.
    ''' </summary>
    Private Shared Sub LoadTachesSup(ByVal pFormUID As String)
        Try
            Dim ocombobox As SAPbouiCOM.ComboBox
            Dim rs As SAPbobsCOM.Recordset

            ocombobox = SBOforms.Item(pFormUID).Items.Item("cTacheSup").Specific

            Dim OValue As String = SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("TacheSup").Value

            rs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            If Not ocombobox.ValidValues.Count < 1 Then
                For iVV As Integer = ocombobox.ValidValues.Count - 1 To 0 Step -1
                    ocombobox.ValidValues.Remove(iVV, SAPbouiCOM.BoSearchKey.psk_Index)
                Next

            End If

            ' Only tasks whose U_TacheSup is NULL or empty are listed, so a sub-task can never be
            ' picked as a parent. This keeps the hierarchy at two levels.
            rs.DoQuery("Select ""Code"", ""U_Description"" from ""@IXVINOR_TACHE"" where COALESCE(""U_TacheSup"",'')=''")

            Do While Not rs.EoF

                ocombobox.ValidValues.Add(rs.Fields.Item(0).Value.ToString, rs.Fields.Item(1).Value.ToString)
                rs.MoveNext()
            Loop
            ' The empty code stands for "no parent". It is added last, after the real tasks.
            ocombobox.ValidValues.Add("", "Tache Supérieure")

            SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("TacheSup").Value = OValue

            SBOforms.Item(pFormUID).Items.Item("cTacheSup").DisplayDesc = True

            ocombobox = SBOforms.Item(pFormUID).Items.Item("cFiltre").Specific
            OValue = SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Filtre").Value
            rs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            If Not ocombobox.ValidValues.Count < 1 Then
                For iVV As Integer = ocombobox.ValidValues.Count - 1 To 0 Step -1
                    ocombobox.ValidValues.Remove(iVV, SAPbouiCOM.BoSearchKey.psk_Index)
                Next
            End If
            rs.DoQuery("Select ""Code"", ""U_Description"" from ""@IXVINOR_TACHE"" where COALESCE(""U_TacheSup"",'')=''")

            Do While Not rs.EoF

                ocombobox.ValidValues.Add(rs.Fields.Item(0).Value.ToString, rs.Fields.Item(1).Value.ToString)
                rs.MoveNext()
            Loop

            ' For the filter, the empty code means every task, matching the '' = '' clause in
            ' LoadSelect.
            ocombobox.ValidValues.Add("", "Toutes les taches")
            SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Filtre").Value = OValue
            SBOforms.Item(pFormUID).Items.Item("cFiltre").DisplayDesc = True

        Catch ex As Exception
            LogError("frmTaches.LoadTachesSup", ex, "")
        End Try

    End Sub

    ''' <summary>
    ''' Valid values are added without clearing the old ones first. Load calls this once for each
    ''' new form.
    ''' </summary>
    Private Shared Sub LoadComboBox(ByVal sFormUID As String)

        LoadService(sFormUID, "cService", "cRespons")

        SBOforms.Item(sFormUID).Items.Item("cbType").DisplayDesc = True
        With CType(SBOforms.Item(sFormUID).Items.Item("cbType").Specific, SAPbouiCOM.ComboBox)

            ' The description-only expand type is set only when the company version passes this
            ' check. On other versions the combo keeps its default.
            If SBOcomp.Version >= "882000" Then
                .ExpandType = BoExpandType.et_DescriptionOnly
            End If

            Dim oRecordSet As SAPbobsCOM.Recordset
            oRecordSet = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
            Dim sQuery As String = "SELECT ""Code"", ""Name"" FROM OCLT"
            oRecordSet.DoQuery(sQuery)
            While Not oRecordSet.EoF
                .ValidValues.Add(oRecordSet.Fields.Item("Code").Value, oRecordSet.Fields.Item("Name").Value)
                oRecordSet.MoveNext()
            End While
        End With
    End Sub

    ''' <summary>
    ''' Rebuilds the subject combo from the current Type value. It is called when cbType changes and
    ''' when LoadDetails prepares a new task.
    ''' </summary>
    Private Shared Sub LoadSujet(ByVal sFormUID As String)
        SBOforms.Item(sFormUID).Items.Item("cbSujet").DisplayDesc = True

        Dim oComboBox As SAPbouiCOM.ComboBox = SBOforms.Item(sFormUID).Items.Item("cbSujet").Specific
        OCLSToComboBoxWithType(oComboBox, SBOforms.Item(sFormUID).DataSources.UserDataSources.Item("Type").ValueEx)

    End Sub

End Class
