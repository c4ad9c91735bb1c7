Imports SAPbouiCOM
Imports IXVINOR_ClassLib.Objets
Imports IXVINOR_SBOClass.SBOTools

Partial Public Class frmDossier

    ''' <summary>
    ''' The synthesis drill-downs: the document types each one lists, then O (open), C (closed) or both.
    ''' </summary>
    Private Shared ReadOnly LiensSynthese As New Dictionary(Of String, String) From {
        {"LnkCdes", "17|O"}, {"LnkBL", "15|O"}, {"LnkFacture", "13|O"}, {"LnkAcpts", "203-F|O"}, {"LnkDAcpts", "203-D|O"}, {"LnkPCdes", "22|O"},
        {"LnkPBL", "20|O"}, {"LnkPFactur", "18|O"}, {"LnkPAcpts", "204-F|O"}, {"LnkPDAcpts", "204-D|O"}, {"LnkVteSto", "-1|O"}, {"LnkAct", "-2|O"},
        {"LnkPFactC", "18|C"}, {"LnkEncaiss", "24|C"}, {"LnkFactC", "13|C"}, {"LnkVarSto", "20DC,21D|C"}, {"LnkDecaiss", "46|C"}, {"LnkActC", "-2|C"},
        {"LnkAvoir", "14-|"}, {"LnkPAvoir", "19-|"}, {"LnkAcptC", "203-RE,14-Acp|"}, {"LnkPAcptC", "204-RE,19-Acp|"}}

    ''' <summary>
    ''' Before the client acts: "1" searches (find mode) or saves (add and update modes) itself; a right-click
    ''' (a ContextMenuInfo) offers the row menus on the tasks and expenses tabs.
    ''' </summary>
    Private Sub Form_BeforeItemEvent(ByVal pevent As Object, ByRef bubble As Boolean)
        ' Any exception is logged and bubble keeps the value it came in with, so if loading or
        ' saving fails before bubble is cleared, the client's own handling of the press still
        ' runs.
        Try
            Select Case pevent.EventType
                Case BoEventTypes.et_RIGHT_CLICK
                    ' Both menus are enabled only while pane 2 or 5 is shown and disabled on every
                    ' other pane, so each right-click sets them again for the current pane.
                    SboForm.EnableMenu("1292", SboForm.PaneLevel = 2 OrElse SboForm.PaneLevel = 5)
                    SboForm.EnableMenu("1293", SboForm.PaneLevel = 2 OrElse SboForm.PaneLevel = 5)
                Case BoEventTypes.et_ITEM_PRESSED
                    If pevent.ItemUID = "1" Then
                        Select Case SboForm.Mode
                            Case BoFormMode.fm_FIND_MODE
                                ' bubble is cleared only after the form's own load or save, so the
                                ' client does not also run its standard find, add or update on the
                                ' same press.
                                LoadDossier(Nothing, False)
                                bubble = False
                            Case BoFormMode.fm_ADD_MODE, BoFormMode.fm_UPDATE_MODE
                                SaveDossier()
                                bubble = False
                        End Select
                    End If
            End Select
        Catch ex As Exception
            LogError("frmDossier.Form_BeforeItemEvent", ex, "")
        End Try
    End Sub

    ''' <summary>After the client acted: every item of the card to its handler.</summary>
    Private Sub Form_ItemEvent(ByVal pevent As ItemEvent)
        Try
            Select Case pevent.EventType
                Case BoEventTypes.et_FORM_CLOSE
                    ' Settings are saved under FormUid before the form leaves ColForms, and after
                    ' removal ColForms no longer holds this card.
                    FormSaveSettings("SD-One", FormUid, True, False, "")
                    ColForms.Remove(FormUid)
                Case BoEventTypes.et_FORM_RESIZE
                    ResizeForm()
                Case BoEventTypes.et_FORM_ACTIVATE
                    ' Back from an activity: its times show.
                    If SboForm.Mode <> BoFormMode.fm_FIND_MODE Then RefreshTemps()
                Case BoEventTypes.et_CLICK
                    ' A click on any item whose UID starts with "ZeGrid" goes to Zegrid_selected,
                    ' whichever grid it is.
                    If pevent.ItemUID.StartsWith("ZeGrid") Then Zegrid_selected(pevent)
                Case BoEventTypes.et_CHOOSE_FROM_LIST
                    Select Case pevent.ItemUID
                        Case "tCodeCli" : ChooseFromList_CodeCli(pevent)
                        Case "ZeGridSui", "ZeGridTemp" : ChooseFromList_ZeGrid(pevent)
                        Case "tDocMgEnt" : ChooseFromList_Documents(CType(pevent, ChooseFromListEvent))
                    End Select
                Case BoEventTypes.et_VALIDATE
                    ' A validate event also fires when the value did not change, so those are
                    ' skipped and the task search, document reload and date check run only after a
                    ' real edit.
                    If Not pevent.ItemChanged Then Exit Select
                    Select Case pevent.ItemUID
                        Case "tRechTache" : SelectTache()
                        Case "tDebDoc", "tFinDoc" : LoadDocuments("")
                        Case "ZeGridSui" : If pevent.ColUID.StartsWith("Date") Then checkDate(pevent.Row)
                    End Select
                Case BoEventTypes.et_COMBO_SELECT
                    Select Case pevent.ItemUID
                        Case "cStatDos" : StateDossierModifier()
                        Case "cAdresDos" : InfosAdresse()
                        ' Only in add mode, so a saved card keeps its code when its service is
                        ' changed.
                        Case "cService" : If SboForm.Mode = BoFormMode.fm_ADD_MODE Then LoadCodeDossier()
                        Case "cTmpG1", "cTmpG2", "cTmpG3" : LoadTemps("Date début")
                        Case "cTypeDoc" : LoadDocuments("")
                        ' The choose-from-list of tDocMgEnt follows the margin document type, e.g.
                        ' TyMargDoc "23" gives "CFL_Doc23" and "17" gives "CFL_Doc17".
                        Case "cTyMargDoc" : SboFormItems.Item("tDocMgEnt").Specific.ChooseFromListUID = "CFL_Doc" & SboUserDataSources.Item("TyMargDoc").ValueEx
                        Case "cRegMethod" : LoadMarges(False, False)
                        Case "ZeGridSui" : If pevent.ColUID = "Statut" Then UpdateDateFinTaches(pevent)
                        Case "ZeGridFrai" : If pevent.ColUID = "Type" Then LoadFraisPrice(pevent)
                    End Select
                Case BoEventTypes.et_ITEM_PRESSED
                    ' Read once for every pressed item, so the task buttons and the attachment
                    ' button can refuse to act while the card has no code.
                    Dim sCode As String = SboUserDataSources.Item("CodeDos").ValueEx
                    Select Case pevent.ItemUID
                        Case "Fold1", "Fold2", "Fold3", "Fold4", "Fold5", "Fold6", "Fold7", "Fold8", "Fold9"
                            ' The pane is the last character of the folder UID, e.g. "Fold7" gives
                            ' pane 7, which limits this to the single-digit folders listed.
                            SboForm.PaneLevel = CInt(Right(pevent.ItemUID, 1))
                            ' Only panes 3, 6, 7 and 9 are reloaded when shown, and the other
                            ' panes keep what they already show.
                            Select Case SboForm.PaneLevel
                                Case 3
                                    LoadTypeDoc()
                                    LoadDocuments("")
                                Case 6 : LoadPJ()
                                Case 7 : LoadSynthese()
                                Case 9 : LoadMarges(False, False)
                            End Select
                        Case "bNewAct" : CreateActivity(False)
                        Case "bActCli" : CreateActivity(True)
                        Case "bAssCreaAc" : frmAssistantActivites.Load("dossier", sCode, "")
                        Case "176" : If sCode <> "" Then FrmSelectTache.Load(FormUid)
                        Case "178" : If sCode <> "" Then frmCreationTacheDossier.Load(sCode, FormUid)
                        Case "bDevelop" : ZeGridTache.Rows.ExpandAll()
                        Case "bReduire" : ZeGridTache.Rows.CollapseAll()
                        Case "cSousTache", "cRetard" : LoadSuivi("")
                        Case "cManDoss" : LoadCodeDossier()
                        Case "chDocAchat", "chDocVtes", "chDocStock", "cOpenDoc", "cClosedDoc", "cDetailDoc"
                            ' Only the purchase, sales and stock checkboxes rebuild the document
                            ' type list, while all six options are saved and the grid is reloaded.
                            If pevent.ItemUID.StartsWith("chDoc") Then LoadTypeDoc()
                            SaveDocOptions()
                            LoadDocuments("")
                        Case "bActualise" : LoadDocuments("")
                        Case "cAchSto", "cFraisInt", "cActClot", "cActEnCour", "bCalSynt" : LoadSynthese()
                        Case "bAddPJ" : If sCode <> "" Then AddPJ()
                        Case "bDeletePJ" : RemovePJ()
                        Case "bOpenPJ" : OpenPJ()
                        Case "bDocMgEnt" : LoadMarges(False, False)
                        Case "bActMarg" : LoadMarges(False, True)
                        Case Else
                            ' Any other item is looked up among the synthesis links, e.g.
                            ' "LnkFacture" shows the documents of "13|O".
                            If LiensSynthese.ContainsKey(pevent.ItemUID) Then AfficheDocuments(LiensSynthese(pevent.ItemUID))
                    End Select
            End Select
        Catch ex As Exception
            LogError("frmDossier.Form_ItemEvent", ex, "")
        End Try
    End Sub

    ''' <summary>The document options of the tab are kept for the next card ("frmDossier.SavedData").</summary>
    Private Sub SaveDocOptions()
        ' Each value is stored under its own data source name as the key, in the same settings
        ' section.
        For Each sUds As String In {"DocOpen", "DocClosed", "DetailDoc", "DocAchat", "DocVentes", "DocStock"}
            LocalSaveSetting("SD-One", "frmDossier.SavedData", sUds, SboUserDataSources.Item(sUds).ValueEx)
        Next
    End Sub

    ''' <summary>A synthesis amount in detail: its documents ("types|O, C or both") on the documents tab.</summary>
    Private Sub AfficheDocuments(ByVal sLien As String)
        ' p(0) holds the types and p(1) the state. "17|O" gives DocOpen "Y" and DocClosed "N",
        ' "24|C" gives "N" and "Y", and "14-|" has an empty state, so both are "Y".
        Dim p() As String = sLien.Split("|"c)
        With SboUserDataSources
            .Item("TypeDoc").ValueEx = p(0)
            .Item("DocOpen").ValueEx = If(p(1) <> "C", "Y", "N")
            .Item("DocClosed").ValueEx = If(p(1) <> "O", "Y", "N")
            ' F1 gets "3", the same number as the pane shown next.
            .Item("F1").ValueEx = "3"
        End With
        SboForm.PaneLevel = 3
        ' TypeDoc was just set, so LoadDocuments filters on these exact types and ignores the
        ' family checkboxes, e.g. "20DC,21D" becomes '20DC','21D'.
        LoadDocuments("")
    End Sub

End Class
