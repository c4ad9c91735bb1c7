' Shows a selection dialog, opened from a case form, that lists tasks not yet attached to that
' case and writes the chosen ones into the case's task-tracking table. Load creates an instance.
' Its constructor loads the SRF under a unique UID, fills the grid through LoadSelect and only
' then subscribes to application item events. The parent form's "SousTache" and "CodeDos" user
' data sources decide which tasks are listed and which case receives them, so the parent must stay
' open while the dialog is in use. Pressing "bSelect" runs AddTaches, which inserts the rows,
' closes the dialog and has frmDossier reload its follow-up grid.
Imports IXVINOR_ClassLib.Objets
Imports IXVINOR_SBOClass
Imports SAPbobsCOM
Imports SAPbouiCOM


Public Class FrmSelectTache
    Private Form As SAPbouiCOM.Form
    Private FormUid As String

    'SharedVariable
    Private Shared IXVINOR_SelectTaches As Integer = 0

    ''' <summary>
    ''' Holds open dialogs keyed by their UID; each entry is removed just before its form is closed
    ''' in AddTaches or SBO_ItemEvent.
    ''' </summary>
    Private Shared colForms As New Collection

    'LocalVariables
    Private WithEvents SBO As SAPbouiCOM.Application
    ''' <summary>
    ''' UID of the calling case form; every query and insert reads "SousTache" and "CodeDos" from it
    ''' at the moment it runs.
    ''' </summary>
    Private ParentForm As String

    Public Shared Sub Load(ByVal pformUid As String)


        Dim X As New FrmSelectTache(pformUid)

        ' Holding the instance here keeps it, and its event handler, reachable after Load returns.
        ' It is kept under its form UID and removed when its dialog is closed.
        colForms.Add(X, X.FormUid, Nothing, Nothing)


    End Sub


    ''' <summary>
    ''' Errors are logged and not rethrown, so Load still stores the instance even if loading fails.
    ''' </summary>
    Public Sub New(ByVal parentFormUid As String)
        Dim Oxml As Xml.XmlDocument = New Xml.XmlDocument
        Try

            ParentForm = parentFormUid

            ' Each dialog gets a unique UID: IXVINOR_Select0, IXVINOR_Select1, ...
            FormUid = "IXVINOR_Select" + IXVINOR_SelectTaches.ToString
            IXVINOR_SelectTaches += 1

            'Load Form
            Oxml = IXVINOR_SBOClass.SBOTools.LoadAndCleanSRF(AppPath & "frmSelectTaches.srf")
            ' The SRF's form UID is overwritten so that SBOforms.Item(FormUid) returns this dialog
            ' and not another open copy.
            Oxml.SelectSingleNode("/Application/forms/action/form/@uid").Value = FormUid
            SBOapp.LoadBatchActions(Oxml.InnerXml)

            Form = SBOforms.Item(FormUid)

            LoadSelect()

            ' Assigning the WithEvents field comes last so SBO_ItemEvent starts receiving events
            ' only after the grid has been filled.
            SBO = SBOapp


        Catch ex As Exception
            LogError("FrmSelectTache.New", ex, "")

        End Try


    End Sub


    ''' <summary>
    ''' Doubles single quotes so the value can sit inside a quoted SQL literal, e.g. O'Neil becomes
    ''' O''Neil; Nothing becomes an empty string.
    ''' </summary>
    Private Shared Function SqlValue(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Return value.Replace("'", "''")
    End Function


    Public Sub LoadSelect()
        Try

            'Declaration and initialization
            Dim oGrid As SAPbouiCOM.Grid = Form.Items.Item("ZeGrid").Specific

            ' With "SousTache" = "Y", the grid lists sub-tasks whose parent task already has a
            ' tracking row for the case and that are not tracked themselves.
            If SBOforms.Item(ParentForm).DataSources.UserDataSources.Item("SousTache").ValueEx = "Y" Then
                ' Il faut traiter l'ajout des sous-taches
                oGrid.DataTable.ExecuteQuery("SELECT T0.""Code"", T0.""U_Description"" AS ""Tache"" FROM ""@IXVINOR_TACHE"" T0 " &
                                                 "WHERE T0.""U_TacheSup"" <> '' " &
                                                 "AND T0.""U_TacheSup"" IN (SELECT T2.""U_Tache"" FROM ""@IXVINOR_SUIVITACHE"" T2 WHERE T2.""U_Dossier"" = '" &
                                                 SqlValue(SBOforms.Item(ParentForm).DataSources.UserDataSources.Item("CodeDos").ValueEx) &
                                                 "') AND T0.""Code"" NOT IN (SELECT T1.""U_Tache"" FROM ""@IXVINOR_SUIVITACHE"" T1 WHERE T1.""U_Dossier"" = '" &
                                                 SqlValue(SBOforms.Item(ParentForm).DataSources.UserDataSources.Item("CodeDos").ValueEx) &
                                                 "')")


            Else    ' Il faut traiter les Groupes de taches

                ' Lists top-level tasks (U_TacheSup empty or null) not yet tracked for the case;
                ' the column alias "Groupe" is read by AddTaches when it asks about sub-tasks.
                oGrid.DataTable.ExecuteQuery("Select ""Code"", ""U_Description"" as ""Groupe"" from ""@IXVINOR_TACHE"" where ""Code"" not in(Select ""U_Tache"" from ""@IXVINOR_SUIVITACHE"" where ""U_Dossier""='" & SqlValue(SBOforms.Item(ParentForm).DataSources.UserDataSources.Item("CodeDos").ValueEx) & "') and (""U_TacheSup""='' or ""U_TacheSup"" is null )")
            End If


            ' Both columns are read-only, so the grid serves only for row selection.
            oGrid.Columns.Item(0).Editable = False
            oGrid.Columns.Item(1).Editable = False

        Catch ex As Exception
            LogError("FrmSelectTache.LoadSelect", ex, "")

        End Try
    End Sub


    Private Sub AddTaches()
        Try
            Dim Rs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Dim Rs2 As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Dim GridDos As SAPbouiCOM.Grid = Form.Items.Item("ZeGrid").Specific
            Dim GridParent As SAPbouiCOM.Grid = SBOforms.Item(ParentForm).Items.Item("ZeGridSui").Specific


            ' With nothing selected, the method returns before freezing anything, and the dialog
            ' stays open.
            If GridDos.Rows.SelectedRows.Count = 0 Then Exit Sub

            SBOforms.Item(ParentForm).Freeze(True)

            Dim CodeTache As String = ""
            For i = 0 To GridDos.Rows.SelectedRows.Count - 1
                GridParent.DataTable.Rows.Add()

                ' The selected grid row, in row order, is mapped to its data-table row so the
                ' right Code is read even if the grid is sorted.
                CodeTache = GridDos.DataTable.GetValue("Code", GridDos.GetDataTableRowIndex(GridDos.Rows.SelectedRows.Item(i, BoOrderType.ot_RowOrder)))

                ' The insert below runs only if the code still exists in @IXVINOR_TACHE.
                Rs.DoQuery("select * from ""@IXVINOR_TACHE"" where ""Code""='" & SqlValue(CodeTache) & "'")

                If Not Rs.EoF Then
                    Rs2.DoQuery("Insert Into ""@IXVINOR_SUIVITACHE"" (""Code"",""Name"",""U_Dossier"",""U_Tache"", ""U_DebDate"", ""U_Ordre"", ""U_LineNum"") " &
                                " Select cast(coalesce(max(cast(""Code"" as integer)+1),'0') as varchar(8)),cast(coalesce(max(cast(""Code"" as integer)+1),'0') as varchar(10)), " &
                                " '" & SqlValue(SBOforms.Item(ParentForm).DataSources.UserDataSources.Item("CodeDos").ValueEx) & "', " &
                                " '" & StrClean(Rs.Fields.Item("Code").Value.ToString, False) & "', CAST(CURRENT_TIMESTAMP as DATE) , (select coalesce(max(cast(""U_Ordre"" as integer)+10),10) From ""@IXVINOR_SUIVITACHE"" where ""U_Dossier""='" & SqlValue(SBOforms.Item(ParentForm).DataSources.UserDataSources.Item("CodeDos").ValueEx) & "'), " &
                                " (SELECT COALESCE(MAX(CAST(""U_LineNum"" AS INTEGER) + 1), 0) FROM ""@IXVINOR_SUIVITACHE"" WHERE ""U_Dossier""='" & SqlValue(SBOforms.Item(ParentForm).DataSources.UserDataSources.Item("CodeDos").ValueEx) & "') " &
                                " From ""@IXVINOR_SUIVITACHE""")
                End If
                ' Only in group mode is the user asked, for each selected group, whether to add
                ' its sub-tasks; a return of 1 means "Oui".
                If SBOforms.Item(ParentForm).DataSources.UserDataSources.Item("SousTache").ValueEx <> "Y" Then
                    ' Il faut traiter l'ajout des sous-taches de la tache
                    If SBOapp.MessageBox("Voulez-vous inserer les sous-taches associées au groupe " + GridDos.DataTable.GetValue("Groupe", GridDos.GetDataTableRowIndex(GridDos.Rows.SelectedRows.Item(i, BoOrderType.ot_RowOrder))), 1, "Oui", "Non") = 1 Then
                        ' Rs is reused, replacing the earlier lookup. Each child task whose
                        ' U_TacheSup equals the group code gets its own insert, and each insert
                        ' recomputes the maximums, so orders keep rising by 10.
                        Rs.DoQuery("select * from ""@IXVINOR_TACHE"" where ""U_TacheSup""='" & SqlValue(CodeTache) & "'")
                        While Not Rs.EoF
                            Rs2.DoQuery("Insert Into ""@IXVINOR_SUIVITACHE"" (""Code"",""Name"",""U_Dossier"",""U_Tache"", ""U_DebDate"", ""U_Ordre"", ""U_LineNum"") " &
                                " Select cast(coalesce(max(cast(""Code"" as integer)+1),'0') as varchar(8)),cast(coalesce(max(cast(""Code"" as integer)+1),'0') as varchar(10)), " &
                                " '" & SqlValue(SBOforms.Item(ParentForm).DataSources.UserDataSources.Item("CodeDos").ValueEx) & "', " &
                                " '" & StrClean(Rs.Fields.Item("Code").Value.ToString, False) & "', " &
                                " CAST(CURRENT_TIMESTAMP as DATE) , (select coalesce(max(cast(""U_Ordre"" as integer)+10),10) From ""@IXVINOR_SUIVITACHE"" where ""U_Dossier""='" & SqlValue(SBOforms.Item(ParentForm).DataSources.UserDataSources.Item("CodeDos").ValueEx) & "' )," &
                                " (SELECT COALESCE(MAX(CAST(""U_LineNum"" AS INTEGER) + 1), 0) FROM ""@IXVINOR_SUIVITACHE"" WHERE ""U_Dossier""='" & SqlValue(SBOforms.Item(ParentForm).DataSources.UserDataSources.Item("CodeDos").ValueEx) & "')" &
                                " From ""@IXVINOR_SUIVITACHE""")
                            Rs.MoveNext()
                        End While
                    End If
                End If
            Next

            SBOforms.Item(ParentForm).Freeze(False)

            ' Cleared before Close so the handler no longer matches events raised for this form; the
            ' instance is released and its handler unsubscribed.
            colForms.Remove(FormUid)
            SBO = Nothing
            FormUid = ""
            Form.Close()
            ' CodeTache still holds the code of the last selected row when the case form is
            ' reloaded.
            frmDossier.Shared_LoadSuivi(ParentForm, StrClean(CodeTache, False))


        Catch ex As Exception
            LogError("FrmSelectTache.AddTaches", ex, "")
            ' A failure after the freeze above must not leave the case form frozen.
            SBOforms.Item(ParentForm).Freeze(False)

        End Try
    End Sub

    ''' <summary>
    ''' Receives item events from every form in the application. It acts only on after-action events
    ''' whose form UID matches this dialog, and the UID is cleared before Close so that events from
    ''' closing no longer match.
    ''' </summary>
    Private Sub SBO_ItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean) Handles SBO.ItemEvent
        Try
            If pEvent.Before_Action = False Then
                If pFormUID = FormUid Then

                    If pEvent.EventType = BoEventTypes.et_ITEM_PRESSED Then
                        ' Item "2" closes the dialog without inserting anything; "bSelect" runs
                        ' the insertion, which closes the dialog itself.
                        If pEvent.ItemUID = "2" Then
                            colForms.Remove(FormUid)
                            SBO = Nothing
                            FormUid = ""
                            Form.Close()

                        ElseIf pEvent.ItemUID = "bSelect" Then
                            AddTaches()
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            LogError("FrmSelectTache.itemEvent", ex, "")
        End Try
    End Sub

End Class
