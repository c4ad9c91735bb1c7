' Routes the UI API's application, menu, item and right-click events to the add-on's form modules,
' and exposes module-wide settings and state as public fields. The add-on's own forms are matched
' by the prefix of their UniqueID, the ERP's native forms by FormTypeEx, and menus by exact UID or
' UID prefix. Before-phase handlers get the ByRef bubble flag and can cancel the action; most
' after-phase handlers get no flag. Each event handler catches its own errors: item errors go to
' LogError, menu and right-click errors go to the status bar, and application-event errors end the
' process.
Imports IXVINOR_SBOClass.SBOTools

Partial Module modSDOne

    ''' <summary>
    ''' Used in log file names, status-bar texts and message-box titles, so changing it also renames
    ''' the temp log files.
    ''' </summary>
    Public Const AppName As String = "SD-One"
    Public Const OPTION_PJ_ACH As String = "ASS_PJ_ACH"
    Public LastFormLoaded As String
    Public ValOnGetFocus, ValOnLostFocus As String
    Public AppPath As String
    Public SearchLevel As Integer
    Public Const StdReportVersion As String = "2_0_0_0"
    Public fSplash As IXVINOR_Waiter.clsWaiter
    Public Const H As Integer = 30
    Public SBOMenuStrings As IXVINOR_SBOClass.SBOTools.MenuStrings = Nothing
    Public SBOFormStrings As IXVINOR_SBOClass.SBOTools.FormStrings = Nothing
    ''' <summary>
    ''' Writes the exception dump, followed by complement, to a file in the user's temp folder, then
    ''' shows the message in the status bar. The file name is AppName, then source plus a
    ''' yyyy-MM-dd_HHmmss timestamp passed through CleanNomChamp. WriteAllText replaces an existing
    ''' file, so a second error from the same source in the same second replaces the first dump. A
    ''' failure in either step is swallowed, so event handlers can call it without raising a second
    ''' exception.
    ''' </summary>
    Public Sub LogError(ByVal source As String, ByVal ex As Exception, Optional ByVal complement As String = "")
        Try
            System.IO.File.WriteAllText(My.Computer.FileSystem.SpecialDirectories.Temp & "\" & AppName & "_" & IXVINOR_ClassLib.Objets.CleanNomChamp(source & "_" & Format(Now, "yyyy-MM-dd_HHmmss")) & ".log", IXVINOR_ClassLib.Objets.StrDumpException(ex, 10) & complement)
            ' Affichage de l'erreur
            SBOapp.SetStatusBarMessage(AppName & " (" & source & ") : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Long, True)
        Catch ex1 As Exception
            ' On ne fait rien : juste éviter de renvoyer une erreur car la fonction est appelée dans les SBOForms_ItemEvent
        End Try
    End Sub
    ''' <summary>
    ''' Shows the text as an error in the status bar and then stops the process with End, so it
    ''' never returns to its caller.
    ''' </summary>
    Public Sub Fatal(ByVal pStr As String)
        StatusBarSetText(AppName & " : ERREUR FATALE : " & pStr, SAPbouiCOM.BoMessageTime.bmt_Long, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End
    End Sub
    ' Traitement des evenenments SBOApp
    Private Sub SBOapp_AppEvent(ByVal EventType As SAPbouiCOM.BoAppEventTypes) Handles SBOapp.AppEvent
        ' Server termination, shutdown and company change all lead to DoQuit; every other
        ' application event is ignored.
        Dim sMsg As String
        Try
            Select Case EventType
                Case SAPbouiCOM.BoAppEventTypes.aet_ServerTerminition, _
                     SAPbouiCOM.BoAppEventTypes.aet_ShutDown, SAPbouiCOM.BoAppEventTypes.aet_CompanyChanged
                    DoQuit()
            End Select
        Catch ex As Exception
            ' If the dispatch throws, the message and stack trace are written through AddLog and
            ' shown in a modal WinForms box. The process then ends with End.
            sMsg = "Une erreur s'est produite dans la gestion d'un évènement d'application." & vbCrLf & AppName & " va se terminer." & vbCrLf & "Exception : " & ex.Message & vbCrLf & "Stacktrace : " & ex.StackTrace
            SBOTools.AddLog(sMsg, 0)
            MessageBox.Show(sMsg, AppName & " : Erreur critique", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End
        End Try
    End Sub
    Public ListObjAccess As String = ""
    Public accesTache As Boolean = False
    Public RechercheActivated As Boolean = False
    Public DefaultManual As Boolean = False
    Public colSBOForms As New Collection
    Public UpdateZU_Tools As IXVINOR_SBOClass.clsExtensionBase = Nothing
    Public FormType_Recherche_Dossier As String = ""
    Public Recherche_Dossier_Is_Loading As Boolean = False
    Public Recherche_Dossier_ReqSql As String = Nothing
    Public ListOfSalesDocType As New Dictionary(Of String, String)
    Public ListOfPurchasesDocType As New Dictionary(Of String, String)
    Public ListOfStockDocType As New Dictionary(Of String, String)
    Public SQLFiltre_SalesDocs As String = ""
    Public SQLFiltre_PurDocs As String = ""
    Public SQLFiltre_StockDocs As String = ""
    Public SizeOfCodeTU As Integer = 8
    Public SizeOfCardCode As Integer = 8
    Public SizeOfProject As Integer = 8
    Public SizeOfAdresse As Integer = 8
    Public SizeOfContacts As Integer = 8
    '**********************************************************************************
    'Traitement événements MenuEvent
    '**********************************************************************************
    Private Sub SBOapp_MenuEvent(ByRef pEvent As SAPbouiCOM.MenuEvent, ByRef pbubbleEvent As Boolean) Handles SBOapp.MenuEvent
        ' The inner Try swallows any error from the print module, so the menu routing below still
        ' runs for every menu event in both phases.
        Try
            Try
                ClsImpressions.MenuEvents(pEvent, pbubbleEvent)
            Catch ex As Exception
            End Try
            ' Before phase: the handlers share the ByRef pbubbleEvent and can set it to False to
            ' stop the ERP's own action. For "1293", the quick time entry form sees the flag
            ' first, then frmDossier.
            If pEvent.BeforeAction = True Then
                Select Case pEvent.MenuUID

                    Case "1282", "1281"
                        frmDossier.Shared_MenuEvent(pEvent, pbubbleEvent)

                    Case "1293"
                        FrmSaisieTempsRapide.menuEvent(pEvent, pbubbleEvent)
                        frmDossier.Shared_MenuEvent(pEvent, pbubbleEvent)

                End Select
                ' Re-fires the menu named by the UID without "UDT", so "UDT1290" activates "1290".
                ' Replace removes every occurrence, not only the prefix. The bubble flag is left
                ' unchanged, so the UDT menu's own action also goes on.
                If pEvent.MenuUID.StartsWith("UDT") Then
                    SBOapp.ActivateMenuItem(pEvent.MenuUID.Replace("UDT", ""))
                End If
            Else
                ' After phase: the prefix tests below are separate Ifs, so one UID can reach
                ' several handlers. They all run before the exact-UID Select further down.
                If pEvent.MenuUID.StartsWith("IXVINOR_TB") Or pEvent.MenuUID.StartsWith("IXVINOR_DetAct") Then
                    frmDossier.Shared_MenuEvent(pEvent, pbubbleEvent)
                End If

                If pEvent.MenuUID.StartsWith("IXVINOR_GDOS") Then
                    ' The menu ID is built as "IXVINOR_GDOS-<form UniqueID>-<code>", so
                    ' "IXVINOR_GDOS-F_12-P001" with active form F_12 leaves "P001". If the active
                    ' form is a different one, the prefix is not stripped and the whole ID is
                    ' passed on.
                    frmDossier.Load(pEvent.MenuUID.Replace("IXVINOR_GDOS-" & SBOTools.SboActiveForm.UniqueID & "-", ""), False, Nothing, Nothing)
                End If
                If pEvent.MenuUID.StartsWith("IXVINOR_CREADOS") Then
                    ' Same encoding as above. The remainder is passed as the third argument. The
                    ' fourth is read from the active form's UDF side form, which must be open and
                    ' hold U_IXVINOR_TypeDossier.
                    frmDossier.Load(Nothing, True, pEvent.MenuUID.Replace("IXVINOR_CREADOS-" & SBOTools.SboActiveForm.UniqueID & "-", ""), SBOforms.Item(SBOTools.SboActiveForm.UDFFormUID).Items.Item("U_IXVINOR_TypeDossier").Specific.Value)
                End If
                ' Both prefixes go to the activity assistant, which gets the event without the
                ' bubble flag.
                If pEvent.MenuUID.StartsWith("IXVINOR_Sup") Or pEvent.MenuUID.StartsWith("IXVINOR_Add") Then
                    frmAssistantActivites.menuEvent(pEvent)
                End If

                If pEvent.MenuUID.StartsWith("IXVINOR_GACADoc-") Then
                    ' This needs the UDF side form with U_IXVINOR_Dossier and an item "8" on the
                    ' active form. Otherwise Item() throws and the error only reaches the status
                    ' bar.
                    Dim _Prjcode As String = SBOforms.Item(SBOTools.SboActiveForm.UDFFormUID).Items.Item("U_IXVINOR_Dossier").Specific.Value
                    Dim _cardCode As String = SBOTools.SboActiveForm.Items.Item("8").Specific.Value.ToString
                    frmAssistantActivites.Load("cmd", _Prjcode, _cardCode)
                End If

                ' Matches exact UIDs only. "IXVINOR_GACADoc" with no suffix is handled here, while
                ' the suffixed "IXVINOR_GACADoc-..." is taken by the prefix test above, so neither
                ' one reaches the other branch.
                Select Case pEvent.MenuUID
                    Case "IXVINOR_SD1-SQL-Install"
                        ' SBOapp.MessageBox returns the 1-based index of the button pressed, so 1
                        ' means "Oui"; any other result skips the reinstall.
                        If SBOapp.MessageBox("Confirmez-vous la ré-installation des procédures et fonctions SQL ? ", 1, "Oui", "Non") = 1 Then
                            SQLInstall(True)
                            SetStatusBarMessage("SD-One : Procédures SQL ré-installées", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        End If

                    Case "IXVINOR_SD1-FMS-Install"
                        If SBOapp.MessageBox("Confirmez-vous la ré-installation des recherches formatées ? " & vbCrLf & "Les éventuelles personalisations seront perdues", 1, "Oui", "Non") = 1 Then
                            ' Runs only after the user accepts the warning that customisations
                            ' will be lost.
                            CheckInstallFMS(True)
                            SetStatusBarMessage("SD-One : recherches formatéées ré-installées", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        End If

                    Case "IXVINOR_SD-One_Dossiers"
                        frmDossier.Load(Nothing, False, Nothing, Nothing)

                    Case "IXVINOR_SD-One_AssCom"
                        frmAssistantValidationCommande.Load()

                    ' In the after phase these system menus go to the quick time entry form first,
                    ' then to frmDossier.
                    Case "1292", "1291", "1289", "1288", "1290"
                        FrmSaisieTempsRapide.menuEvent(pEvent, pbubbleEvent)
                        frmDossier.Shared_MenuEvent(pEvent, pbubbleEvent)

                    Case "IXVINOR_SD-One_SaisieTmp"
                        FrmSaisieTempsRapide.Load()

                    Case "IXVINOR_SD-One_FacAchPJ", "IXVINOR_SD-One_FacAchPJ1"
                        frmAssistantFactAchPJ.Load()

                    Case "IXVINOR_ListesTaches"
                        FrmTaches.Load()

                    Case "IXVINOR_Activity"
                        frmDossier.Shared_MenuEvent(pEvent, pbubbleEvent)

                    Case "IXVINOR_LiensTaches"
                        FrmLiensTaches.Load()

                    Case "IXVINOR_Numerotation"
                        frmParamNumerotation.Load()

                    Case "IXVINOR_ParamGen"
                        frmParamGeneraux.Load()

                    Case "IXVINOR_OptSaisie"
                        frmOptionSaisieRapide.Load()

                    Case "IXVINOR_MAJLines"
                        frmUpdateLinesDoc.Load()

                    Case "IXVINOR_DefZUDossier"
                        frmDossierZU.Load()

                    Case "IXVINOR_AssCreaActivite"
                        frmAssistantActivites.Load("menu", "", "")

                    Case "IXVINOR_AssFacturation"
                        frmAssistantFacturation.load("menu")

                    Case "IXVINOR_ChangAffActDoc"
                        frmChangAffectationActivite.load()

                    Case "IXVINOR_GACADoc"
                        ' Uses the same reads and the same Load call as the "IXVINOR_GACADoc-"
                        ' branch, so both depend on the same side form and item.
                        Dim _Prjcode As String = SBOforms.Item(SBOTools.SboActiveForm.UDFFormUID).Items.Item("U_IXVINOR_Dossier").Specific.Value
                        Dim _cardCode As String = SBOTools.SboActiveForm.Items.Item("8").Specific.Value.ToString
                        frmAssistantActivites.Load("cmd", _Prjcode, _cardCode)

                End Select

            End If
        Catch ex As Exception
            ' Every menu error ends here. It is shown briefly with its stack trace, is not written
            ' to a log file, and the rest of the dispatch for that event is skipped.
            IXVINOR_SBOClass.SBOTools.SetStatusBarMessage("SD-One : MenuEvent : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Short, True)
        End Try
    End Sub

    '**********************************************************************************
    'Traitement événements ItemEvent : chaque formulaire reçoit les événements de ses fiches
    '**********************************************************************************
    Private Sub SBOapp_ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean) Handles SBOapp.ItemEvent
        Try
            ' Handlers that test BeforeAction themselves get both phases.
            If FormUID.StartsWith("IXVINOR_Upd") Then frmUpdateLinesDoc.ItemEvent(FormUID, pVal)
            If FormUID.StartsWith("IXVINOR_FP") Then frmAskForParams.ItemEvent(FormUID, pVal, BubbleEvent)
            If FormUID.StartsWith("IXVINOR_SelImp") Then frmSelectImpression.ItemEvent(FormUID, pVal, BubbleEvent)
            ' Native form type "134" is routed here only while the order assistant's OpeningBP or
            ' SavingBP flag is True, so that form's events reach the assistant just during those
            ' steps.
            If FormUID.StartsWith("IXVINOR_VCom") OrElse (pVal.FormTypeEx = "134" AndAlso (frmAssistantValidationCommande.OpeningBP OrElse frmAssistantValidationCommande.SavingBP)) Then frmAssistantValidationCommande.ItemEvent(FormUID, pVal, BubbleEvent)
            ' Before phase: every add-on handler gets BubbleEvent and may cancel the action. The
            ' prefixes are tested independently, so a UID that matches two prefixes goes to both
            ' handlers.
            If pVal.BeforeAction Then
                If FormUID.StartsWith("IXVINOR_Dos") Then frmDossier.Shared_BeforeItemEvent(FormUID, pVal, BubbleEvent)
                If FormUID.StartsWith("IXVINOR_Tmp") Then FrmSaisieTempsRapide.beforeItemEvent(FormUID, pVal, BubbleEvent)
                If FormUID.StartsWith("IXVINOR_AA") Then frmAssistantActivites.beforeItemEvent(FormUID, pVal, BubbleEvent)
                If FormUID.StartsWith("IXVINOR_AF") Then frmAssistantFacturation.beforeItemEvent(FormUID, pVal, BubbleEvent)
                If FormUID.StartsWith("IXVINOR_FAPJ") Then frmAssistantFactAchPJ.beforeItemEvent(FormUID, pVal, BubbleEvent)
                If FormUID.StartsWith("IXVINOR_CAAD") Then frmChangAffectationActivite.beforeItemEvent(FormUID, pVal, BubbleEvent)
                If FormUID.StartsWith("IXVINOR_Tab") Then frmMoreTab.beforeItemEvent(FormUID, pVal, BubbleEvent)
                ' Hooks on the ERP's own forms.
                Dim sType As String = pVal.FormTypeEx
                ' Character code 9 is the Tab key. When RechercheActivated is on and no
                ' article-search update is running, Tab on any form calls LoadCFL. On form type
                ' "150" in find mode with item "5", the article search then runs as well.
                If pVal.EventType = SAPbouiCOM.BoEventTypes.et_KEY_DOWN AndAlso pVal.CharPressed = 9 AndAlso RechercheActivated AndAlso Not frmRechercheArticle.inUpdate Then
                    LoadCFL(FormUID, pVal, BubbleEvent)
                    If sType = "150" AndAlso pVal.ItemUID = "5" AndAlso SBOforms.Item(FormUID).Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE Then frmRechercheArticle.RechercheArticle(FormUID)
                End If
                ' These checks run only when item "1" is pressed in add or update mode, and they
                ' receive BubbleEvent so they can stop the save. Type "940" passes "23", types
                ' "720" and "721" pass "13", and the other listed types use the default third
                ' argument.
                If pVal.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED AndAlso pVal.ItemUID = "1" Then
                    ' SBOforms.Item throws if FormUID is not an open form. The exception ends all
                    ' routing for this event and goes to LogError.
                    Dim iMode As SAPbouiCOM.BoFormMode = SBOforms.Item(FormUID).Mode
                    If iMode = SAPbouiCOM.BoFormMode.fm_ADD_MODE OrElse iMode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Then
                        Select Case sType
                            Case "149", "139", "140", "180", "133", "179", "60091", "65308", "65300", "540000988", "142", "143", "182", "141", "181", "60092", "65309", "65301", "1470000200"
                                frmDossier.checkDossierVentes(FormUID, BubbleEvent)
                            Case "940"
                                frmDossier.checkDossierVentes(FormUID, BubbleEvent, "23")
                            Case "720", "721"
                                frmDossier.checkDossierVentes(FormUID, BubbleEvent, "13")
                            Case "651"
                                UpdateDurationOnActivity(FormUID)
                        End Select
                    ElseIf sType = "142" AndAlso iMode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                        frmCommandeAchat.CreateActivity(FormUID)
                    End If
                End If
            Else
                ' After phase: these handlers get no BubbleEvent, so they react to the completed
                ' action and cannot cancel it.
                If FormUID.StartsWith("IXVINOR_Dos") Then frmDossier.Shared_ItemEvent(FormUID, pVal)
                If FormUID.StartsWith("IXVINOR_Tmp") Then FrmSaisieTempsRapide.itemEvent(FormUID, pVal)
                If FormUID.StartsWith("IXVINOR_AA") Then frmAssistantActivites.itemEvent(FormUID, pVal)
                If FormUID.StartsWith("IXVINOR_AF") Then frmAssistantFacturation.itemEvent(FormUID, pVal)
                If FormUID.StartsWith("IXVINOR_FAPJ") Then frmAssistantFactAchPJ.itemEvent(FormUID, pVal)
                If FormUID.StartsWith("IXVINOR_CAAD") Then frmChangAffectationActivite.itemEvent(FormUID, pVal)
                If FormUID.StartsWith("IXVINOR_Tab") Then frmMoreTab.itemEvent(FormUID, pVal)
                If FormUID.StartsWith("IXVINOR_Tac") Then FrmTaches.itemEvent(FormUID, pVal)
                If FormUID.StartsWith("IXVINOR_Lnk") Then FrmLiensTaches.itemEvent(FormUID, pVal)
                If FormUID.StartsWith("IXVINOR_CTD") Then frmCreationTacheDossier.itemEvent(FormUID, pVal)
                If FormUID.StartsWith("IXVINOR_CBL") Then frmCbLigne.itemEvent(FormUID, pVal)
                If FormUID.StartsWith("IXVINOR_TL") Then frmTexteLibre.itemEvent(FormUID, pVal)
                If FormUID.StartsWith("IXVINOR_PGen") Then frmParamGeneraux.itemEvent(FormUID, pVal)
                If FormUID.StartsWith("IXVINOR_NUM") Then frmParamNumerotation.itemEvent(FormUID, pVal)
                If FormUID.StartsWith("IXVINOR_OptSR") Then
                    ' frmDossierZU loads the same form under its own type.
                    If pVal.FormTypeEx = "IXVINOR_DossierZU" Then frmDossierZU.itemEvent(FormUID, pVal) Else frmOptionSaisieRapide.itemEvent(FormUID, pVal)
                End If
                ' Unless an earlier handler throws, every after-phase item press on any form,
                ' add-on or native, reaches the print module. Every load of a form type listed in
                ' clsSDImpr.FormTypes also gets the print button added.
                If pVal.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED Then ClsImpressions.ItemPressed(FormUID, pVal.ItemUID)
                If pVal.EventType = SAPbouiCOM.BoEventTypes.et_FORM_LOAD AndAlso SD_One_Tools.clsSDImpr.FormTypes.Contains(pVal.FormTypeEx) Then ClsImpressions.addButtonForPrint(FormUID)
            End If
        Catch ex As Exception
            ' All routing shares one Try, so an exception in one handler skips the later checks
            ' for the same event. LogError records it and this method returns normally.
            LogError("SBOapp_ItemEvent", ex)
        End Try
    End Sub

    ''' <summary>
    ''' In the before phase the add-on forms can adjust or cancel the context menu. EnableMenuSaut
    ''' runs on every right-click in both phases.
    ''' </summary>
    Private Sub SBOapp_RightClickEvent(ByRef pevent As SAPbouiCOM.ContextMenuInfo, ByRef pBubbleEvent As Boolean) Handles SBOapp.RightClickEvent
        Try
            If pevent.BeforeAction = True Then
                If pevent.FormUID.StartsWith("IXVINOR_Dos") Then
                    Dim oForm As SAPbouiCOM.Form
                    Dim oMenu As SAPbouiCOM.Menus
                    Dim i As Integer
                    oForm = SBOforms.Item(pevent.FormUID)
                    oMenu = oForm.Menu
                    ' Each context-menu entry whose UID starts with "IXVINOR_TB" is enabled only
                    ' while the form is in add, update or edit mode, and is disabled otherwise.
                    For i = 0 To oMenu.Count - 1
                        If oMenu.Item(i).UID.StartsWith("IXVINOR_TB") Then
                            oMenu.Item(i).Enabled = (oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE _
                                                    OrElse oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE _
                                                    OrElse oForm.Mode = SAPbouiCOM.BoFormMode.fm_EDIT_MODE)
                        End If
                    Next
                    oMenu = Nothing

                    ' The dossier form's before handler also receives the right-click info, after
                    ' the entries have been enabled or disabled.
                    frmDossier.Shared_BeforeItemEvent(pevent.FormUID, pevent, pBubbleEvent)
                End If
                If pevent.FormUID.StartsWith("IXVINOR_Tmp") Then
                    FrmSaisieTempsRapide.beforeItemEvent(pevent.FormUID, pevent, pBubbleEvent)
                End If
                If pevent.FormUID.StartsWith("IXVINOR_AA") Then
                    frmAssistantActivites.beforeRightClickEvent(pevent, pBubbleEvent)
                End If

                ' In the before phase EnableMenuSaut runs after the form-specific handlers; in the
                ' after phase it runs before the activity assistant's handler.
                EnableMenuSaut(pevent)
            Else
                EnableMenuSaut(pevent)
                If pevent.FormUID.StartsWith("IXVINOR_AA") Then
                    frmAssistantActivites.rightClickEvent(pevent, pBubbleEvent)
                End If

            End If

        Catch ex As Exception
            ' The status-bar text includes the form, item, event type and phase, because this
            ' handler is shared by every form.
            IXVINOR_SBOClass.SBOTools.SetStatusBarMessage("SD-One : SBOapp_RightClickEvent(Form=" & pevent.FormUID & ", Item=" & pevent.ItemUID & ", EventType=" & pevent.EventType.ToString & ", BeforeAction=" & pevent.BeforeAction.ToString & ") : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Long, True)
        End Try
    End Sub
End Module
