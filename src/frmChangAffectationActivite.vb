' Lists orders whose lines carry linked activities and have an open invoice with isIns = 'Y' based
' on the same order line and Dossier. It then moves the selected activities' links from the order
' to that invoice. load first counts the matching pairs with commandesExistantes, then opens a
' uniquely named form from the SRF file and fills the grCmd grid through loadCommandes.
' beforeItemEvent opens the order or invoice behind a link cell, and itemEvent toggles row
' selection through GridSelect on clicks. On bAff, itemEvent runs changementAffectationActivites
' and then closes the form. All members are Shared, so the UID counter and lRetCode are common to
' every open copy of the form.
Imports System.Runtime.InteropServices
Imports SAPbobsCOM
Imports SAPbouiCOM
Imports IXVINOR_SBOClass.SBOTools

Partial Public Class frmChangAffectationActivite

    ''' <summary>
    ''' Holds a status value. load stores the pair count from commandesExistantes here, and
    ''' changementAffectationActivites overwrites it with each Update return code.
    ''' </summary>
    Private Shared lRetCode As Integer = 0
    ''' <summary>
    ''' Counter appended to the form UID so every opened screen gets its own UID, e.g.
    ''' IXVINOR_CAAD0, then IXVINOR_CAAD1.
    ''' </summary>
    Private Shared IXVINOR_Num As Integer = 0

    Public Shared Sub load()

        ' On the version flagged by IsB1HVersion, the screen stops here, before any query runs or
        ' any form is created.
        If IsB1HVersion Then
            SetStatusBarMessage("Cette fonctionalité n'est pas disponible sur cette version", BoMessageTime.bmt_Short, True)
            Exit Sub
        End If

        Dim oXmlDoc As New Xml.XmlDocument
        Dim sFormUID As String
        sFormUID = String.Empty

        Try

            ' If commandesExistantes fails, it reports the error itself and then returns its
            ' default 0. The user then sees the same no-data message box as when nothing matches.
            lRetCode = commandesExistantes()

            If lRetCode = 0 Then
                SBOapp.MessageBox("Il n'y a pas de facture de prépaiement liée à une commande ayant des activités affectectés.", 1, "Ok")
                Exit Sub
            End If

            ' The counter only grows, so a closed form never gives its number back.
            sFormUID = "IXVINOR_CAAD" + IXVINOR_Num.ToString
            IXVINOR_Num += 1

            oXmlDoc = LoadAndCleanSRF(AppPath & "frmChangAffectationActivite.srf")
            ' The form UID inside the SRF is replaced before loading. This way the batch always
            ' creates a new form under sFormUID, and SBOforms.Item can find it right after.
            oXmlDoc.SelectSingleNode("/Application/forms/action/form/@uid").Value = sFormUID
            SBOapp.LoadBatchActions(oXmlDoc.InnerXml)

            Dim oForm As SAPbouiCOM.Form = SBOforms.Item(sFormUID)
            ' Find, Add and record navigation are turned off, because the form has no records of
            ' its own to browse or add; the grid is filled from a query.
            oForm.EnableMenu("1281", False) 'Rechercher
            oForm.EnableMenu("1291", False) 'Dernier Enregistrement
            oForm.EnableMenu("1282", False) 'Ajouter
            oForm.EnableMenu("1289", False) 'Précédent
            oForm.EnableMenu("1290", False) 'Premier Enregistrement
            oForm.EnableMenu("1288", False) 'Enregistrement suivant

            Dim oWait As New IXVINOR_Waiter.clsWaiter
            oWait.Show("Liste des commandes en cours." & vbCrLf & "Merci de bien vouloir patienter...", "CC")

            '-----------------------------------------------
            'ceci pour les grilles
            '-----------------------------------------------
            SBOforms.Item(sFormUID).Freeze(True)
            ' Freeze suppresses redraws while the grid is filled. loadCommandes also freezes and
            ' unfreezes on its own, inside this outer pair.
            loadCommandes(sFormUID)
            SBOforms.Item(sFormUID).Freeze(False)
            oWait.Close()
            '-----------------------------------------------

        Catch ex As Exception
            SetStatusBarMessage("SD-One : frmChangAffectationActivite.Load : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", BoMessageTime.bmt_Long, True)
        End Try

    End Sub
    Public Shared Sub beforeItemEvent(ByVal sFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
        Try

            Select Case pEvent.EventType

                ' Only link arrows in grCmd are handled. Setting pBubbleEvent to False stops the
                ' default link handling, so the form opened here is the only one shown.
                Case BoEventTypes.et_MATRIX_LINK_PRESSED

                    Select Case pEvent.ItemUID

                        Case "grCmd"

                            Dim oGrid As SAPbouiCOM.Grid = SBOforms.Item(sFormUID).Items.Item(pEvent.ItemUID).Specific

                            Select Case pEvent.ColUID

                                Case "Commande"
                                    pBubbleEvent = False
                                    ' The cell holds a DocNum. Object type "17" is the order code
                                    ' that the queries use as BaseType, and "13" is the invoice
                                    ' code that changementAffectationActivites writes.
                                    SBOapp.OpenForm(BoFormObjectEnum.fo_Order, "", GetObjectKeyFromStrings("17", CStr(oGrid.DataTable.GetValue(pEvent.ColUID, pEvent.Row))))

                                Case "Facture de prépaiement"
                                    pBubbleEvent = False
                                    SBOapp.OpenForm(BoFormObjectEnum.fo_Invoice, "", GetObjectKeyFromStrings("13", CStr(oGrid.DataTable.GetValue(pEvent.ColUID, pEvent.Row))))

                            End Select

                    End Select

            End Select

        Catch ex As Exception
            SetStatusBarMessage("SD-One : frmChangAffectationActivite.beforeItemEvent : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", BoMessageTime.bmt_Long, True)
        End Try
    End Sub
    Public Shared Sub itemEvent(ByVal sFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent)
        Try

            Dim oForm As SAPbouiCOM.Form = SBOapp.Forms.Item(sFormUID)


            Select Case pEvent.EventType
                '---------------------------------------------- ITEM PRESSED -----------------------------
                Case BoEventTypes.et_ITEM_PRESSED
                    Select Case pEvent.ItemUID
                        Case "bAnn"
                            oForm.Close()

                        Case "bAff"
                            ' Assignment runs before Close. Errors inside
                            ' changementAffectationActivites are caught there, so the form still
                            ' closes even if processing stopped partway.
                            changementAffectationActivites(sFormUID)
                            oForm.Close()

                    End Select
                    '---------------------------------------- CLICK -----------------------------
                Case BoEventTypes.et_CLICK
                    Select Case pEvent.ItemUID

                        Case "grCmd"
                            ' Rows are toggled by hand because loadCommandes sets the grid's
                            ' SelectionMode to ms_None.
                            GridSelect(sFormUID, pEvent)

                    End Select

            End Select

        Catch ex As Exception
            SetStatusBarMessage("SD-One : frmChangAffectationActivite.itemEvent : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", BoMessageTime.bmt_Long, True)
        End Try
    End Sub

    '-----------------------------------------------------------------------------
    'Nombre de commandes ayant une facture de prépaiement ouverte
    '   et des activités affectées
    '-----------------------------------------------------------------------------
    Private Shared Function commandesExistantes() As Integer

        Dim oRecordSet As Recordset = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)

        Try

            ' Each row is a distinct (order DocNum, invoice DocNum) pair. The order line needs an
            ' open line, based on it with BaseType 17 and the same Dossier, on a non-closed
            ' invoice with isIns = 'Y'. It also needs an activity with LinkedObj '17', LinkedOrder
            ' equal to the order DocNum as text, and a matching line and Dossier. The FROM clause
            ' must stay identical to the one in loadCommandes so this count matches the grid rows.
            Dim sqlQuery As String = "SELECT DISTINCT" & _
                                        " Cmd.DocNum, Fac.DocNum" & _
                                     " FROM" & _
                                        " ORDR Cmd" & _
                                        " INNER JOIN RDR1 lCmd ON lCmd.DocEntry = Cmd.DocEntry" & _
                                        " INNER JOIN INV1 lFac ON lFac.BaseEntry = lCmd.DocEntry AND lFac.BaseLine = lCmd.LineNum AND lFac.BaseType = 17 AND lFac.U_IXVINOR_Dossier = lCmd.U_IXVINOR_Dossier AND lFac.LineStatus <> 'C'" & _
                                        " INNER JOIN OINV Fac ON Fac.DocEntry = lFac.DocEntry AND Fac.isIns = 'Y' AND Fac.DocStatus <> 'C'" & _
                                        " INNER JOIN OCLG Act ON Act.U_IXVINOR_LinkedObj = '17' AND Act.U_IXVINOR_LinkedOrder = CAST(Cmd.DocNum AS VARCHAR(20)) AND Act.U_IXVINOR_LinkOrdrL = lCmd.LineNum AND Act.U_IXVINOR_Dossier = lCmd.U_IXVINOR_Dossier"
            oRecordSet.DoQuery(sqlQuery)
            ' RecordCount is read before the reference is dropped. For example, one order billed
            ' on two such invoices counts as 2.
            Dim nRecordCount As Integer = oRecordSet.RecordCount
            oRecordSet = Nothing

            Return nRecordCount

        Catch ex As Exception
            oRecordSet = Nothing
            SetStatusBarMessage("SD-One : frmChangAffectationActivite.commandeExistante : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", BoMessageTime.bmt_Long, True)
        End Try

    End Function
    Private Shared Sub loadCommandes(ByRef sFormUID As String)

        Dim oRecordSet As Recordset = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)

        Try

            '---------------------------------------------- PATIENTEZ -----------------------------
            SBOforms.Item(sFormUID).Freeze(True)
            ' The column aliases become the grid's column UIDs, which beforeItemEvent and
            ' changementAffectationActivites read as "Commande" and "Facture de prépaiement".
            Dim sqlQuery As String = "SELECT DISTINCT" & _
                                        " Cmd.DocNum AS 'Commande', Fac.DocNum AS 'Facture de prépaiement'" & _
                                     " FROM" & _
                                        " ORDR Cmd" & _
                                        " INNER JOIN RDR1 lCmd ON lCmd.DocEntry = Cmd.DocEntry" & _
                                        " INNER JOIN INV1 lFac ON lFac.BaseEntry = lCmd.DocEntry AND lFac.BaseLine = lCmd.LineNum AND lFac.BaseType = 17 AND lFac.U_IXVINOR_Dossier = lCmd.U_IXVINOR_Dossier AND lFac.LineStatus <> 'C'" & _
                                        " INNER JOIN OINV Fac ON Fac.DocEntry = lFac.DocEntry AND Fac.isIns = 'Y' AND Fac.DocStatus <> 'C'" & _
                                        " INNER JOIN OCLG Act ON Act.U_IXVINOR_LinkedObj = '17' AND Act.U_IXVINOR_LinkedOrder = CAST(Cmd.DocNum AS VARCHAR(20)) AND Act.U_IXVINOR_LinkOrdrL = lCmd.LineNum AND Act.U_IXVINOR_Dossier = lCmd.U_IXVINOR_Dossier"
            oRecordSet.DoQuery(sqlQuery)

            ' The recordset only tests whether any rows exist. With zero rows, the grid is left
            ' untouched and empty.
            If oRecordSet.RecordCount = 0 Then
                '---------------------------------------------- FIN PATIENTEZ -----------------------------
                SBOforms.Item(sFormUID).Freeze(False)
                oRecordSet = Nothing
                Exit Sub
            End If

            Dim oGrid As SAPbouiCOM.Grid = SBOforms.Item(sFormUID).Items.Item("grCmd").Specific
            oGrid.SelectionMode = BoMatrixSelect.ms_None
            ' The grid runs the same SQL again through its own DataTable.
            oGrid.DataTable.ExecuteQuery(sqlQuery)

            initGridColonne(sFormUID, "grCmd")

            '---------------------------------------------- FIN PATIENTEZ -----------------------------
            SBOforms.Item(sFormUID).Freeze(False)

            oRecordSet = Nothing

        Catch ex As Exception
            oRecordSet = Nothing
            SetStatusBarMessage("SD-One : frmChangAffectationActivite.loadCommandes : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", BoMessageTime.bmt_Long, True)
        End Try

    End Sub

    Private Shared Sub GridSelect(ByVal sFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent)
        Try

            Dim oGrid As SAPbouiCOM.Grid = SBOforms.Item(sFormUID).Items.Item(pEvent.ItemUID).Specific

            ' The clicked row is toggled in SelectedRows. When nothing is selected yet, it is
            ' simply added.
            If oGrid.Rows.SelectedRows.Count = 0 Then
                oGrid.Rows.SelectedRows.Add(pEvent.Row)
            Else

                ' SelectedRows is scanned in selection order until the clicked row is found or the
                ' last index is reached. For example, with rows 2 and 5 selected, clicking 5 stops
                ' at i = 1 and removes it. Clicking 7 also ends at i = 1, but with nRow = 5, so 7
                ' is added.
                Dim i As Integer = 0
                Dim nRow As Object = oGrid.Rows.SelectedRows.Item(i, BoOrderType.ot_SelectionOrder)
                While nRow <> pEvent.Row And i < oGrid.Rows.SelectedRows.Count - 1
                    i += 1
                    nRow = oGrid.Rows.SelectedRows.Item(i, BoOrderType.ot_SelectionOrder)
                End While

                If nRow = pEvent.Row Then
                    oGrid.Rows.SelectedRows.Remove(CInt(nRow))
                Else
                    oGrid.Rows.SelectedRows.Add(pEvent.Row)
                End If

            End If

        Catch ex As Exception
            SetStatusBarMessage("SD-One : frmChangAffectationActivite.GridSelect : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", BoMessageTime.bmt_Long, True)
        End Try
    End Sub

    Private Shared Sub changementAffectationActivites(ByRef sFormUID As String)
        Dim oRecordSet As Recordset = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
        Try

            Dim oGrid As SAPbouiCOM.Grid = SBOforms.Item(sFormUID).Items.Item("grCmd").Specific
            Dim oSelectedRows As SelectedRows = oGrid.Rows.SelectedRows

            Dim sqlQuery As String = ""

            ' Rows are processed in selection order. An activity matches every open invoice line
            ' of its order line, but once processed its LinkedObj becomes '13'. Later rows for the
            ' same order then no longer find it, so the first selected invoice row wins.
            For i As Integer = 0 To oSelectedRows.Count - 1

                ' Only the two DocNum values from the grid identify the pair. The DocEntry and
                ' line numbers come from the query.
                Dim sCmd As String = CStr(oGrid.DataTable.GetValue("Commande", oSelectedRows.Item(i, BoOrderType.ot_SelectionOrder)))

                ' The row's order and invoice filter the activities, with the listing's case
                ' condition. They are compared as integers, so CInt throws if a cell is not numeric.
                sqlQuery = "SELECT" & _
                                " Act.ClgCode, Cmd.DocEntry AS 'CmdDocEntry', Cmd.DocNum AS 'CmdDocNum', lCmd.LineNum AS 'CmdLineNum'," & _
                                " Fac.DocEntry AS 'FacDocEntry', Fac.DocNum AS 'FacDocNum', lFac.LineNum AS 'FacLineNum'" & _
                            " FROM" & _
                                " OCLG Act" & _
                                " INNER JOIN ORDR Cmd ON Cmd.DocNum = Act.U_IXVINOR_LinkedOrder AND Act.U_IXVINOR_LinkedOrder = " & CInt(sCmd) & " AND Act.U_IXVINOR_LinkedObj = '17'" & _
                                " INNER JOIN RDR1 lCmd ON lCmd.DocEntry = Cmd.DocEntry AND lCmd.LineNum = Act.U_IXVINOR_LinkOrdrL AND Act.U_IXVINOR_Dossier = lCmd.U_IXVINOR_Dossier" & _
                                " INNER JOIN INV1 lFac ON lFac.BaseEntry = lCmd.DocEntry AND lFac.BaseLine = lCmd.LineNum AND lFac.BaseType = 17 AND lFac.U_IXVINOR_Dossier = lCmd.U_IXVINOR_Dossier AND lFac.LineStatus <> 'C'" & _
                                " INNER JOIN OINV Fac ON Fac.DocEntry = lFac.DocEntry AND Fac.isIns = 'Y' AND Fac.DocStatus <> 'C' AND Fac.DocNum = " & CInt(oGrid.DataTable.GetValue("Facture de prépaiement", oSelectedRows.Item(i, BoOrderType.ot_SelectionOrder)))

                oRecordSet.DoQuery(sqlQuery)
                ' The query returns one row per activity and matching invoice line. Each row is
                ' loaded by ClgCode and updated on its own, and the first exception ends the whole
                ' loop.
                While Not oRecordSet.EoF

                    Dim oActivite As SAPbobsCOM.Contacts = SBOcomp.GetBusinessObject(BoObjectTypes.oContacts)
                    ' When GetByKey returns False, the row is skipped without any message.
                    If oActivite.GetByKey(CType(oRecordSet.Fields.Item("ClgCode").Value, Integer)) Then

                        ' The three user fields switch from order references (object 17, order
                        ' DocNum, order line) to the invoice's object code, DocNum and line. After
                        ' this, the activity no longer satisfies the LinkedObj '17' condition of
                        ' the listing queries.
                        oActivite.UserFields.Fields.Item("U_IXVINOR_LinkedObj").Value = "13"
                        oActivite.UserFields.Fields.Item("U_IXVINOR_LinkedOrder").Value = oRecordSet.Fields.Item("FacDocNum").Value.ToString
                        oActivite.UserFields.Fields.Item("U_IXVINOR_LinkOrdrL").Value = oRecordSet.Fields.Item("FacLineNum").Value

                        ' DocEntry is used for the document link, while U_IXVINOR_LinkedOrder
                        ' keeps the DocNum as text.
                        oActivite.DocType = SAPbobsCOM.BoObjectTypes.oInvoices
                        oActivite.DocEntry = oRecordSet.Fields.Item("FacDocEntry").Value.ToString

                        lRetCode = oActivite.Update

                        ' A failed Update only posts a status bar error naming the ClgCode. The
                        ' loop then continues with the next activity.
                        If lRetCode <> 0 Then
                            StatusBarSetText("Mise à jour de l'activité " & oRecordSet.Fields.Item("ClgCode").Value.ToString & " a échoué.", SAPbouiCOM.BoMessageTime.bmt_Long, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
                        End If

                    End If

                    oRecordSet.MoveNext()

                End While

            Next

            oRecordSet = Nothing

        Catch ex As Exception
            oRecordSet = Nothing
            SetStatusBarMessage("SD-One : frmChangAffectationActivite.changementAffectationActivites : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", BoMessageTime.bmt_Long, True)
        End Try

    End Sub

End Class
