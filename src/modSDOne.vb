Imports MG2S_SBOClass.SBOTools

Partial Module modSDOne

    Public Const AppName As String = "SD-One"
    Public Const OPTION_PJ_ACH As String = "ASS_PJ_ACH"
    Public LastFormLoaded As String
    Public ValOnGetFocus, ValOnLostFocus As String
    Public AppPath As String
    Public SearchLevel As Integer
    Public Const StdReportVersion As String = "2_0_0_0"
    Public fSplash As MG2S_Waiter.clsWaiter
    Public Const H As Integer = 30
    Public SBOTools As New MG2S_SBOClass.SBOTools
    Public SBOMenuStrings As MG2S_SBOClass.SBOTools.MenuStrings = Nothing
    Public SBOFormStrings As MG2S_SBOClass.SBOTools.FormStrings = Nothing
    Public ADOcnSBO As New ADODB.Connection
    ''' <summary>
    ''' Nothing is thrown out of here, because this is called from item event handlers.
    ''' </summary>
    Public Sub LogError(ByVal source As String, ByVal ex As Exception, Optional ByVal complement As String = "")
        Try
            ' The file name is the temp folder, AppName, then the cleaned source and timestamp,
            ' then ".log". The timestamp is to the second, so two errors from one source in the
            ' same second overwrite each other's file.
            System.IO.File.WriteAllText(My.Computer.FileSystem.SpecialDirectories.Temp & "\" & AppName & "_" & MG2S_ClassLib.Objets.CleanNomChamp(source & "_" & Format(Now, "yyyy-MM-dd_HHmmss")) & ".log", MG2S_ClassLib.Objets.StrDumpException(ex, 10) & complement)
            ' Affichage de l'erreur
            SBOapp.SetStatusBarMessage(AppName & " (" & source & ") : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Long, True)
        Catch ex1 As Exception
            ' On ne fait rien : juste éviter de renvoyer une erreur car la fonction est appelée dans les SBOForms_ItemEvent
        End Try
    End Sub
    ''' <summary>
    ''' End stops the process at once. No DoQuit or other cleanup runs after the status bar message.
    ''' </summary>
    Public Sub Fatal(ByVal pStr As String)
        StatusBarSetText(AppName & " : ERREUR FATALE : " & pStr, SAPbouiCOM.BoMessageTime.bmt_Long, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End
    End Sub
    ' Traitement des evenenments SBOApp
    Private Sub SBOapp_AppEvent(ByVal EventType As SAPbouiCOM.BoAppEventTypes)
        Dim sMsg As String
        Try
            Select Case EventType
                ' A company change ends the add-on instead of reconnecting, since the connections
                ' belong to the old company.
                Case SAPbouiCOM.BoAppEventTypes.aet_ServerTerminition, _
                     SAPbouiCOM.BoAppEventTypes.aet_ShutDown, SAPbouiCOM.BoAppEventTypes.aet_CompanyChanged
                    DoQuit()
            End Select
        Catch ex As Exception
            ' A failure while handling these events also ends the process, after logging and
            ' showing the message.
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
    Public UpdateZU_Tools As MG2S_SBOClass.clsExtensionBase = Nothing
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
    Private Sub SBOapp_MenuEvent(ByRef pEvent As SAPbouiCOM.MenuEvent, ByRef pbubbleEvent As Boolean)
        Try
            ' Print menu handling runs first. Its errors are ignored so the routing below still
            ' happens.
            Try
                ClsImpressions.MenuEvents(pEvent, pbubbleEvent)
            Catch ex As Exception
            End Try
            If pEvent.BeforeAction = True Then
                Select Case pEvent.MenuUID

                    Case "1282", "1281"
                        frmDossier.Shared_MenuEvent(pEvent, pbubbleEvent)

                    Case "1293"
                        FrmSaisieTempsRapide.menuEvent(pEvent, pbubbleEvent)
                        ' Both handlers get the same pbubbleEvent. The second still runs even if
                        ' the first has set it to False.
                        frmDossier.Shared_MenuEvent(pEvent, pbubbleEvent)

                End Select
                ' For example, "UDT1234" activates menu "1234".
                If pEvent.MenuUID.StartsWith("UDT") Then
                    SBOapp.ActivateMenuItem(pEvent.MenuUID.Replace("UDT", ""))
                End If
            Else
                ' These prefix tests are independent Ifs, not a Select. An ID matching several of
                ' them runs every matching handler.
                If pEvent.MenuUID.StartsWith("MG2S_TB") Or pEvent.MenuUID.StartsWith("MG2S_DetAct") Then
                    frmDossier.Shared_MenuEvent(pEvent, pbubbleEvent)
                End If

                If pEvent.MenuUID.StartsWith("MG2S_GDOS") Then
                    ' The menu ID is built as "MG2S_GDOS-<form UniqueID>-<code>", so
                    ' "MG2S_GDOS-F_12-P001" with active form F_12 leaves "P001". If the active
                    ' form is a different one, the prefix is not stripped and the whole ID is
                    ' passed on.
                    frmDossier.Load(pEvent.MenuUID.Replace("MG2S_GDOS-" & SBOTools.SboActiveForm.UniqueID & "-", ""), False, Nothing, Nothing)
                End If
                If pEvent.MenuUID.StartsWith("MG2S_CREADOS") Then
                    ' Same encoding as above. The remainder is passed as the third argument. The
                    ' fourth is read from the active form's UDF side form, which must be open and
                    ' hold U_MG2S_TypeDossier.
                    frmDossier.Load(Nothing, True, pEvent.MenuUID.Replace("MG2S_CREADOS-" & SBOTools.SboActiveForm.UniqueID & "-", ""), SBOforms.Item(SBOTools.SboActiveForm.UDFFormUID).Items.Item("U_MG2S_TypeDossier").Specific.Value)
                End If
                If pEvent.MenuUID.StartsWith("MG2S_Sup") Or pEvent.MenuUID.StartsWith("MG2S_Add") Then
                    frmAssistantActivites.menuEvent(pEvent)
                End If

                If pEvent.MenuUID.StartsWith("MG2S_GACADoc") Then
                    ' This needs the UDF side form with U_MG2S_Dossier and an item "8" on the
                    ' active form. Otherwise Item() throws and the error only reaches the status
                    ' bar.
                    Dim _Prjcode As String = SBOforms.Item(SBOTools.SboActiveForm.UDFFormUID).Items.Item("U_MG2S_Dossier").Specific.Value
                    Dim _cardCode As String = SBOTools.SboActiveForm.Items.Item("8").Specific.Value.ToString
                    frmAssistantActivites.Load("cmd", _Prjcode, _cardCode)
                End If

                Select Case pEvent.MenuUID
                    Case "MG2S_SD1-SQL-Install"
                        ' 1 is the first button, "Oui". Any other answer leaves everything
                        ' unchanged.
                        If SBOapp.MessageBox("Confirmez-vous la ré-installation des procédures et fonctions SQL ? ", 1, "Oui", "Non") = 1 Then
                            SQLInstall(True)
                            SetStatusBarMessage("SD-One : Procédures SQL ré-installées", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        End If

                    Case "MG2S_SD1-FMS-Install"
                        ' Reinstalling overwrites formatted searches that the user has edited.
                        If SBOapp.MessageBox("Confirmez-vous la ré-installation des recherches formatées ? " & vbCrLf & "Les éventuelles personalisations seront perdues", 1, "Oui", "Non") = 1 Then
                            CheckInstallFMS(True)
                            SetStatusBarMessage("SD-One : recherches formatéées ré-installées", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                        End If

                    Case "MG2S_SD-One_Dossiers"
                        frmDossier.Load(Nothing, False, Nothing, Nothing)

                    Case "MG2S_SD-One_AssCom"
                        frmAssistantValidationCommande.Load()

                    Case "1292", "1291", "1289", "1288", "1290"
                        FrmSaisieTempsRapide.menuEvent(pEvent, pbubbleEvent)
                        frmDossier.Shared_MenuEvent(pEvent, pbubbleEvent)

                    Case "MG2S_SD-One_SaisieTmp"
                        FrmSaisieTempsRapide.Load()

                    Case "MG2S_SD-One_FacAchPJ", "MG2S_SD-One_FacAchPJ1"
                        frmAssistantFactAchPJ.Load()

                    Case "MG2S_ListesTaches"
                        FrmTaches.Load()

                    Case "MG2S_Activity"
                        frmDossier.Shared_MenuEvent(pEvent, pbubbleEvent)

                    Case "MG2S_LiensTaches"
                        FrmLiensTaches.Load()

                    Case "MG2S_Numerotation"
                        frmParamNumerotation.Load()

                    Case "MG2S_ParamGen"
                        frmParamGeneraux.Load()

                    Case "MG2S_OptSaisie"
                        frmOptionSaisieRapide.Load()

                    Case "MG2S_MAJLines"
                        frmUpdateLinesDoc.Load()

                    Case "MG2S_DefZUDossier"
                        frmDossierZU.Load()

                    Case "MG2S_AssCreaActivite"
                        frmAssistantActivites.Load("menu", "", "")

                    Case "MG2S_AssFacturation"
                        frmAssistantFacturation.load("menu")

                    Case "MG2S_ChangAffActDoc"
                        frmChangAffectationActivite.load()

                    Case "MG2S_GACADoc"
                        Dim _Prjcode As String = SBOforms.Item(SBOTools.SboActiveForm.UDFFormUID).Items.Item("U_MG2S_Dossier").Specific.Value
                        Dim _cardCode As String = SBOTools.SboActiveForm.Items.Item("8").Specific.Value.ToString
                        frmAssistantActivites.Load("cmd", _Prjcode, _cardCode)

                End Select

            End If
        Catch ex As Exception
            ' Errors are only shown, never rethrown. pbubbleEvent keeps whatever value it had, so
            ' SAP still performs the menu action unless a handler already cancelled it.
            MG2S_SBOClass.SBOTools.SetStatusBarMessage("SD-One : MenuEvent : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Short, True)
        End Try
    End Sub

    Private Sub SBOapp_RightClickEvent(ByRef pevent As SAPbouiCOM.ContextMenuInfo, ByRef pBubbleEvent As Boolean)
        Try
            If pevent.BeforeAction = True Then
                If pevent.FormUID.StartsWith("MG2S_Dos") Then
                    Dim oForm As SAPbouiCOM.Form
                    Dim oMenu As SAPbouiCOM.Menus
                    Dim i As Integer
                    oForm = SBOforms.Item(pevent.FormUID)
                    oMenu = oForm.Menu
                    For i = 0 To oMenu.Count - 1
                        If oMenu.Item(i).UID.StartsWith("TB") Then
                            ' TB entries are enabled only in add, update or edit mode. In find or
                            ' OK mode they stay greyed out.
                            oMenu.Item(i).Enabled = (oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE _
                                                    OrElse oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE _
                                                    OrElse oForm.Mode = SAPbouiCOM.BoFormMode.fm_EDIT_MODE)
                        End If
                    Next
                    oMenu = Nothing

                    frmDossier.Shared_BeforeItemEvent(pevent.FormUID, pevent, pBubbleEvent)
                End If
                If pevent.FormUID.StartsWith("MG2S_Tmp") Then
                    FrmSaisieTempsRapide.beforeItemEvent(pevent.FormUID, pevent, pBubbleEvent)
                End If
                If pevent.FormUID.StartsWith("MG2S_AA") Then
                    frmAssistantActivites.beforeRightClickEvent(pevent, pBubbleEvent)
                End If

                ' This runs for every form, both before and after the click.
                EnableMenuSaut(pevent)
            Else
                EnableMenuSaut(pevent)
                If pevent.FormUID.StartsWith("MG2S_AA") Then
                    frmAssistantActivites.rightClickEvent(pevent, pBubbleEvent)
                End If

            End If

        Catch ex As Exception
            MG2S_SBOClass.SBOTools.SetStatusBarMessage("SD-One : SBOapp_RightClickEvent(Form=" & pevent.FormUID & ", Item=" & pevent.ItemUID & ", EventType=" & pevent.EventType.ToString & ", BeforeAction=" & pevent.BeforeAction.ToString & ") : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Long, True)
        End Try
    End Sub
End Module
