Imports System.Windows.Forms
Imports System.Xml
Imports IXVINOR_SBOClass

Public Class frmCbLigne
    ''' <summary>
    ''' This shared counter gives each dialog instance a distinct form UID, so several instances can
    ''' be open at once.
    ''' </summary>
    Private Shared MG2S_CbL As Integer = 0
    Public Shared Sub Load(ByRef sFormUID As String, ByRef row As Integer)
        Dim oXml As New System.Xml.XmlDocument
        Try
            Dim sTempFormUID As String
            ' The UID is built before the counter is incremented, so the first dialog is
            ' "IXVINOR_CBL0".
            sTempFormUID = "IXVINOR_CBL" & MG2S_CbL.ToString
            MG2S_CbL += 1
            oXml = IXVINOR_SBOClass.SBOTools.LoadAndCleanSRF(AppPath & "frmCbLigne.srf")
            ' The uid in the form XML is replaced before loading. SBOforms.Item below finds the
            ' form by this UID.
            oXml.SelectSingleNode("/Application/forms/action/form/@uid").Value = sTempFormUID
            SBOapp.LoadBatchActions(oXml.InnerXml)
            With SBOforms.Item(sTempFormUID)
                ' The copy count defaults to 1.
                .DataSources.UserDataSources.Item("Cb").ValueEx = CStr(1)
                ' The dialog keeps the calling form's UID and the row index only in these data
                ' sources. itemEvent reads them back to find the grid and the source row.
                .DataSources.UserDataSources.Item("FormUID").ValueEx = sFormUID
                .DataSources.UserDataSources.Item("Row").ValueEx = CStr(row)
                ' These standard menus are disabled on this dialog only.
                .EnableMenu("1281", False) 'Rechercher
                .EnableMenu("1291", False) 'Dérniére ligne
                .EnableMenu("1282", False) 'Ajouter
                .EnableMenu("1289", False) 'Ligne précédente
                .EnableMenu("1290", False) 'Premiére ligne
                .EnableMenu("1288", False) 'Ligne suivante
                .Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
            End With

        Catch ex As Exception
            ' Errors are shown in the status bar and are not rethrown to the caller.
            SBOTools.SetStatusBarMessage("SD-One : frmCbLigne : Load : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Long, True)
        End Try
    End Sub
    ''' <summary>
    ''' pFormUID is this dialog's UID. Only a press on item "1" does anything, and all other events
    ''' are ignored.
    ''' </summary>
    Public Shared Sub itemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent)
        Dim sName As String
        Dim sFile As String
        Dim sTmp As String

        Try
            Select Case pEvent.EventType
                Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                    Select Case pEvent.ItemUID
                        Case "1"
                            ' Freezing the calling form stops it redrawing after every SetValue.
                            ' Every path out of this block must unfreeze it, which is why the
                            ' Catch unfreezes it too.
                            SBOforms.Item(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("FormUID").ValueEx).Freeze(True)
                            Dim igRow As Integer = CInt(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Row").ValueEx)
                            Dim igButtonGrid As SAPbouiCOM.Grid = SBOforms.Item(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("FormUID").ValueEx).Items.Item("GR_3").Specific
                            ' Every source value is read before any row is added. If a value
                            ' cannot be converted by CInt, CDbl or CDate, the error is thrown
                            ' here, before any row is added, so the grid is left unchanged.
                            sFile = CStr(igButtonGrid.DataTable.GetValue("Dossier", igRow))
                            sName = CStr(igButtonGrid.DataTable.GetValue("Libelle", igRow))
                            sTmp = CStr(igButtonGrid.DataTable.GetValue("Tâche liée", igRow))
                            Dim TypeDocLie As String = CStr(igButtonGrid.DataTable.GetValue("Type de document", igRow))
                            Dim DocLie As Integer = -1
                            Dim LigneDocLie As Integer = -1
                            ' The three linked-document columns are copied only when "Document
                            ' lié" is non-empty. Otherwise DocLie stays at -1 and the copies leave
                            ' those columns at their defaults.
                            If igButtonGrid.DataTable.GetValue("Document lié", igRow) <> "" Then
                                DocLie = CInt(igButtonGrid.DataTable.GetValue("Document lié", igRow))
                                LigneDocLie = CInt(igButtonGrid.DataTable.GetValue("Ligne de document", igRow))
                            End If
                            Dim sITSustTrait As String = CStr(igButtonGrid.DataTable.GetValue("Traité par", igRow))
                            Dim dbITSustHTaux As Double = CDbl(igButtonGrid.DataTable.GetValue("Taux horaire", igRow))
                            Dim sITSustRemarques As String = CStr(igButtonGrid.DataTable.GetValue("Remarques", igRow))
                            Dim sITBillP As String = CStr(igButtonGrid.DataTable.GetValue("Partenaire", igRow))
                            Dim sITBillC As String = CStr(igButtonGrid.DataTable.GetValue("Nom", igRow))
                            Dim sITBillCo As String = CStr(igButtonGrid.DataTable.GetValue("Contact", igRow))
                            Dim sITTyp As String = CStr(igButtonGrid.DataTable.GetValue("Type", igRow))
                            Dim sITTitl As String = CStr(igButtonGrid.DataTable.GetValue("Sujet", igRow))
                            Dim dtITStartD As Date = CDate(igButtonGrid.DataTable.GetValue("Date de début", igRow))
                            Dim sITStartH As String = CStr(igButtonGrid.DataTable.GetValue("Heure de début", igRow))
                            Dim dtITEndD As Date = CDate(igButtonGrid.DataTable.GetValue("Date de fin", igRow))
                            Dim sITEndH As String = CStr(igButtonGrid.DataTable.GetValue("Heure de fin", igRow))
                            Dim dbITHeures As Double = CDbl(igButtonGrid.DataTable.GetValue("Heures effectives", igRow))
                            Dim dbITTrav As Double = CDbl(igButtonGrid.DataTable.GetValue("Heures de déplacement", igRow))
                            Dim dbITPers As Double = CDbl(igButtonGrid.DataTable.GetValue("Heures de pause", igRow))
                            Dim dbITtotal As Double = CDbl(igButtonGrid.DataTable.GetValue("Total", igRow))
                            Dim sITLocal As String = CStr(igButtonGrid.DataTable.GetValue("Lieu", igRow))
                            Dim sITCont As String = CStr(igButtonGrid.DataTable.GetValue("Contenus", igRow))
                            Dim sITFact As String = CStr(igButtonGrid.DataTable.GetValue("Facturable", igRow))
                            Dim dbITFactHT As Double = CDbl(igButtonGrid.DataTable.GetValue("Facturation HT", igRow))
                            ' Cb holds the number of copies. For example, "3" makes the loop run
                            ' from 0 to 2 and adds three rows. A value of 0 or less adds none.
                            ' CDbl runs first so that decimal text parses, and CInt then rounds
                            ' the result.
                            For i As Integer = 0 To CInt(CDbl(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Cb").ValueEx) - 1)
                                igButtonGrid.DataTable.Rows.Add()
                                ' Rows.Add appends at the end, so Rows.Count - 1 is always the row
                                ' just added. The source row index igRow is not shifted.
                                igButtonGrid.DataTable.SetValue("Dossier", igButtonGrid.DataTable.Rows.Count - 1, CStr(sFile))
                                igButtonGrid.DataTable.SetValue("Libelle", igButtonGrid.DataTable.Rows.Count - 1, CStr(sName))
                                igButtonGrid.DataTable.SetValue("Tâche liée", igButtonGrid.DataTable.Rows.Count - 1, CStr(sTmp))
                                If DocLie <> -1 Then
                                    igButtonGrid.DataTable.SetValue("Type de document", igButtonGrid.DataTable.Rows.Count - 1, CStr(TypeDocLie))
                                    igButtonGrid.DataTable.SetValue("Document lié", igButtonGrid.DataTable.Rows.Count - 1, CInt(DocLie))
                                    igButtonGrid.DataTable.SetValue("Ligne de document", igButtonGrid.DataTable.Rows.Count - 1, CInt(LigneDocLie))
                                End If
                                igButtonGrid.DataTable.SetValue("Traité par", igButtonGrid.DataTable.Rows.Count - 1, CStr(sITSustTrait))
                                igButtonGrid.DataTable.SetValue("Taux horaire", igButtonGrid.DataTable.Rows.Count - 1, CDbl(dbITSustHTaux))
                                igButtonGrid.DataTable.SetValue("Remarques", igButtonGrid.DataTable.Rows.Count - 1, CStr(sITSustRemarques))
                                igButtonGrid.DataTable.SetValue("Partenaire", igButtonGrid.DataTable.Rows.Count - 1, CStr(sITBillP))
                                igButtonGrid.DataTable.SetValue("Nom", igButtonGrid.DataTable.Rows.Count - 1, CStr(sITBillC))
                                igButtonGrid.DataTable.SetValue("Contact", igButtonGrid.DataTable.Rows.Count - 1, CStr(sITBillCo))
                                igButtonGrid.DataTable.SetValue("Type", igButtonGrid.DataTable.Rows.Count - 1, CStr(sITTyp))
                                igButtonGrid.DataTable.SetValue("Sujet", igButtonGrid.DataTable.Rows.Count - 1, CStr(sITTitl))
                                igButtonGrid.DataTable.SetValue("Date de début", igButtonGrid.DataTable.Rows.Count - 1, CDate(dtITStartD))
                                igButtonGrid.DataTable.SetValue("Heure de début", igButtonGrid.DataTable.Rows.Count - 1, CStr(sITStartH))
                                igButtonGrid.DataTable.SetValue("Date de fin", igButtonGrid.DataTable.Rows.Count - 1, CDate(dtITEndD))
                                igButtonGrid.DataTable.SetValue("Heure de fin", igButtonGrid.DataTable.Rows.Count - 1, CStr(sITEndH))
                                igButtonGrid.DataTable.SetValue("Heures effectives", igButtonGrid.DataTable.Rows.Count - 1, CDbl(dbITHeures))
                                igButtonGrid.DataTable.SetValue("Heures de déplacement", igButtonGrid.DataTable.Rows.Count - 1, CDbl(dbITTrav))
                                igButtonGrid.DataTable.SetValue("Heures de pause", igButtonGrid.DataTable.Rows.Count - 1, CDbl(dbITPers))
                                igButtonGrid.DataTable.SetValue("Total", igButtonGrid.DataTable.Rows.Count - 1, CDbl(dbITtotal))
                                igButtonGrid.DataTable.SetValue("Lieu", igButtonGrid.DataTable.Rows.Count - 1, CStr(sITLocal))
                                igButtonGrid.DataTable.SetValue("Contenus", igButtonGrid.DataTable.Rows.Count - 1, CStr(sITCont))
                                igButtonGrid.DataTable.SetValue("Facturable", igButtonGrid.DataTable.Rows.Count - 1, CStr(sITFact))
                                igButtonGrid.DataTable.SetValue("Facturation HT", igButtonGrid.DataTable.Rows.Count - 1, CDbl(dbITFactHT))
                            Next
                            SBOforms.Item(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("FormUID").ValueEx).Freeze(False)
                            ' The dialog closes only after a successful copy. If an error occurs,
                            ' the Catch leaves the dialog open.
                            SBOforms.Item(pFormUID).Close()
                    End Select
            End Select
        Catch ex As Exception
            ' This unfreezes the calling form so that a failed copy does not leave it frozen,
            ' unless that form is already closed.
            Dim sCallingForm As String = SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("FormUID").ValueEx
            If SBOTools.FormExists(sCallingForm) Then SBOforms.Item(sCallingForm).Freeze(False)
            SBOTools.SetStatusBarMessage("SD-One : frmCbLigne : itemEvent : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Long, True)
        End Try
    End Sub
End Class
