''' <summary>
''' Opens a numbering-settings form from an SRF file, lists the Name, Remarks, next number and
''' counter width of every OUDP row in the grid "ZeGrid", and writes edited values back when item
''' "1" is pressed. Load builds a unique form UID, creates the form and then calls LoadSelect to
''' fill the grid. itemEvent sends the press of item "1" to UpdateParams, which checks each row
''' before saving it. All methods find the form through SBOforms by that UID, so Load must have run
''' first.
''' </summary>
Public Class frmParamNumerotation

    ''' <summary>
    ''' Shared across all openings: the first form gets UID "IXVINOR_NUM0" and the next
    ''' "IXVINOR_NUM1", so several copies can be open without a UID clash.
    ''' </summary>
    Private Shared IXVINOR_Numerotation As Integer = 0
    Public Shared Sub Load()
        Dim XmlDoc As New Xml.XmlDocument
        Dim IXVINOR_formUID As String
        Try
            IXVINOR_formUID = "IXVINOR_NUM" & IXVINOR_Numerotation.ToString
            IXVINOR_Numerotation += 1

            XmlDoc = IXVINOR_SBOClass.SBOTools.LoadAndCleanSRF(AppPath & "frmNumDossiers.srf")

            ' The UID must be written into the XML before LoadBatchActions, because the form is
            ' created under it and every later SBOforms lookup depends on it.
            XmlDoc.SelectSingleNode("/Application/forms/action/form/@uid").Value = IXVINOR_formUID
            SBOapp.LoadBatchActions(XmlDoc.InnerXml)
            ' These calls only work after LoadBatchActions has created the form.
            SBOforms.Item(IXVINOR_formUID).EnableMenu("1292", False)
            SBOforms.Item(IXVINOR_formUID).EnableMenu("1293", False)
            SBOforms.Item(IXVINOR_formUID).EnableMenu("1281", False)       'Recherche
            SBOforms.Item(IXVINOR_formUID).EnableMenu("1291", False)       'Dernier enregistrmeent
            SBOforms.Item(IXVINOR_formUID).EnableMenu("1282", False)
            SBOforms.Item(IXVINOR_formUID).EnableMenu("1289", False)
            SBOforms.Item(IXVINOR_formUID).EnableMenu("1290", False)
            SBOforms.Item(IXVINOR_formUID).EnableMenu("1288", False)       'Prochain enregistrement


            With SBOforms.Item(IXVINOR_formUID)
                .Settings.MatrixUID = "ZeGrid"
                .Settings.Enabled = True
            End With


            LoadSelect(IXVINOR_formUID)

        Catch ex As Exception
            LogError("frmParamNumerotation.Load", ex)
        End Try
    End Sub
    Public Shared Sub LoadSelect(ByVal pformUid As String)

        Dim sSQL As String
        Try
            sSQL = "SELECT ""Name"" as ""Service"", ""Remarks"" as ""Description"", ""U_IXVINOR_Next"" as ""Prochain dossier"", ""U_IXVINOR_Cpt"" as ""Increment du compteur sur x caractères"" from OUDP"

            ' Freezing stops redraws while the query refills the grid; the Catch unfreezes too, so
            ' an error cannot leave the form frozen.
            SBOforms.Item(pformUid).Freeze(True)
            Dim oGrid As SAPbouiCOM.Grid
            oGrid = SBOforms.Item(pformUid).Items.Item("ZeGrid").Specific
            ' The grid columns take their names from the SQL aliases, so UpdateParams reads them
            ' by these exact aliases; renaming an alias here breaks the save.
            oGrid.DataTable.ExecuteQuery(sSQL)
            ' Only the next number and the width stay editable; Service is also the key in the
            ' update's WHERE clause.
            oGrid.Columns.Item("Service").Editable = False
            oGrid.Columns.Item("Description").Editable = False
            SBOforms.Item(pformUid).Settings.Enabled = True
            SBOforms.Item(pformUid).Freeze(False)

        Catch ex As Exception
            SBOforms.Item(pformUid).Freeze(False)
            LogError("frmParamNumerotation.LoadSelect", ex)
        End Try
    End Sub
    Public Shared Sub itemEvent(ByVal pFormUID As String, ByVal pEvent As SAPbouiCOM.ItemEvent)
        Try
            Select Case pEvent.EventType
                Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                    ' Only item "1" triggers a save; every other event type or item is ignored.
                    If pEvent.ItemUID = "1" Then
                        UpdateParams(pFormUID)
                    End If
            End Select
        Catch ex As Exception
            SBOforms.Item(pFormUID).Freeze(False)
            LogError("frmParamNumerotation.itemEvent", ex)
        End Try
    End Sub

    Public Shared Sub UpdateParams(ByVal pFormUID As String)
        Try
            Dim ors As SAPbobsCOM.Recordset
            Dim oGrid As SAPbouiCOM.Grid
            ors = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oGrid = SBOforms.Item(pFormUID).Items.Item("ZeGrid").Specific

            ' Each row is saved as soon as it passes its checks, so a failing row exits with
            ' earlier rows already saved, later rows untouched and no status message.
            For i As Integer = 0 To oGrid.DataTable.Rows.Count - 1
                Dim IXVINOR_service As String = oGrid.DataTable.GetValue("Service", i)
                Dim IXVINOR_prochainDossier As String = oGrid.DataTable.GetValue("Prochain dossier", i)
                Dim IXVINOR_incrementDossier As Integer = oGrid.DataTable.GetValue("Increment du compteur sur x caractères", i)


                ' The next number needs exactly five characters: "00042" passes, "42" is refused.
                If IXVINOR_prochainDossier.Length <> 5 Then
                    SBOapp.MessageBox("Attention, impossible de sauvegarder la numérotation pour " & IXVINOR_service & ". Le prochain numéro doit contenir 5 caractères")
                    Exit Sub
                ElseIf IXVINOR_incrementDossier < 1 OrElse IXVINOR_incrementDossier > 5 Then
                    SBOapp.MessageBox("Attention, impossible de sauvegarder la numérotation pour " & IXVINOR_service & ". Le compteur doit porter sur 1 à 5 caractères")
                    Exit Sub
                Else
                    Dim tempDossier As Integer
                    ' Only the trailing digits are checked: with next "AB123" and width 3,
                    ' Substring(2, 3) gives "123". The width was checked above to lie between
                    ' 1 and 5, so Substring succeeds.
                    If Integer.TryParse(IXVINOR_prochainDossier.Substring(5 - IXVINOR_incrementDossier, IXVINOR_incrementDossier), tempDossier) = False Then
                        SBOapp.MessageBox("Attention, impossible de sauvegarder la numérotation pour " & IXVINOR_service & ". Les " & IXVINOR_incrementDossier.ToString & " derniers caractères du prochain dossier ne sont pas des chiffres.")
                        Exit Sub
                    Else
                        ' Single quotes are doubled so a value such as O'Neil stays inside its SQL
                        ' literal; the width is an Integer and is inserted as-is.
                        ors.DoQuery("Update OUDP set ""U_IXVINOR_Next""='" & IXVINOR_prochainDossier.Replace("'", "''") & "' , ""U_IXVINOR_Cpt""=" & IXVINOR_incrementDossier.ToString & " where ""Name""='" & IXVINOR_service.Replace("'", "''") & "'")
                    End If
                End If

            Next i
            ' Reached only when every row passed its checks.
            SBOapp.SetStatusBarMessage("Sauvegarde de la numérotation effectuée.", SAPbouiCOM.BoMessageTime.bmt_Short, False)

        Catch ex As Exception
            LogError("frmParamNumerotation.UpdateParams", ex)
        End Try
    End Sub


End Class
