' Drives a purchase-invoice assistant form in the SAP Business One client. One grid lists
' documents of the chosen type (orders or goods receipts) for an optional business partner, and
' the other lists every file found under the configured scan folder. Load builds the form and
' fills both grids through LoadSelect and LoadFiles; itemEvent reruns them when the type, the
' partner or the refresh buttons change. GenereDoc builds one purchase-invoice draft from the open
' lines and expenses of the selected documents, attaches copies of the selected files and opens
' the draft. Only when the attachment step succeeds does it delete the source files and reload the
' file grid. All members are shared, so state such as the Loading flag is common to every open
' instance.
Imports IXVINOR_SBOClass
Imports IXVINOR_ClassLib.Objets
Imports SD_One_Tools

Public Class frmAssistantFactAchPJ
    ''' <summary>
    ''' Incremented on each Load and appended to the form UID prefix, so several assistant windows
    ''' can be open at once with distinct UIDs; it starts at 1, so the first form's UID ends in 1.
    ''' </summary>
    Private Shared frmAssistantFactAchPJ_Count As Integer = 1
    ''' <summary>
    ''' Set while Load builds a form so that FormResize ignores resize events raised before the
    ''' layout is ready; shared by all instances.
    ''' </summary>
    Private Shared Loading As Boolean = False
    Public Shared Sub Load()
        ' When SBOTools.IsB1HVersion reports true, a status-bar message is shown and no form is
        ' created.
        If SBOTools.IsB1HVersion Then
            SBOTools.SetStatusBarMessage("Cette fonctionalité n'est pas disponible sur cette version", SAPbouiCOM.BoMessageTime.bmt_Short, True)
            Return
        End If
        Dim xmlDoc As New Xml.XmlDocument
        Try
            Loading = True
            Dim lFormUID As String = "IXVINOR_FAPJ" & frmAssistantFactAchPJ_Count.ToString
            frmAssistantFactAchPJ_Count += 1
            ' The SRF definition is loaded and its form uid is rewritten to the unique value
            ' before LoadBatchActions, so each instance is created under its own UID.
            xmlDoc = SBOTools.LoadAndCleanSRF(AppPath & "frmAssistantFactAchPJ.srf")
            xmlDoc.SelectSingleNode("/Application/forms/action/form/@uid").Value = lFormUID
            SBOapp.LoadBatchActions(xmlDoc.InnerXml)
            ' Restores the settings that beforeItemEvent saves with FormSaveSettings when a form
            ' closes.
            SBOTools.FormLoadSettings("SD-One", lFormUID)
            Dim oForm As SAPbouiCOM.Form = SBOforms.Item(lFormUID)

            oForm.Freeze(True)
            oForm.SupportedModes = SAPbouiCOM.BoFormMode.fm_OK_MODE
            ' 22 and 20 are the object type codes of these document kinds, the same numbers that
            ' GetBusinessObject and OpenForm take later through DocType.
            CType(oForm.Items.Item("cTypeDoc").Specific, SAPbouiCOM.ComboBox).ValidValues.Add("22", "Commandes")
            CType(oForm.Items.Item("cTypeDoc").Specific, SAPbouiCOM.ComboBox).ValidValues.Add("20", "Entrée de marchandises")

            ' Restricts the business partner choose-from-list to records whose CardType is S, the
            ' supplier type.
            Dim oCons As SAPbouiCOM.Conditions = SBOapp.CreateObject(SAPbouiCOM.BoCreatableObjectType.cot_Conditions)
            Dim oCon As SAPbouiCOM.Condition
            oCon = oCons.Add()
            oCon.Alias = "CardType"
            oCon.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL
            oCon.CondVal = "S"
            oForm.ChooseFromLists.Item("CFL_OCRD").SetConditions(oCons)

            oForm.Freeze(False)

            ' Grids are filled while Loading is still True, then Loading is cleared and FormResize
            ' is called once explicitly to lay out the form against its final client size.
            LoadSelect(lFormUID)
            LoadFiles(lFormUID)
            Loading = False
            FormResize(lFormUID)
        Catch ex As Exception
            LogError("frmAssistantFactAchPJ.Load", ex, "")
        End Try
    End Sub
    Public Shared Sub beforeItemEvent(ByVal pFormUID As String, ByVal pEvent As SAPbouiCOM.ItemEvent, ByRef pbubbleevent As Boolean)
        Try
            ' Clicks on a column header (Row = -1) of either grid are cancelled before the client
            ' handles them; row clicks pass on to itemEvent.
            If pEvent.EventType = SAPbouiCOM.BoEventTypes.et_CLICK And pEvent.Row = -1 Then
                If pEvent.ItemUID = "ZeScans" Then
                    pbubbleevent = False
                End If
                If pEvent.ItemUID = "ZeDocs" Then
                    pbubbleevent = False
                End If
            End If
            ' Settings are saved before the form closes, while its items still exist, so the next
            ' Load can restore them.
            If pEvent.EventType = SAPbouiCOM.BoEventTypes.et_FORM_CLOSE Then
                SBOTools.FormSaveSettings("SD-One", pFormUID)
            End If
        Catch ex As Exception
            LogError("frmAssistantFactAchPJ.beforeitemevent", ex, "")
        End Try

    End Sub
    Public Shared Sub itemEvent(ByVal pFormUID As String, ByVal pEvent As SAPbouiCOM.ItemEvent)
        Try
            If pEvent.EventType = SAPbouiCOM.BoEventTypes.et_COMBO_SELECT Then
                If pEvent.ItemUID = "cTypeDoc" Then
                    LoadSelect(pFormUID)
                End If
            End If
            If pEvent.EventType = SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST Then
                Dim lChooseFromListEvent As SAPbouiCOM.ChooseFromListEvent
                lChooseFromListEvent = pEvent

                ' An empty or cancelled choice clears CardCode; otherwise the first column of the
                ' first chosen row is stored. Either way the document grid is requeried so it
                ' follows the partner filter.
                If lChooseFromListEvent.SelectedObjects Is Nothing OrElse lChooseFromListEvent.SelectedObjects.Rows.Count = 0 Then
                    SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("CardCode").ValueEx = ""
                Else
                    SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("CardCode").ValueEx = lChooseFromListEvent.SelectedObjects.GetValue(0, 0)
                End If
                LoadSelect(pFormUID)
            End If
            If pEvent.EventType = SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK AndAlso pEvent.Row >= 0 Then
                If pEvent.ItemUID = "ZeDocs" Then
                    ' Opens the standard form for the selected document type, keyed by the hidden
                    ' DocEntry of the double-clicked row.
                    SBOapp.OpenForm(CInt(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DocType").ValueEx), Nothing, CType(CType(SBOforms.Item(pFormUID).Items.Item("ZeDocs").Specific, SAPbouiCOM.Grid).Columns.Item("DocEntry"), Object).gettext(pEvent.Row))
                End If
                If pEvent.ItemUID = "ZeScans" Then
                    ' Fichier holds the full path built by ScanDir, so Process.Start opens the
                    ' file with the application associated with its extension.
                    Process.Start(CType(CType(SBOforms.Item(pFormUID).Items.Item("ZeScans").Specific, SAPbouiCOM.Grid).Columns.Item("Fichier"), Object).gettext(pEvent.Row))
                End If
            End If
            If pEvent.EventType = SAPbouiCOM.BoEventTypes.et_CLICK And pEvent.Row >= 0 Then
                Dim lMatrix As SAPbouiCOM.Grid
                If pEvent.ItemUID = "ZeDocs" Then
                    lMatrix = CType(SBOforms.Item(pFormUID).Items.Item("ZeDocs").Specific, SAPbouiCOM.Grid)
                    ' Row clicks are passed to SelectGridRow so that GenereDoc can later read
                    ' Rows.SelectedRows; both grids are single-select, as set in LoadSelect and
                    ' LoadFiles.
                    SBOTools.SelectGridRow(lMatrix, pEvent)
                End If
                If pEvent.ItemUID = "ZeScans" Then
                    lMatrix = CType(SBOforms.Item(pFormUID).Items.Item("ZeScans").Specific, SAPbouiCOM.Grid)
                    SBOTools.SelectGridRow(lMatrix, pEvent)
                End If
            End If
            If pEvent.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED Then
                ' bActDoc and bActScan refresh the two grids independently; bGenere runs the whole
                ' generation.
                If pEvent.ItemUID = "bActDoc" Then LoadSelect(pFormUID)
                If pEvent.ItemUID = "bActScan" Then LoadFiles(pFormUID)
                If pEvent.ItemUID = "bGenere" Then GenereDoc(pFormUID)
            End If
            If pEvent.EventType = SAPbouiCOM.BoEventTypes.et_FORM_RESIZE Then
                FormResize(pFormUID)
            End If
        Catch ex As Exception
            LogError("frmAssistantFactAchPJ.itemEvent", ex, "")
        End Try
    End Sub
    Private Shared Sub FormResize(ByVal pformUID As String)
        Try
            ' Skipped during Load, which calls this itself once Loading is cleared.
            If Loading Then Return
            Dim oForm As SAPbouiCOM.Form = SBOforms.Item(pformUID)
            Dim lHeight As Integer = oForm.ClientHeight
            ' The two grids split the height left after 64 units above and 55 below, minus 10
            ' each; the division yields a Double that is rounded back into the Integer. For a
            ' client area of 599 by 800: 599 - 64 - 55 = 480, then 480 / 2 - 10 = 230. Each grid
            ' is then 230 high and 770 wide, ZeScans starts at 324, bActScan at 304 and item 7 at
            ' 309.
            lHeight = lHeight - 64 - 55
            lHeight = lHeight / 2 - 10
            Dim lWidth As Integer = oForm.ClientWidth
            lWidth = lWidth - 30
            oForm.Items.Item("ZeDocs").Height = lHeight
            oForm.Items.Item("ZeDocs").Width = lWidth

            oForm.Items.Item("ZeScans").Top = lHeight + 64 + 30
            oForm.Items.Item("ZeScans").Height = lHeight
            oForm.Items.Item("ZeScans").Width = lWidth

            oForm.Items.Item("bActScan").Top = lHeight + 64 + 10
            ' Only the vertical position of bActScan follows the first grid; horizontally it stays
            ' aligned with bActDoc.
            oForm.Items.Item("bActScan").Left = oForm.Items.Item("bActDoc").Left

            oForm.Items.Item("7").Top = lHeight + 64 + 15
        Catch ex As Exception
            LogError("frmAssistantFactAchPJ.FormResize", ex, "")
        End Try

    End Sub
    Private Shared Sub LoadSelect(ByVal pformUID As String)
        ' Freeze sits outside the Try, so the Freeze(False) at the end still runs when the query
        ' fails, because the Catch swallows the exception.
        SBOforms.Item(pformUID).Freeze(True)
        Try
            Dim Mtx As SAPbouiCOM.Grid = CType(SBOforms.Item(pformUID).Items.Item("ZeDocs").Specific, SAPbouiCOM.Grid)
            Mtx.SelectionMode = SAPbouiCOM.BoMatrixSelect.ms_Single

            ' The view function takes the document type and the partner code; only CardCode goes
            ' through StrClean, and the rows returned depend entirely on that database object.
            Mtx.DataTable.ExecuteQuery("SELECT * FROM ""IXVINOR_SD1_vwAssAchPJ""('" & SBOforms.Item(pformUID).DataSources.UserDataSources.Item("DocType").ValueEx & "', '" & StrClean(SBOforms.Item(pformUID).DataSources.UserDataSources.Item("CardCode").ValueEx) & "')")
            SBOTools.UI.Grid.EditableAllColumns(Mtx, False)
            SBOTools.SetRightJustifiedColumns(Mtx)
            ' DocEntry is hidden but stays in the data table, where the double-click handler and
            ' GenereDoc read it.
            Mtx.Columns.Item("DocEntry").Visible = False
            ' A first row whose DocEntry is 0 is treated as no result and removed, so the grid
            ' shows no placeholder row.
            If Mtx.DataTable.GetValue("DocEntry", 0) = 0 Then Mtx.DataTable.Rows.Clear()
        Catch ex As Exception
            LogError("frmAssistantFactAchPJ.LoadSelect", ex, "")
        End Try
        SBOforms.Item(pformUID).Freeze(False)
    End Sub
    Private Shared Sub LoadFiles(ByVal pFormUID As String)
        SBOforms.Item(pFormUID).Freeze(True)
        Try
            Dim Mtx As SAPbouiCOM.Grid = CType(SBOforms.Item(pFormUID).Items.Item("ZeScans").Specific, SAPbouiCOM.Grid)
            Mtx.SelectionMode = SAPbouiCOM.BoMatrixSelect.ms_Single
            ' This query returns no rows (WHERE 1 = 2) and only fixes the four column names and
            ' types. ScanDir appends the file rows to it as UNION ALL branches, so their order
            ' must match: full path, name without extension, extension, folder.
            Dim DefaultReq As String = TransformReqForCompatibility("SELECT CAST('' AS NVARCHAR(4000)) AS ""Fichier"", CAST('' AS NVARCHAR(4000)) AS ""Nom du fichier"", CAST('' AS NVARCHAR(50)) AS ""extension"", CAST('' AS NCLOB) AS ""Rep"" FROM DUMMY WHERE 1 = 2", False, True, True)

            Dim RepScan As String = clsParamGeneraux.RepScan
            ' With no scan folder configured, the grid keeps only the empty column layout.
            If RepScan <> "" Then DefaultReq &= ScanDir(RepScan)

            ' ORDER BY 1 sorts the listing by full path.
            Mtx.DataTable.ExecuteQuery(DefaultReq & " ORDER BY 1")

            SBOTools.UI.Grid.EditableAllColumns(Mtx, False)

            ' Uses the same empty-result rule as LoadSelect, keyed on an empty Fichier.
            If Mtx.DataTable.GetValue("Fichier", 0) = "" Then Mtx.DataTable.Rows.Clear()
            ' Hidden columns stay in the data table; GenereDoc builds the attachment names from
            ' Nom du fichier and extension.
            Mtx.Columns.Item("Nom du fichier").Visible = False
            Mtx.Columns.Item("extension").Visible = False
            Mtx.Columns.Item("Rep").Visible = False
            Mtx.AutoResizeColumns()

        Catch ex As Exception
            LogError("frmAssistantFactAchPJ.LoadFiles", ex, "")
        End Try
        SBOforms.Item(pFormUID).Freeze(False)
    End Sub
    ''' <summary>
    ''' Walks parentDir recursively and returns one UNION ALL SELECT fragment per file, each passed
    ''' through StrClean: the full path, the name without extension, the extension with its leading
    ''' dot, and the folder holding the file. The files of a folder come before those of its
    ''' subfolders. For a folder holding a.pdf and a subfolder holding b.pdf, the result is two
    ''' fragments, and the second carries the subfolder as its last value.
    ''' </summary>
    Private Shared Function ScanDir(ByVal parentDir As String) As String
        Dim di As New IO.DirectoryInfo(parentDir)
        Dim RetourReq As String = ""
        For i As Integer = 0 To di.GetFiles().Length - 1
            RetourReq = RetourReq & " UNION ALL SELECT '" _
                                  & StrClean(di.GetFiles()(i).FullName) _
                                  & "', '" _
                                  & StrClean(IO.Path.GetFileNameWithoutExtension(di.GetFiles()(i).Name)) _
                                  & "', '" _
                                  & StrClean(di.GetFiles()(i).Extension) _
                                  & "' AS ""extension"", '" _
                                  & StrClean(parentDir) _
                                  & "' AS ""rep"""
        Next
        For i As Integer = 0 To di.GetDirectories().Length - 1
            RetourReq = RetourReq & ScanDir(di.GetDirectories()(i).FullName)
        Next
        ' Each recursion level passes its text through TransformReqForCompatibility, so nested
        ' fragments are transformed again by the caller's call.
        Return TransformReqForCompatibility(RetourReq, False, False, True)
    End Function

    Private Shared Sub GenereDoc(ByVal pformUID As String)
        Try
            Dim oGrid As SAPbouiCOM.Grid = CType(SBOforms.Item(pformUID).Items.Item("ZeDocs").Specific, SAPbouiCOM.Grid)
            Dim oGridPJ As SAPbouiCOM.Grid = CType(SBOforms.Item(pformUID).Items.Item("ZeScans").Specific, SAPbouiCOM.Grid)
            ' Both grids need at least one selected row; otherwise nothing is created.
            If oGrid.Rows.SelectedRows.Count = 0 OrElse oGridPJ.Rows.SelectedRows.Count = 0 Then
                SBOapp.MessageBox("Veuillez sélectionner au moins un document et un fichier pour la génération.", , "Ok")
                Exit Sub
            End If
            Dim oDocType As Integer = CInt(SBOforms.Item(pformUID).DataSources.UserDataSources.Item("DocType").ValueEx)
            Dim oRecNew As SAPbobsCOM.Documents = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oDrafts)
            Dim lLineCount As Integer = 0
            Dim lExpCount As Integer = 0
            ' DocObjectCode makes the draft a purchase invoice, so Add stores a draft, not a
            ' posted invoice.
            oRecNew.DocObjectCode = SAPbobsCOM.BoObjectTypes.oPurchaseInvoices

            Dim VDocEntry As Integer


            For Seldoc As Integer = 0 To oGrid.Rows.SelectedRows.Count - 1
                Dim oRec As SAPbobsCOM.Documents = SBOcomp.GetBusinessObject(oDocType)
                ' Selected rows are read in row order and mapped through GetDataTableRowIndex, so
                ' the right DocEntry is read even if the display order differs from the data
                ' table.
                Dim Line As Integer = oGrid.GetDataTableRowIndex(oGrid.Rows.SelectedRows.Item(Seldoc, SAPbouiCOM.BoOrderType.ot_RowOrder))
                If oRec.GetByKey(CInt(oGrid.DataTable.GetValue("DocEntry", Line))) Then
                    ' Header data (partner, today's posting and document dates, user fields) comes
                    ' only from the first selected row, and only if that document loads.
                    If Seldoc = 0 Then
                        'copie Des info documents
                        oRecNew.CardCode = oRec.CardCode
                        oRecNew.DocDate = Now
                        oRecNew.TaxDate = Now

                        SBOTools.DI.UserFieldsCopy(oRec, oRecNew)

                    End If
                    For i = 0 To oRec.Lines.Count - 1
                        oRec.Lines.SetCurrentLine(i)
                        ' Only lines that are not closed are copied, each linked to its source
                        ' through BaseEntry, BaseType and BaseLine and given the remaining open
                        ' quantity. A new Documents object already holds one line, so Add runs
                        ' only from the second copied line on. lLineCount spans all selected
                        ' documents, so later documents' lines follow earlier ones.
                        If oRec.Lines.LineStatus <> SAPbobsCOM.BoStatus.bost_Close Then
                            If lLineCount > 0 Then oRecNew.Lines.Add()
                            oRecNew.Lines.BaseEntry = oRec.DocEntry
                            oRecNew.Lines.BaseType = oRec.DocObjectCode
                            oRecNew.Lines.BaseLine = oRec.Lines.LineNum
                            oRecNew.Lines.Quantity = oRec.Lines.RemainingOpenQuantity
                            SBOTools.DI.UserFieldsCopy(oRec.Lines, oRecNew.Lines)
                            Dim oExpcount As Integer = 0
                            For j = 0 To oRec.Lines.Expenses.Count - 1
                                oRec.Lines.Expenses.SetCurrentLine(j)
                                If oRec.Lines.Expenses.ExpenseCode <> 0 Then
                                    ' oExpcount restarts for each line because each new line has
                                    ' its own expense collection with one initial entry.
                                    If oExpcount <> 0 Then oRecNew.Lines.Expenses.Add()
                                    oRecNew.Lines.Expenses.LineNumber = oRecNew.Lines.LineNum
                                    oRecNew.Lines.Expenses.BaseGroup = oRec.Lines.Expenses.GroupCode
                                    oRecNew.Lines.Expenses.GroupCode = oRec.Lines.Expenses.GroupCode
                                    ' Line expenses are prorated to the open part: an expense of
                                    ' 100 on a line of quantity 4 with 3 still open becomes 100 *
                                    ' (3 / 4) = 75.
                                    oRecNew.Lines.Expenses.LineTotal = oRec.Lines.Expenses.LineTotal * (oRec.Lines.RemainingOpenQuantity / oRec.Lines.Quantity)

                                    SBOTools.DI.UserFieldsCopy(oRec.Lines.Expenses, oRecNew.Lines.Expenses)
                                    oExpcount += 1
                                End If
                            Next
                            lLineCount += 1
                        End If
                    Next
                    For i = 0 To oRec.Expenses.Count - 1
                        oRec.Expenses.SetCurrentLine(i)
                        ' Document-level expenses are copied in full when open (Status False) and
                        ' with a nonzero code, linked to the source document and line; lExpCount
                        ' spans all selected documents, like lLineCount.
                        If oRec.Expenses.Status = False AndAlso oRec.Expenses.ExpenseCode <> 0 Then
                            If lExpCount <> 0 Then oRecNew.Expenses.Add()
                            lExpCount += 1
                            oRecNew.Expenses.BaseDocEntry = oRec.DocEntry
                            oRecNew.Expenses.BaseDocLine = oRec.Expenses.LineNum
                            oRecNew.Expenses.BaseDocType = oRec.DocObjectCode
                            oRecNew.Expenses.LineTotal = oRec.Expenses.LineTotal
                        End If
                    Next

                End If
            Next

            Dim PJAttach As Boolean = False
            Dim StrError As String = ""
            ' If the draft cannot be added, the error text is shown and no file is copied or
            ' deleted.
            If oRecNew.Add <> 0 Then
                SBOTools.SetStatusBarMessage("SD-One : GenereDoc : erreur a la création de la facture(" & SBOcomp.GetLastErrorDescription & ")", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                Exit Sub
            Else
                ' GetNewObjectKey gives the key of the draft just added; it is reloaded so that
                ' Update can later set AttachmentEntry on it.
                If oRecNew.GetByKey(SBOcomp.GetNewObjectKey()) Then
                    VDocEntry = oRecNew.DocEntry
                    Dim oAttachments2 As SAPbobsCOM.Attachments2 = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oAttachments2)
                    Dim Lines As SAPbobsCOM.Attachments2_Lines = oAttachments2.Lines
                    For Seldoc As Integer = 0 To oGridPJ.Rows.SelectedRows.Count - 1
                        Dim Line As Integer = oGridPJ.GetDataTableRowIndex(oGridPJ.Rows.SelectedRows.Item(Seldoc, SAPbouiCOM.BoOrderType.ot_RowOrder))
                        If Seldoc <> 0 Then Lines.Add()
                        ' Each selected file is copied into the temp folder under its base name, a
                        ' minute-precision timestamp and its extension without the dot, because
                        ' Attachments2 reads the file from SourcePath by FileName and
                        ' FileExtension. An earlier temp file with the same name is overwritten.
                        Lines.FileName = oGridPJ.DataTable.GetValue("Nom du fichier", Line) + "_" + Format(Now, "yyyyMMddHHmm")
                        Lines.FileExtension = oGridPJ.DataTable.GetValue("extension", Line).replace(".", "")
                        Lines.SourcePath = My.Computer.FileSystem.SpecialDirectories.Temp
                        IO.File.Copy(oGridPJ.DataTable.GetValue("Fichier", Line), My.Computer.FileSystem.SpecialDirectories.Temp & "\" & Lines.FileName & "." & Lines.FileExtension, True)
                    Next
                    ' The attachment entry is created first, then its key is written to the draft
                    ' and Update saves the link; PJAttach becomes True only when both steps
                    ' succeed.
                    If oAttachments2.Add() <> 0 Then
                        SBOTools.SetStatusBarMessage("SD-One : GenereDoc : erreur a la création de la pièce jointe (" & SBOcomp.GetLastErrorDescription & ")", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                    Else
                        oRecNew.AttachmentEntry = SBOcomp.GetNewObjectKey()
                        If oRecNew.Update <> 0 Then
                            SBOTools.SetStatusBarMessage("SD-One : GenereDoc : erreur a l'intégration des fichiers sélectionner (" & SBOcomp.GetLastErrorDescription & ")", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        Else
                            PJAttach = True
                        End If
                    End If
                End If
            End If
            ' The draft form opens on every path that reaches here, including when the attachments
            ' failed.
            SBOapp.OpenForm(SAPbouiCOM.BoFormObjectEnum.fo_Drafts, , VDocEntry)

            If PJAttach = False Then
                SBOapp.MessageBox("La facture a été créée, mais il a été impossible de lui ajouter les pièces jointes. " & vbCrLf & StrError, , "Ok")
            Else
                ' Source scan files are deleted only after a successful attachment, and the file
                ' grid is then rebuilt so the deleted files disappear from it.
                For Seldoc As Integer = 0 To oGridPJ.Rows.SelectedRows.Count - 1
                    Dim Line As Integer = oGridPJ.GetDataTableRowIndex(oGridPJ.Rows.SelectedRows.Item(Seldoc, SAPbouiCOM.BoOrderType.ot_RowOrder))
                    IO.File.Delete(oGridPJ.DataTable.GetValue("Fichier", Line))
                Next
                LoadFiles(pformUID)
                SBOapp.MessageBox("La facture a été créée avec succes en préenregistré ", , "Ok")
            End If
        Catch ex As Exception
            LogError("frmAssistantFactAchPJ.GenereDoc", ex, "")
        End Try
    End Sub
End Class
