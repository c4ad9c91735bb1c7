' Saves a dossier's task-tracking rows from the task grid ZeGridTache into the @IXVINOR_SUIVITACHE
' table, using one of two modes chosen by whether the grid's first column is "Groupe de taches".
' In standard mode SaveSuivi rewrites each task row with a delete-then-insert, then rolls child
' dates up to their parent tasks. In group mode it rewrites the group rows and pushes their dates
' and status down to their sub-tasks. SqlNumber formats the numeric values used in that SQL, and
' checkDate clears an end date set before the start of an edited row. RemoveTache deletes the
' selected row from both the table and the grid, and in group mode it calls SaveSuivi again.
Imports IXVINOR_ClassLib

Partial Public Class frmDossier

#Region "Variables Globlales"

#End Region

#Region "Traitement"
    ''' <summary>
    ''' Enregistrements successifs des lignes de la grille associée à l'activité
    ''' </summary>
    ''' <returns>True si réussite</returns>
    Function SaveSuivi(Optional pForce As Boolean = False) As Boolean
        ' Any exception is logged and execution falls through to End Function, so the function
        ' returns False; statements already run against the database stay in effect.
        Try
            Dim oRecordSetTache As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' The dossier code comes from the tCodeDos field, with single quotes doubled so it can
            ' sit inside the SQL string literals built below.
            Dim ZeDossier As String = Replace(CType(SboFormItems.Item("tCodeDos").Specific, SAPbouiCOM.EditText).Value.ToString, "'", "''")
            'On alimente le grid des tâches si besoin (si non renseigné)
            If pForce = False And ZeGridTache.Rows.Count - 1 < 0 Then Return True
            ' Cas d'un modèle standard
            If ZeGridTache.DataTable.Columns.Item(0).Name <> "Groupe de taches" Then
                'Ajout de lignes sur les grilles
                For j As Integer = 0 To ZeGridTache.DataTable.Rows.Count - 1
                    ' Rows with an empty task name are skipped entirely: nothing is deleted or
                    ' written for them.
                    If ZeGridTache.DataTable.GetValue("Tache", j) <> "" Then
                        ' An empty end date (30/12/1899 in the grid) passes the check; otherwise the start must not be
                        ' after the end. On the first failing row the message shows and False is
                        ' returned, and the rows already saved stay written.
                        If ZeGridTache.DataTable.GetValue("Date fin", j) < #1/1/1900# _
                            OrElse ZeGridTache.DataTable.GetValue("Date début", j) <= ZeGridTache.DataTable.GetValue("Date fin", j) Then
                            ' Each row is rewritten by deleting the record that has the grid row's
                            ' Code and inserting a new one, so the stored Code and LineNum are
                            ' assigned afresh rather than kept from the grid.
                            Dim request As String = "Delete From ""@IXVINOR_SUIVITACHE"" where ""Code""='" & StrClean(ZeGridTache.DataTable.GetValue("Code", j).ToString) & "' "
                            oRecordSetTache.DoQuery(request)
                            Dim lineRs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                            Dim lineRsQuery As String = "SELECT CAST(COALESCE(MAX(CAST(""U_LineNum"" AS INTEGER) + 1), '0') AS VARCHAR(8)) AS ""LineNumMax"" FROM ""@IXVINOR_SUIVITACHE"" WHERE ""U_Dossier"" = '" & ZeDossier & "'"
                            lineRs.DoQuery(lineRsQuery)
                            ' An Insert ... Select that uses only aggregates yields exactly one
                            ' row even on an empty table, so one record is inserted. Its Code and
                            ' Name are the table-wide maximum Code plus one: codes 5 and 12 give
                            ' 13, and an empty table gives 0. The description is cut to 60
                            ' characters, and dates are written as yyyyMMdd text.
                            request = "Insert Into ""@IXVINOR_SUIVITACHE"" (""Code"",""Name"",""U_Dossier"", ""U_Tache"",""U_Service"",""U_Responsable"", ""U_ShortDesc"", ""U_Description"", ""U_CardCode"", ""U_Contact"", ""U_DebDate"", ""U_FinDatePrev"", ""U_FinDate"",""U_Status"", ""U_Commentaires"",""U_Ordre"",""U_NbActivites"",""U_LineNum"",""U_Type"",""U_Sujet"") " &
                                " Select cast(coalesce(max(cast(""Code"" as integer)+1),'0') as nvarchar(8)),cast(coalesce(max(cast(""Code"" as integer)+1),'0') as varchar(10)),  '" & ZeDossier & "',  '" & StrClean(ZeGridTache.DataTable.GetValue("CodeTache", j).ToString) & "', '" & StrClean(ZeGridTache.DataTable.GetValue("Service", j).ToString) & "', '" & StrClean(ZeGridTache.DataTable.GetValue("Responsable", j).ToString) & "', '" & StrClean(ZeGridTache.DataTable.GetValue("Tache", j).ToString) & "', '" & Microsoft.VisualBasic.Left(StrClean(ZeGridTache.DataTable.GetValue("Description tache", j).ToString), 60) & "', '" & StrClean(ZeGridTache.DataTable.GetValue("Partenaire", j).ToString) & "', '" & StrClean(ZeGridTache.DataTable.GetValue("Contact", j).ToString) & "', '" & Format(ZeGridTache.DataTable.GetValue("Date début", j), "yyyyMMdd") & "', '" & Format(ZeGridTache.DataTable.GetValue("Date fin prévue", j), "yyyyMMdd") & "', '" & Format(ZeGridTache.DataTable.GetValue("Date fin", j), "yyyyMMdd") & "', '" & StrClean(ZeGridTache.DataTable.GetValue("Statut", j).ToString) & "', '" & StrClean(ZeGridTache.DataTable.GetValue("Commentaires", j).ToString) & "',  " & SqlNumber(ZeGridTache.DataTable.GetValue("Ordre", j)) & ",  " & SqlNumber(ZeGridTache.DataTable.GetValue("Nombre activités", j)) & ",  " & lineRs.Fields.Item("LineNumMax").Value.ToString() & ", "

                            ' Type and Sujet become SQL NULL when blank; only filled values go
                            ' through SqlNumber, where an empty string would not convert to a
                            ' decimal.
                            If StrClean(ZeGridTache.DataTable.GetValue("Type", j).ToString) = "" Then
                                request = request & " NULL, "
                            Else
                                request = request & " " & SqlNumber(ZeGridTache.DataTable.GetValue("Type", j)) & ", "
                            End If

                            If StrClean(ZeGridTache.DataTable.GetValue("Sujet", j).ToString) = "" Then
                                request = request & "NULL"
                            Else
                                request = request & " " & SqlNumber(ZeGridTache.DataTable.GetValue("Sujet", j))
                            End If

                            ' This FROM closes the SELECT begun in the Insert and gives its
                            ' aggregates their source table.
                            request = request & " From ""@IXVINOR_SUIVITACHE"""
                            oRecordSetTache.DoQuery(request)
                            lineRs = Nothing
                        Else
                            SBOapp.MessageBox("La date de fin doit être supérieure à la date de début")
                            Return False
                        End If
                    End If
                Next
                ' After all rows are saved, each parent task (the U_TacheSup of a child's task) in
                ' this dossier takes the earliest start among its child rows; children starting on
                ' days 5 and 10 give the parent day 5.
                oRecordSetTache.DoQuery("Update T3 set T3.""U_DebDate""=V.""DebDate"" from ""@IXVINOR_SUIVITACHE"" T3 inner join (Select ""U_Dossier"", T2.""U_TacheSup"" , Min(""U_DebDate"") ""DebDate"" from ""@IXVINOR_SUIVITACHE"" T1 inner join ""@IXVINOR_TACHE"" T2 on T1.""U_Tache""=T2.""Code"" where COALESCE(T2.""U_TacheSup"",'')<>'' group by ""U_Dossier"",T2.""U_TacheSup"") V On V.""U_Dossier""=T3.""U_Dossier"" and V.""U_TacheSup""=T3.""U_Tache"" Where T3.""U_Dossier""='" & ZeDossier & "'")
                ' The same roll-up is applied to the planned end date, using the latest child
                ' value instead of the earliest.
                oRecordSetTache.DoQuery("Update T3 set T3.""U_FinDatePrev""=V.""FinDatePrev"" from ""@IXVINOR_SUIVITACHE"" T3 inner join (Select ""U_Dossier"", T2.""U_TacheSup"" , Max(""U_FinDatePrev"") ""FinDatePrev"" from ""@IXVINOR_SUIVITACHE"" T1 inner join ""@IXVINOR_TACHE"" T2 on T1.""U_Tache""=T2.""Code"" where COALESCE(T2.""U_TacheSup"",'')<>'' group by ""U_Dossier"",T2.""U_TacheSup"") V On V.""U_Dossier""=T3.""U_Dossier"" and V.""U_TacheSup""=T3.""U_Tache"" Where T3.""U_Dossier""='" & ZeDossier & "'")

                ' Cas d'un modèle recettes de tâches
            Else
                ' Group mode first deletes this dossier's rows for top-level tasks (those with no
                ' U_TacheSup) and rows with an empty task, leaving sub-task rows in place; each
                ' non-empty group row of the grid is then inserted again. With pForce set and an
                ' empty grid, this delete still runs and nothing is reinserted.
                oRecordSetTache.DoQuery("Delete From ""@IXVINOR_SUIVITACHE"" where ""U_Dossier""='" & ZeDossier & "' and (""U_Tache"" in (Select ""Code"" from ""@IXVINOR_TACHE"" where ""U_TacheSup"" is Null or ""U_TacheSup""='') or ""U_Tache"" ='')")
                For j As Integer = 0 To ZeGridTache.DataTable.Rows.Count - 1
                    If ZeGridTache.DataTable.GetValue("Groupe de taches", j) <> "" Then
                        Dim lineRs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                        Dim lineRsQuery As String = "SELECT CAST(COALESCE(MAX(CAST(""U_LineNum"" AS INTEGER) + 1), '0') AS VARCHAR(8)) AS ""LineNumMax"" FROM ""@IXVINOR_SUIVITACHE"" WHERE ""U_Dossier"" = '" & ZeDossier & "'"
                        lineRs.DoQuery(lineRsQuery)
                        Dim request As String
                        ' This uses the same single-row numbering as standard mode, with Code as
                        ' the table maximum plus one and LineNum as the dossier maximum plus one,
                        ' but stores only the group's own columns.
                        request = "Insert Into ""@IXVINOR_SUIVITACHE"" (""Code"",""Name"",""U_Dossier"", ""U_Tache"", ""U_Description"", ""U_DebDate"", ""U_FinDatePrev"",""U_FinDate"", ""U_Status"",""U_Ordre"", ""U_LineNum"") " &
                            " Select cast(coalesce(max(cast(""Code"" as integer)+1),'0') as varchar(8)),cast(coalesce(max(cast(""Code"" as integer)+1),'0') as varchar(10)), " &
                            " '" & ZeDossier & "', " &
                            " '" & StrClean(ZeGridTache.DataTable.GetValue("Groupe de taches", j).ToString) & "', " &
                            " '" & StrClean(ZeGridTache.DataTable.GetValue("Description tache", j).ToString) & "', " &
                            "'" & Format(ZeGridTache.DataTable.GetValue("Date début", j), "yyyyMMdd") & "', " &
                            " '" & Format(ZeGridTache.DataTable.GetValue("Date fin prévue", j), "yyyyMMdd") & "', " &
                            " '" & Format(ZeGridTache.DataTable.GetValue("Date fin", j), "yyyyMMdd") & "', '" & StrClean(ZeGridTache.DataTable.GetValue("Statut", j).ToString) & "', " & SqlNumber(ZeGridTache.DataTable.GetValue("Ordre", j)) & ",  " & lineRs.Fields.Item("LineNumMax").Value.ToString() & " From ""@IXVINOR_SUIVITACHE"""
                        oRecordSetTache.DoQuery(request)
                        lineRs = Nothing
                        ' The group's start date is copied to its sub-task rows in this dossier
                        ' only where their own start is null, empty or before 1950. An unset date
                        ' (stored as 18991230) is therefore filled, while an entered date is kept.
                        oRecordSetTache.DoQuery("UPDATE ""@IXVINOR_SUIVITACHE"" SET ""U_DebDate""='" & Format(ZeGridTache.DataTable.GetValue("Date début", j), "yyyyMMdd") & "' WHERE ""U_Tache"" IN (SELECT ""Code"" From ""@IXVINOR_TACHE"" WHERE ""U_TacheSup""='" & StrClean(ZeGridTache.DataTable.GetValue("Groupe de taches", j).ToString) & "') AND (CASE WHEN ""U_DebDate"" < '19500101' THEN '' ELSE ""U_DebDate"" END = '' OR ""U_DebDate"" IS NULL) AND ""U_Dossier""='" & ZeDossier & "'")
                        ' The same fill-only-if-unset rule applies to the planned end date.
                        oRecordSetTache.DoQuery("Update ""@IXVINOR_SUIVITACHE"" set ""U_FinDatePrev""='" & Format(ZeGridTache.DataTable.GetValue("Date fin prévue", j), "yyyyMMdd") & "' where ""U_Tache"" in( Select ""Code"" from ""@IXVINOR_TACHE"" where ""U_TacheSup""='" & StrClean(ZeGridTache.DataTable.GetValue("Groupe de taches", j).ToString) & "') And (case when ""U_FinDatePrev"" <'19500101' then '' else ""U_FinDatePrev"" end='' or ""U_FinDatePrev"" is null) and ""U_Dossier""='" & ZeDossier & "'")
                        ' The same rule applies to the actual end date.
                        oRecordSetTache.DoQuery("Update ""@IXVINOR_SUIVITACHE"" set ""U_FinDate""='" & Format(ZeGridTache.DataTable.GetValue("Date fin", j), "yyyyMMdd") & "' where ""U_Tache"" in( Select ""Code"" from ""@IXVINOR_TACHE"" where ""U_TacheSup""='" & StrClean(ZeGridTache.DataTable.GetValue("Groupe de taches", j).ToString) & "') And (case when ""U_FinDate"" <'19500101' then '' else ""U_FinDate"" end='' or ""U_FinDate"" is null) and ""U_Dossier""='" & ZeDossier & "'")
                        ' Status is pushed down only when the group has one, and only onto
                        ' sub-tasks that have no status or a status whose @IXVINOR_TACHESTATUS
                        ' entry has U_Retard = 'Y'.
                        oRecordSetTache.DoQuery("Update ""@IXVINOR_SUIVITACHE"" set ""U_Status""='" & StrClean(ZeGridTache.DataTable.GetValue("Statut", j).ToString) & "' where '" & StrClean(ZeGridTache.DataTable.GetValue("Statut", j).ToString) & "'<>'' and ""U_Tache"" in( Select ""Code"" from ""@IXVINOR_TACHE"" where ""U_TacheSup""='" & StrClean(ZeGridTache.DataTable.GetValue("Groupe de taches", j).ToString) & "') And (""U_Status"" ='' or ""U_Status"" is null or ""U_Status"" in (Select ""Code"" from ""@IXVINOR_TACHESTATUS"" where ""U_Retard""='Y')) and ""U_Dossier""='" & ZeDossier & "'")
                    End If
                Next
            End If
            Return True
        Catch ex As Exception
            LogError("frmDossier.SaveSuivi", ex)
        End Try
    End Function
    ''' <summary>
    ''' Convertit une valeur de la grille en littéral numérique SQL
    ''' </summary>
    Private Function SqlNumber(pValue As Object) As String
        ' The value is converted with the invariant culture in both directions, so the literal
        ' always uses a dot: 2.5 becomes "2.5", never "2,5", which SQL would read as two values.
        ' Nothing becomes 0, while a blank or non-numeric string throws an exception, which
        ' SaveSuivi catches.
        Return Convert.ToDecimal(pValue, System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture)
    End Function
    ''' <summary>
    ''' Vérifie la cohérence de date en fonction de la ligne en cours de modification
    ''' </summary>
    ''' <param name="row"></param>
    Private Sub checkDate(row As Integer)
        ' Any error is swallowed, leaving the grid as it stood at that point.
        Try
            ' The checks run only when the SousTache or Retard user data source is "Y"; otherwise
            ' the grid is left untouched.
            If SboUserDataSources.Item("SousTache").ValueEx <> "Y" And SboUserDataSources.Item("Retard").ValueEx <> "Y" Then Exit Sub
            ' The incoming index is a grid row and is mapped to its data table row, which can
            ' differ from the grid row.
            row = ZeGridTache.GetDataTableRowIndex(row)
            Dim dateDeb As DateTime = ZeGridTache.DataTable.GetValue("Date début", row)
            Dim datePrev As DateTime = ZeGridTache.DataTable.GetValue("Date fin prévue", row)
            Dim dateFin As DateTime = ZeGridTache.DataTable.GetValue("Date fin", row)
            ' A date before 1900 counts as unset and is not checked. A set end date earlier than
            ' the start is blanked and a status-bar error is shown; a start on day 10 and an end
            ' on day 8 clears the end.
            If Not ZeGridTache.DataTable.GetValue("Date fin", row) < #1/1/1900# And dateDeb > dateFin Then
                ZeGridTache.DataTable.SetValue("Date fin", row, "")
                SBOapp.SetStatusBarMessage("La date de début doit être inférieure à la date de fin", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            End If
            ' The planned end date is checked separately under the same rule, so one call can
            ' clear both dates.
            If Not ZeGridTache.DataTable.GetValue("Date fin prévue", row) < #1/1/1900# And dateDeb > datePrev Then
                ZeGridTache.DataTable.SetValue("Date fin prévue", row, "")
                SBOapp.SetStatusBarMessage("La date de début doit être inférieure à la date de fin prévue", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Supprime les lignes sélectionnée de la grille Tache
    ''' </summary>
    Private Sub RemoveTache()
        Dim oRecordSetTache As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        'Si le modèle Recettes de tâches est utilisé, on teste si une ligne groupe de tâches est sélectionnée -> suppression des tâches comprises
        If ZeGridTache.DataTable.Columns.Item(0).Name = "Groupe de taches" Then
            ' Only the first selected row is handled, even when several are selected.
            If ZeGridTache.Rows.SelectedRows.Count <> 0 Then
                Dim reponse As Integer
                reponse = SBOapp.MessageBox("La suppression de la tâche supprimera également l'ensemble des sous-tâches associés. Confirmer?", 1, "Oui", "Non")
                ' MessageBox returns the number of the clicked button, so 2 is "Non"; any other
                ' result goes ahead with the deletion.
                If reponse <> 2 Then
                    ' For the dossier held in the CodeDos data source, this deletes the group's
                    ' own row and every row whose task has this group as U_TacheSup.
                    oRecordSetTache.DoQuery("Delete From ""@IXVINOR_SUIVITACHE"" where ""U_Dossier""='" & Replace(SboUserDataSources.Item("CodeDos").ValueEx, "'", "''") & "' and ""U_Tache"" in (Select ""Code"" from ""@IXVINOR_TACHE"" where ""Code""='" & Replace(CStr(ZeGridTache.DataTable.GetValue("Groupe de taches", ZeGridTache.GetDataTableRowIndex(ZeGridTache.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder)))), "'", "''") & "' or ""U_TacheSup""='" & Replace(CStr(ZeGridTache.DataTable.GetValue("Groupe de taches", ZeGridTache.GetDataTableRowIndex(ZeGridTache.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder)))), "'", "''") & "')")
                    ZeGridTache.DataTable.Rows.Remove(ZeGridTache.GetDataTableRowIndex(ZeGridTache.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder)))
                    ' SaveSuivi then rewrites the remaining group rows before the grid is
                    ' reloaded. Because SaveSuivi is not forced, a grid emptied by this removal
                    ' skips the rewrite.
                    SaveSuivi()
                    LoadSuivi("")
                End If
            End If

            'Cas d'un modèle standard
        Else
            ' In standard mode only a leaf row, not a grouping header, is deleted, by its Code,
            ' from both the table and the grid; no confirmation is asked and SaveSuivi is not
            ' called.
            If ZeGridTache.Rows.IsLeaf(ZeGridTache.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder)) Then
                oRecordSetTache.DoQuery("Delete From ""@IXVINOR_SUIVITACHE"" where ""Code""='" & Replace(CStr(ZeGridTache.DataTable.GetValue("Code", ZeGridTache.GetDataTableRowIndex(ZeGridTache.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder)))), "'", "''") & "' ")
                ZeGridTache.DataTable.Rows.Remove(ZeGridTache.GetDataTableRowIndex(ZeGridTache.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder)))
            End If
        End If

    End Sub

#End Region

End Class
