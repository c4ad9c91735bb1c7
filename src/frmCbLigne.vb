' Lets the user append copies of one row of another form's grid. Load opens a dialog from
' frmCbLigne.srf under a fresh UID and stores three values in its user data sources: the calling
' form's UID, the row index and a copy count that starts at 1. When item "1" of that dialog is
' pressed, itemEvent reads those values back and finds grid GR_3 on the calling form. It reads the
' stored row's named columns, appends that many copies at the end of the grid's data table and
' closes the dialog. Load must therefore run before any event for the dialog reaches itemEvent.
Imports System.Windows.Forms
Imports System.Xml
Imports IXVINOR_SBOClass

Public Class frmCbLigne
    ''' <summary>
    ''' Shared counter appended to the dialog UID; it is only ever incremented, so each Load in the
    ''' session gets a distinct UID and several dialogs can be open at once.
    ''' </summary>
    Private Shared MG2S_CbL As Integer = 0
    ''' <summary>
    ''' sFormUID is the UID of the form that owns grid GR_3, and row is the index into that grid's
    ''' data table; neither is changed here despite ByRef. Any failure is only shown on the status
    ''' bar, so the caller gets no signal that the dialog did not open.
    ''' </summary>
    Public Shared Sub Load(ByRef sFormUID As String, ByRef row As Integer)
        Dim oXml As New System.Xml.XmlDocument
        Try
            Dim sTempFormUID As String
            ' The UID is built before the counter is incremented, so the first dialog is
            ' "IXVINOR_CBL0".
            sTempFormUID = "IXVINOR_CBL" & MG2S_CbL.ToString
            MG2S_CbL += 1
            oXml = IXVINOR_SBOClass.SBOTools.LoadAndCleanSRF(AppPath & "frmCbLigne.srf")
            ' The form uid attribute in the SRF is overwritten before the batch is loaded, so the
            ' form is created under the UID just computed and can be fetched by it below.
            oXml.SelectSingleNode("/Application/forms/action/form/@uid").Value = sTempFormUID
            SBOapp.LoadBatchActions(oXml.InnerXml)
            With SBOforms.Item(sTempFormUID)
                ' Cb holds the number of copies and starts at 1, so confirming without changing it
                ' adds a single copy. FormUID and Row carry the context that itemEvent reads back,
                ' because that handler receives only the dialog's UID.
                .DataSources.UserDataSources.Item("Cb").ValueEx = "1"
                .DataSources.UserDataSources.Item("FormUID").ValueEx = sFormUID
                .DataSources.UserDataSources.Item("Row").ValueEx = CStr(row)
                .EnableMenu("1281", False) 'Rechercher
                .EnableMenu("1291", False) 'Dérniére ligne
                .EnableMenu("1282", False) 'Ajouter
                .EnableMenu("1289", False) 'Ligne précédente
                .EnableMenu("1290", False) 'Premiére ligne
                .EnableMenu("1288", False) 'Ligne suivante
                .Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
            End With

        Catch ex As Exception
            SBOTools.SetStatusBarMessage("SD-One : frmCbLigne : Load : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Long, True)
        End Try
    End Sub
    ''' <summary>
    ''' Only et_ITEM_PRESSED on item "1" does anything; other events and items fall through.
    ''' pFormUID is the dialog's UID, and the calling form and row are looked up through the data
    ''' sources set in Load.
    ''' </summary>
    Public Shared Sub itemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent)
        Dim sName As String
        Dim sFile As String
        Dim sTacheLiee As String

        Try
            Select Case pEvent.EventType
                Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                    Select Case pEvent.ItemUID
                        Case "1"
                            ' The calling form is frozen while the SetValue calls below run. It is
                            ' unfrozen both on the success path and in the catch block, so it does
                            ' not stay frozen.
                            SBOforms.Item(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("FormUID").ValueEx).Freeze(True)
                            Dim igRow As Integer = CInt(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Row").ValueEx)
                            Dim oGrid3 As SAPbouiCOM.Grid = SBOforms.Item(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("FormUID").ValueEx).Items.Item("GR_3").Specific
                            ' All source values are read into locals before any row is added, so
                            ' every copy gets the same values. If a CDbl or CDate conversion here
                            ' throws, control reaches the catch block before any row has been
                            ' appended.
                            sFile = CStr(oGrid3.DataTable.GetValue("Dossier", igRow))
                            sName = CStr(oGrid3.DataTable.GetValue("Libelle", igRow))
                            sTacheLiee = CStr(oGrid3.DataTable.GetValue("Tâche liée", igRow))
                            Dim TypeDocLie As String = CStr(oGrid3.DataTable.GetValue("Type de document", igRow))
                            Dim DocLie As Integer = -1
                            Dim LigneDocLie As Integer = -1
                            ' The linked-document columns are copied only when Document lié is
                            ' non-empty, and DocLie = -1 marks the unlinked case. Copies of an
                            ' unlinked row leave those three columns at whatever values Rows.Add
                            ' gives them.
                            If oGrid3.DataTable.GetValue("Document lié", igRow) <> "" Then
                                DocLie = CInt(oGrid3.DataTable.GetValue("Document lié", igRow))
                                LigneDocLie = CInt(oGrid3.DataTable.GetValue("Ligne de document", igRow))
                            End If
                            Dim sITSustTrait As String = CStr(oGrid3.DataTable.GetValue("Traité par", igRow))
                            Dim dbITSustHTaux As Double = CDbl(oGrid3.DataTable.GetValue("Taux horaire", igRow))
                            Dim sITSustRemarques As String = CStr(oGrid3.DataTable.GetValue("Remarques", igRow))
                            Dim sITBillP As String = CStr(oGrid3.DataTable.GetValue("Partenaire", igRow))
                            Dim sITBillC As String = CStr(oGrid3.DataTable.GetValue("Nom", igRow))
                            Dim sITBillCo As String = CStr(oGrid3.DataTable.GetValue("Contact", igRow))
                            Dim sITTyp As String = CStr(oGrid3.DataTable.GetValue("Type", igRow))
                            Dim sITTitl As String = CStr(oGrid3.DataTable.GetValue("Sujet", igRow))
                            Dim dtITStartD As Date = CDate(oGrid3.DataTable.GetValue("Date de début", igRow))
                            Dim sITStartH As String = CStr(oGrid3.DataTable.GetValue("Heure de début", igRow))
                            Dim dtITEndD As Date = CDate(oGrid3.DataTable.GetValue("Date de fin", igRow))
                            Dim sITEndH As String = CStr(oGrid3.DataTable.GetValue("Heure de fin", igRow))
                            Dim dbITHeures As Double = CDbl(oGrid3.DataTable.GetValue("Heures effectives", igRow))
                            Dim dbITTrav As Double = CDbl(oGrid3.DataTable.GetValue("Heures de déplacement", igRow))
                            Dim dbITPers As Double = CDbl(oGrid3.DataTable.GetValue("Heures de pause", igRow))
                            Dim dbITtotal As Double = CDbl(oGrid3.DataTable.GetValue("Total", igRow))
                            Dim sITLocal As String = CStr(oGrid3.DataTable.GetValue("Lieu", igRow))
                            Dim sITCont As String = CStr(oGrid3.DataTable.GetValue("Contenus", igRow))
                            Dim sITFact As String = CStr(oGrid3.DataTable.GetValue("Facturable", igRow))
                            Dim dbITFactHT As Double = CDbl(oGrid3.DataTable.GetValue("Facturation HT", igRow))
                            ' The loop runs Cb times. Cb "3" gives 0 To 2, which makes three
                            ' copies, and Cb "0" gives 0 To -1, which makes none. For a fractional
                            ' count, CInt is applied after subtracting 1 and rounds halves to
                            ' even: "2.5" gives CInt(1.5) = 2, which makes three copies.
                            For i As Integer = 0 To CInt(CDbl(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Cb").ValueEx) - 1)
                                oGrid3.DataTable.Rows.Add()
                                ' Rows.Count - 1 is the row just appended, so each SetValue fills
                                ' the new last row. The source row keeps its index because rows
                                ' are only added at the end.
                                oGrid3.DataTable.SetValue("Dossier", oGrid3.DataTable.Rows.Count - 1, sFile)
                                oGrid3.DataTable.SetValue("Libelle", oGrid3.DataTable.Rows.Count - 1, sName)
                                oGrid3.DataTable.SetValue("Tâche liée", oGrid3.DataTable.Rows.Count - 1, sTacheLiee)
                                If DocLie <> -1 Then
                                    oGrid3.DataTable.SetValue("Type de document", oGrid3.DataTable.Rows.Count - 1, TypeDocLie)
                                    oGrid3.DataTable.SetValue("Document lié", oGrid3.DataTable.Rows.Count - 1, DocLie)
                                    oGrid3.DataTable.SetValue("Ligne de document", oGrid3.DataTable.Rows.Count - 1, LigneDocLie)
                                End If
                                oGrid3.DataTable.SetValue("Traité par", oGrid3.DataTable.Rows.Count - 1, sITSustTrait)
                                oGrid3.DataTable.SetValue("Taux horaire", oGrid3.DataTable.Rows.Count - 1, dbITSustHTaux)
                                oGrid3.DataTable.SetValue("Remarques", oGrid3.DataTable.Rows.Count - 1, sITSustRemarques)
                                oGrid3.DataTable.SetValue("Partenaire", oGrid3.DataTable.Rows.Count - 1, sITBillP)
                                oGrid3.DataTable.SetValue("Nom", oGrid3.DataTable.Rows.Count - 1, sITBillC)
                                oGrid3.DataTable.SetValue("Contact", oGrid3.DataTable.Rows.Count - 1, sITBillCo)
                                oGrid3.DataTable.SetValue("Type", oGrid3.DataTable.Rows.Count - 1, sITTyp)
                                oGrid3.DataTable.SetValue("Sujet", oGrid3.DataTable.Rows.Count - 1, sITTitl)
                                oGrid3.DataTable.SetValue("Date de début", oGrid3.DataTable.Rows.Count - 1, dtITStartD)
                                oGrid3.DataTable.SetValue("Heure de début", oGrid3.DataTable.Rows.Count - 1, sITStartH)
                                oGrid3.DataTable.SetValue("Date de fin", oGrid3.DataTable.Rows.Count - 1, dtITEndD)
                                oGrid3.DataTable.SetValue("Heure de fin", oGrid3.DataTable.Rows.Count - 1, sITEndH)
                                oGrid3.DataTable.SetValue("Heures effectives", oGrid3.DataTable.Rows.Count - 1, dbITHeures)
                                oGrid3.DataTable.SetValue("Heures de déplacement", oGrid3.DataTable.Rows.Count - 1, dbITTrav)
                                oGrid3.DataTable.SetValue("Heures de pause", oGrid3.DataTable.Rows.Count - 1, dbITPers)
                                oGrid3.DataTable.SetValue("Total", oGrid3.DataTable.Rows.Count - 1, dbITtotal)
                                oGrid3.DataTable.SetValue("Lieu", oGrid3.DataTable.Rows.Count - 1, sITLocal)
                                oGrid3.DataTable.SetValue("Contenus", oGrid3.DataTable.Rows.Count - 1, sITCont)
                                oGrid3.DataTable.SetValue("Facturable", oGrid3.DataTable.Rows.Count - 1, sITFact)
                                oGrid3.DataTable.SetValue("Facturation HT", oGrid3.DataTable.Rows.Count - 1, dbITFactHT)
                            Next
                            ' The calling form's UID is read from the dialog's data source here,
                            ' so unfreezing has to happen before the dialog is closed on the next
                            ' line.
                            SBOforms.Item(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("FormUID").ValueEx).Freeze(False)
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
