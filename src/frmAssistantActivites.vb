' Drives a multi-pane wizard that creates meeting activities for one or more dossiers, optionally
' tied to tasks and to lines of sales orders (type 17) or invoices (type 13). Load builds the form
' from an SRF description. Depending on the entry point (menu, dossier or cmd), it starts on the
' dossier grid GR_1, on the task question, or on a pre-filled activity grid GR_3. itemEvent moves
' between panes 1 to 4, and lost-focus handlers keep each GR_3 row's hours, rates and totals
' consistent as cells change. CreationActiviteGR_3 finally adds one activity per GR_3 row in a
' transaction, while the pane 4 grids GR_5 and GR_6 link activities to, or unlink them from, the
' document line chosen in GR_4. All fields are Shared, so every open wizard instance shares them;
' per-form state lives in the form's user data sources.
Imports System.Collections.Generic
Imports System.Math
Imports System.Runtime.InteropServices
Imports System.Xml
Imports IXVINOR_SBOClass
Imports IXVINOR_Waiter

Partial Public Class frmAssistantActivites

    ''' <summary>
    ''' Placeholder inside the GR_2 query resource; strReqGR2 replaces it with a dialect-specific
    ''' expression that formats the parent-task label.
    ''' </summary>
    Const strReqGR2ReplaceTacheSup As String = "{{TacheSup}}"

    ''' <summary>
    ''' Prefix of the per-dossier task sub-query, ending in WHERE so GetGR2SousReqForCmdMenu and
    ''' GetGR2SousReqForDossier can append the dossier condition. ROW_NUMBER is computed inside each
    ''' sub-query, so when several are joined by UNION ALL each dossier's tasks are numbered from 1
    ''' in U_Ordre order.
    ''' </summary>
    Const strReqGR2SousReq As String = "SELECT CAST(ROW_NUMBER() OVER (ORDER BY T1.""U_Ordre"") AS VARCHAR) AS ""OrdreSup"", ""U_Tache"", ""U_Dossier"" " & _
                                        "FROM ""@IXVINOR_SUIVITACHE"" T1 " & _
                                        "INNER JOIN ""@IXVINOR_TACHE"" T0 ON T0.""Code"" = T1.""U_Tache"" " & _
                                        "WHERE "
    ''' <summary>
    ''' Incremented on every Load and never decremented, so UIDs keep growing for as long as the
    ''' class stays loaded.
    ''' </summary>
    Private Shared IXVINOR_AssAct As Integer = 0
    ''' <summary>
    ''' Shared holder for return codes from SAPbobsCOM calls, message box answers and LoadGR_2; its
    ''' value only means something right after the call that set it.
    ''' </summary>
    Private Shared lRetCode As Integer = 0
    ''' <summary>
    ''' Receives the error text from GetLastError when an activity Add fails.
    ''' </summary>
    Private Shared sErr As String = ""
    ''' <summary>
    ''' Guards et_FORM_RESIZE: resizeForm runs only while this is True, and Load clears it while the
    ''' form is being built.
    ''' </summary>
    Private Shared resizable As Boolean = False
    ''' <summary>
    ''' Set by AffectationActivites and DesaffectationActivites; MAJFactuHT consumes it to skip
    ''' exactly one Facturation HT lost-focus event and then resets it.
    ''' </summary>
    Private Shared blocLost As Boolean = False
    ''' <summary>
    ''' GR_3 row under the last right click, captured in beforeRightClickEvent and used by menuEvent
    ''' to delete or duplicate that row; one value for all open wizards.
    ''' </summary>
    Private Shared row As Integer = -1
    ''' <summary>
    ''' True from a GR_3 right click until the next click or key press; while it is set, GR_3
    ''' lost-focus lookups and recalculations are skipped.
    ''' </summary>
    Private Shared jetonSuppression As Boolean = False
    ''' <summary>
    ''' Margin in pixels used by resizeForm as left and top offset and subtracted twice from the
    ''' form width for full-width items.
    ''' </summary>
    Private Shared bord As Integer = 20

    ''' <summary>
    ''' Layout values in percent of form height or width, applied by resizeForm: GR_4 height, tops
    ''' of the GR_5/GR_6 labels and grids, their height and width, and GR_6's left edge.
    ''' </summary>
    Private Shared hGR_4 As Double = 36
    Private Shared tSGR_56 As Double = 46
    Private Shared tGR_56 As Double = 50
    Private Shared hGR_56 As Double = 33.33
    Private Shared wGR_56 As Double = 38.33
    Private Shared lGR_6 As Double = 58.33

    ''' <summary>
    ''' Left and width (percent of form width) and tops (percent of form height) of the BU_Aff and
    ''' BU_DeAff buttons placed between GR_5 and GR_6.
    ''' </summary>
    Private Shared lBAffDesaff As Double = 44
    Private Shared wBAffDesaff As Double = 10.83
    Private Shared tBaff As Double = 62
    Private Shared tBdesaff As Double = 70

    ''' <summary>
    ''' Opens a new wizard instance. pointEntree selects the path (menu, dossier or cmd); dossier
    ''' carries one dossier code, or for cmd a semicolon-separated list split by
    ''' selectionDossierGR_1, and cmd is the order number read by remplissageGR_2 and
    ''' affectationDocGR_3.
    ''' </summary>
    Public Shared Sub Load(ByVal pointEntree As String, ByVal dossier As String, ByVal cmd As String)
        ' When IsB1HVersion is True the wizard is refused with a status bar message and no form is
        ' created.
        If SBOTools.IsB1HVersion Then
            SBOTools.SetStatusBarMessage("Cette fonctionalité n'est pas disponible sur cette version", SAPbouiCOM.BoMessageTime.bmt_Short, True)
            Exit Sub
        End If

        Dim oXmlDoc As New XmlDocument
        Try
            resizable = False
            ' The Shared counter gives each opened wizard its own UID, such as IXVINOR_AA0 then
            ' IXVINOR_AA1, so several wizards can be open at once.
            Dim strUid As String = "IXVINOR_AA" & IXVINOR_AssAct.ToString
            IXVINOR_AssAct += 1
            ' The SRF layout is loaded from the application folder and its form UID is rewritten
            ' before LoadBatchActions, so the new form is registered under strUid and
            ' SBOforms.Item(strUid) finds it straight away.
            oXmlDoc = SBOTools.LoadAndCleanSRF(modSDOne.AppPath & "frmAssistantActivites.srf")
            oXmlDoc.SelectSingleNode("/Application/forms/action/form/@uid").Value = strUid
            modSDOne.SBOapp.LoadBatchActions(oXmlDoc.InnerXml)

            ' Déclaration du User DataSource
            SBOforms.Item(strUid).DataSources.UserDataSources.Add("ptEntree", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 20)
            ' ptEntree is read back by itemEvent, filtrer, LoadGR_2 and MessageLiaisonTaches to
            ' choose pane transitions and query shape, so it must be set before any of them runs.
            SBOforms.Item(strUid).DataSources.UserDataSources.Item("ptEntree").ValueEx = pointEntree

            ' The 250-character long text can hold several codes; selectionDossierGR_1 splits it
            ' on semicolons.
            SBOforms.Item(strUid).DataSources.UserDataSources.Add("codeDoss", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 250)
            SBOforms.Item(strUid).DataSources.UserDataSources.Item("codeDoss").ValueEx = dossier

            ' avecTache records whether the user chose task-linked activities; it starts at F,
            ' MessageLiaisonTaches sets T or F, and BU_P on pane 3 returns to pane 2 only when it
            ' is T.
            SBOforms.Item(strUid).DataSources.UserDataSources.Add("avecTache", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 1)
            SBOforms.Item(strUid).DataSources.UserDataSources.Item("avecTache").ValueEx = "F"

            ' Order number used as DocNum in the remplissageGR_2 and affectationDocGR_3 queries
            ' through Val, so a non-numeric value becomes 0.
            SBOforms.Item(strUid).DataSources.UserDataSources.Add("cmdNum", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 20)
            SBOforms.Item(strUid).DataSources.UserDataSources.Item("cmdNum").ValueEx = cmd

            ' Six standard menu entries are switched off for this form only.
            SBOforms.Item(strUid).EnableMenu("1281", False)
            SBOforms.Item(strUid).EnableMenu("1291", False)
            SBOforms.Item(strUid).EnableMenu("1282", False)
            SBOforms.Item(strUid).EnableMenu("1289", False)
            SBOforms.Item(strUid).EnableMenu("1290", False)
            SBOforms.Item(strUid).EnableMenu("1288", False)

            ' Resizing is enabled before the pane logic below, so later resize events reposition
            ' items through resizeForm.
            resizable = True

            ' menu starts on pane 1 with an unfiltered dossier list; dossier skips the dossier
            ' choice and asks at once whether activities are task-linked; cmd builds everything up
            ' to pane 3 without asking.
            Select Case pointEntree
                Case "menu"
                    LoadGR_1(strUid, False)
                    loadChampsFiltre(strUid)
                    SBOforms.Item(strUid).PaneLevel = 1

                Case "dossier"
                    MessageLiaisonTaches(strUid)
                ' The order of calls matters: selectionDossierGR_1 must select GR_1 rows before
                ' LoadGR_2 reads them, remplissageGR_2 writes counts into rows LoadGR_2 created,
                ' and affectationDocGR_3 fills the table LoadGR_3 just built. Freeze holds
                ' repainting until all steps are done.
                Case "cmd"
                    SBOforms.Item(strUid).PaneLevel = 3
                    SBOforms.Item(strUid).Freeze(True)
                    LoadGR_1(strUid, False)
                    loadChampsFiltre(strUid)
                    selectionDossierGR_1(strUid)
                    lRetCode = LoadGR_2(strUid)
                    remplissageGR_2(strUid)
                    LoadGR_3(strUid, False)
                    affectationDocGR_3(strUid)
                    SBOforms.Item(strUid).Freeze(False)
            End Select

            With SBOforms.Item(strUid)
                ' Two popups, each with one child, are added to this form's menu, with IDs built
                ' from the form number: form IXVINOR_AA2 gets IXVINOR_Sup-2- with child
                ' IXVINOR_Sup1-2- and IXVINOR_Add-2- with child IXVINOR_Add1-2-. menuEvent matches
                ' the child prefixes.
                SBOTools.UI.Menus.Add(SBOTools.UI.Menus.Add(.Menu, "IXVINOR_Sup-" + strUid.Replace("IXVINOR_AA", "") + "-", "Suppression de la ligne", SAPbouiCOM.BoMenuType.mt_POPUP, 0, True, False, "").SubMenus, "IXVINOR_Sup1-" + strUid.Replace("IXVINOR_AA", "") + "-", "Supprimer la ligne", SAPbouiCOM.BoMenuType.mt_STRING, 0, True, False, "").Image = modSDOne.AppPath + "petitLogoO.jpg"
                SBOTools.UI.Menus.Add(SBOTools.UI.Menus.Add(.Menu, "IXVINOR_Add-" + strUid.Replace("IXVINOR_AA", "") + "-", "Ajout de lignes à partir de cette ligne", SAPbouiCOM.BoMenuType.mt_POPUP, 1, True, False, "").SubMenus, "IXVINOR_Add1-" + strUid.Replace("IXVINOR_AA", "") + "-", "Dupliquer la ligne", SAPbouiCOM.BoMenuType.mt_STRING, 0, True, False, "").Image = modSDOne.AppPath + "petitLogoO.jpg"
            End With
        Catch ex As Exception
            ' Any failure while building the form is only reported on the status bar with its
            ' stack trace; a form already loaded stays open.
            SBOTools.SetStatusBarMessage("SD-One : frmAssistantCreationActivites.Load : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try

    End Sub

    ''' <summary>
    ''' After-event dispatcher for a wizard form. Button presses move between panes (1 dossiers, 2
    ''' tasks, 3 activities, 4 document links), clicks manage grid selections, lost-focus events
    ''' recompute dependent GR_3 cells, and got-focus stores the starting cell value for MAJTotal.
    ''' </summary>
    Public Shared Sub itemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent)
        Select Case pEvent.EventType
            Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED

                Dim oForm As SAPbouiCOM.Form = SBOapp.Forms.Item(pFormUID)
                Dim pointEntree As String = oForm.DataSources.UserDataSources.Item("ptEntree").ValueEx
                Select Case pEvent.ItemUID
                    Case "BU_A"
                        oForm.Close()
                    ' Next button; its effect depends on the current pane, and on pane 3 also on
                    ' the entry point.
                    Case "BU_S"
                        Select Case oForm.PaneLevel
                            Case 1
                                ' Pane 1 needs at least one selected dossier, because LoadGR_2
                                ' builds its dossier list from GR_1's selected rows.
                                If CType(oForm.Items.Item("GR_1").Specific, SAPbouiCOM.Grid).Rows.SelectedRows.Count = 0 Then
                                    SBOTools.SetStatusBarMessage("Veuillez sélectionner au moins un dossier", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                                    Exit Sub
                                End If
                                MessageLiaisonTaches(pFormUID)
                            ' From pane 2, GR_3 is reloaded with False as second argument before
                            ' pane 3 is shown; MessageLiaisonTaches passes True when it skips pane
                            ' 2.
                            Case 2
                                LoadGR_3(pFormUID, False)
                                oForm.PaneLevel = 3
                            Case 3
                                If pointEntree <> "cmd" Then
                                    If Not ControleChampsGR_3(pFormUID) Then Exit Sub
                                    ' Answers are 1 (Oui), 2 (Non) or 3 (Précédent); 3 matches no
                                    ' Case, so the wizard stays on pane 3 and nothing is created.
                                    lRetCode = SBOapp.MessageBox("Ces activités seront-elles liées à des lignes de document ?", 1, "Oui", "Non", "Précédent")
                                    Select Case lRetCode
                                        Case 1
                                            If LoadGR_4(pFormUID) Then
                                                'Si GR_4 = 0
                                                lRetCode = SBOapp.MessageBox("Vos dossiers n'ont pas de commande ou de facture de prépaiement dans lequel il y a des articles de prestation, voulez-vous créer ces activités sans les liées à des ligne de document ?", 1, "Oui", "Non", "")
                                                If lRetCode <> 1 Then Exit Sub
                                                If CreationActiviteGR_3(pFormUID) Then oForm.Close()
                                            Else
                                                'si GR_4 > 0 
                                                oForm.PaneLevel = 4
                                            End If
                                        ' Non creates the activities without document links; the
                                        ' form closes only when creation succeeds, so after a
                                        ' rollback GR_3 can be corrected and sent again.
                                        Case 2
                                            If CreationActiviteGR_3(pFormUID) Then oForm.Close()
                                    End Select
                                Else
                                    'Le point d'entrée est la fenêtre de commande
                                    If Not ControleChampsGR_3(pFormUID) Then Exit Sub
                                    ' In the cmd path GR_3 was already linked to the order lines
                                    ' by affectationDocGR_3, so only a confirmation is asked; any
                                    ' answer other than Oui leaves the form open.
                                    lRetCode = SBOapp.MessageBox("Etes-vous sûr de vouloir créer les activités ?", 1, "Oui", "Non", "")

                                    Select Case lRetCode
                                        Case 1
                                            If CreationActiviteGR_3(pFormUID) Then oForm.Close()
                                    End Select
                                End If
                        End Select


                    ' Back button. On pane 2 a menu wizard returns to dossier selection while a
                    ' dossier wizard asks the task question again, since the dossier path never
                    ' loads GR_1.
                    Case "BU_P"
                        Select Case oForm.PaneLevel
                            Case 2
                                If pointEntree = "menu" Then
                                    oForm.PaneLevel = 1
                                    Exit Sub
                                ElseIf pointEntree = "dossier" Then
                                    MessageLiaisonTaches(pFormUID)
                                End If
                            ' On pane 3 the target depends on how the pane was reached:
                            ' task-linked runs go back to pane 2, menu runs to pane 1, dossier
                            ' runs ask the task question again, and cmd runs, which start on pane
                            ' 3, close.
                            Case 3
                                If oForm.DataSources.UserDataSources.Item("avecTache").ValueEx = "T" Then
                                    oForm.PaneLevel = 2
                                    Exit Sub
                                ElseIf pointEntree = "menu" Then
                                    oForm.PaneLevel = 1
                                    Exit Sub
                                ElseIf pointEntree = "dossier" Then
                                    MessageLiaisonTaches(pFormUID)
                                ElseIf pointEntree = "cmd" Then
                                    oForm.Close()
                                End If

                            Case 4
                                oForm.PaneLevel = 3
                        End Select

                    ' Link or unlink the selected GR_5/GR_6 activities, then reload both grids
                    ' from the updated data with LoadGR_56.
                    Case "BU_Aff"
                        AffectationActivites(pFormUID)
                        LoadGR_56(pFormUID)
                    Case "BU_DeAff"
                        DesaffectationActivites(pFormUID)
                        LoadGR_56(pFormUID)
                    ' Pane 4 finish button; creation uses the document links assigned through
                    ' BU_Aff.
                    Case "BU_T"
                        Select Case oForm.PaneLevel
                            Case 4
                                If CreationActiviteGR_3(pFormUID) Then oForm.Close()
                        End Select

                    ' Adds one GR_3 row whose combo columns start on their first valid value.
                    Case "BU_AA"
                        AjoutLigneGR_3(pFormUID)

                    Case "bFiltrer"
                        filtrer(pFormUID)

                End Select

            ' Any click clears jetonSuppression, ending the window opened by a GR_3 right click.
            ' GR_1, GR_5 and GR_6 use GridSelect's toggle selection.
            Case SAPbouiCOM.BoEventTypes.et_CLICK
                jetonSuppression = False
                Select Case pEvent.ItemUID
                    Case "GR_1", "GR_5", "GR_6"
                        GridSelect(pFormUID, pEvent)
                    ' GR_4 keeps one selected row: the clicked row replaces any previous
                    ' selection, and LoadGR_56 reloads the activity grids for that line. Clicks on
                    ' group rows never get here, because beforeItemEvent cancels them.
                    Case "GR_4"
                        Dim oGrid As SAPbouiCOM.Grid = SBOforms.Item(pFormUID).Items.Item("GR_4").Specific
                        oGrid.Rows.SelectedRows.Clear()
                        oGrid.Rows.SelectedRows.Add(pEvent.Row)
                        LoadGR_56(pFormUID)

                End Select

            Case SAPbouiCOM.BoEventTypes.et_LOST_FOCUS
                Select Case pEvent.ItemUID
                    Case "GR_3"
                        ' jetonSuppression is set by a GR_3 right click; while it holds, leaving a
                        ' cell triggers none of the lookups below.
                        If Not jetonSuppression Then
                            Select Case pEvent.ColUID
                                'Cas ou on change le code dossier
                                Case "Dossier"
                                    MAJLibelleDossier(pFormUID, pEvent.Row)
                                    'Cas ou on entre une ligne de document
                                Case "Ligne de document"
                                    MAJMontantFacturation(pFormUID, pEvent.Row)
                                    'Cas ou on entre une ressource
                                Case "Traité par"
                                    MAJTauxHoraire(pFormUID, pEvent.Row)
                                    'Cas ou on change les heures ou le taux horaire
                                Case "Taux horaire", "Date de début", "Date de fin", "Heure de début", "Heure de fin", "Heures effectives", "Heures de déplacement", "Heures de pause"
                                    MAJTotal(pFormUID, pEvent)
                                Case "Tâche liée"
                                    MAJRemarquesContenu(pFormUID, pEvent.Row)
                            End Select
                        End If
                    ' Editing Facturation HT in GR_5 or GR_6 writes the amount either to the
                    ' matching GR_3 row or straight to the stored activity; see MAJFactuHT.
                    Case "GR_5", "GR_6"
                        Select Case pEvent.ColUID
                            Case "Facturation HT"
                                MAJFactuHT(pFormUID, pEvent)
                        End Select
                End Select

            ' Only the Partenaire column's choose-from-list is handled; its choice fills partner
            ' code, name and contact in the same GR_3 row.
            Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                Select Case pEvent.ColUID
                    Case "Partenaire"
                        ChooseFromListPartenaire(pFormUID, pEvent)
                End Select

            ' Stores the focused GR_3 cell value so MAJTotal can compare it with ValOnLostFocus
            ' and skip work when nothing changed. If reading the cell throws, an empty string is
            ' stored.
            Case SAPbouiCOM.BoEventTypes.et_GOT_FOCUS
                If pEvent.ItemUID = "GR_3" Then
                    Try
                        modSDOne.ValOnGetFocus = CType(SBOforms.Item(pFormUID).Items.Item("GR_3").Specific, SAPbouiCOM.Grid).DataTable.GetValue(pEvent.ColUID, pEvent.Row)
                    Catch ex As Exception
                        modSDOne.ValOnGetFocus = ""
                    End Try
                End If

            ' resizeForm is skipped until Load has finished building the form and enabled
            ' resizing.
            Case SAPbouiCOM.BoEventTypes.et_FORM_RESIZE
                If resizable Then
                    resizeForm(pFormUID)
                End If

            Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK
                Select Case pEvent.ItemUID
                    Case "GR_3"
                        Select Case pEvent.ColUID
                            Case "Contenus"

                                ' The grid row is converted to its data table row, which can
                                ' differ from the visible row, before the Contenus text is passed
                                ' to frmTexteLibre along with form, item and column.
                                Dim r As Integer = CInt(SBOforms.Item(pFormUID).Items.Item("GR_3").Specific.getdatatablerowindex(pEvent.Row))

                                frmTexteLibre.load(pFormUID, pEvent.ItemUID, pEvent.ColUID, r, CType(SBOforms.Item(pFormUID).Items.Item("GR_3").Specific, SAPbouiCOM.Grid).DataTable.GetValue("Contenus", r))

                        End Select
                End Select

            Case SAPbouiCOM.BoEventTypes.et_KEY_DOWN
                jetonSuppression = False

            Case SAPbouiCOM.BoEventTypes.et_COMBO_SELECT

        End Select
    End Sub

    ''' <summary>
    ''' Before-event hooks: cancel clicks on GR_4 group rows and replace the default link-button
    ''' action in GR_3 and GR_4 by opening the linked document directly.
    ''' </summary>
    Public Shared Sub beforeItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
        Select Case pEvent.EventType
            Case SAPbouiCOM.BoEventTypes.et_CLICK
                Select Case pEvent.ItemUID
                    ' pBubbleEvent takes the IsLeaf result, so a click on a non-leaf row of GR_4
                    ' is cancelled and never reaches itemEvent.
                    Case "GR_4"
                        pBubbleEvent = GR_4RowIsCollapse(pFormUID, pEvent.Row)
                End Select

            Case SAPbouiCOM.BoEventTypes.et_MATRIX_LINK_PRESSED
                Select Case pEvent.ItemUID
                    Case "GR_3"
                        Select Case pEvent.ColUID
                            Case "Document lié"
                                ' The standard link action is cancelled; the form type comes from
                                ' the row's Type de document, and the key from
                                ' GetObjectKeyFromStrings applied to that type and the stored
                                ' Document lié value.
                                pBubbleEvent = False
                                Dim oGrid As SAPbouiCOM.Grid = SBOforms.Item(pFormUID).Items.Item("GR_3").Specific
                                Dim typeDoc As String = oGrid.DataTable.GetValue("Type de document", pEvent.Row)
                                SBOapp.OpenForm(CType(typeDoc, SAPbouiCOM.BoFormObjectEnum), "", SBOTools.GetObjectKeyFromStrings(typeDoc, oGrid.DataTable.GetValue("Document lié", pEvent.Row)))
                        End Select

                    Case "GR_4"
                        Select Case pEvent.ColUID
                            Case "Document"
                                ' Same handling for GR_4's Document column, using GR_4's own Type
                                ' de document.
                                pBubbleEvent = False
                                Dim oGrid As SAPbouiCOM.Grid = SBOforms.Item(pFormUID).Items.Item("GR_4").Specific
                                Dim typeDoc As String = oGrid.DataTable.GetValue("Type de document", pEvent.Row)
                                SBOapp.OpenForm(CType(typeDoc, SAPbouiCOM.BoFormObjectEnum), "", SBOTools.GetObjectKeyFromStrings(typeDoc, oGrid.DataTable.GetValue("Document", pEvent.Row)))
                        End Select

                End Select

        End Select
    End Sub

    ''' <summary>
    ''' After a form of type 651 adds its record, the ObjectKey XML is parsed for
    ''' ContactParams/ContactCode; parse errors are only shown on the status bar.
    ''' </summary>
    Public Shared Sub formDataEvent(ByVal sFormUID As String, ByRef pBusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef pBubbleEvent As Boolean)
        Try

            Select Case pBusinessObjectInfo.EventType
                Case SAPbouiCOM.BoEventTypes.et_FORM_DATA_ADD
                    Select Case pBusinessObjectInfo.FormTypeEx
                        Case "651"
                            Dim oXmlDoc As New XmlDocument
                            oXmlDoc.InnerXml = pBusinessObjectInfo.ObjectKey
                            Dim strcode As String = oXmlDoc.SelectSingleNode("//ContactParams//ContactCode").InnerText
                    End Select
            End Select

        Catch ex As Exception
            SBOTools.SetStatusBarMessage(ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' A right click on GR_3 stores the clicked row in the Shared row field and enables this form's
    ''' delete and duplicate popups before the menu appears.
    ''' </summary>
    Public Shared Sub beforeRightClickEvent(ByRef pevent As SAPbouiCOM.ContextMenuInfo, ByRef pBubbleEvent As Boolean)
        Try
            Select Case pevent.ItemUID
                Case "GR_3"
                    row = pevent.Row
                    jetonSuppression = True
                    ' Menu IDs carry the form number, so form "IXVINOR_AA3" uses "IXVINOR_Sup-3-".
                    ' Each open wizard therefore has its own popups.
                    EnableMenu("IXVINOR_Sup-" & pevent.FormUID.Replace("IXVINOR_AA", "") & "-", pevent.FormUID, True)
                    EnableMenu("IXVINOR_Add-" & pevent.FormUID.Replace("IXVINOR_AA", "") & "-", pevent.FormUID, True)
            End Select

        Catch ex As Exception
            SBOTools.SetStatusBarMessage("SD-One : frmAssistantActivites : beforeRightClickEvent : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Both popups are disabled again after the right click, so only GR_3 right clicks ever enable
    ''' them.
    ''' </summary>
    Public Shared Sub rightClickEvent(ByRef pevent As SAPbouiCOM.ContextMenuInfo, ByRef pBubbleEvent As Boolean)
        Try
            EnableMenu("IXVINOR_Sup-" & pevent.FormUID.Replace("IXVINOR_AA", "") & "-", pevent.FormUID, False)
            EnableMenu("IXVINOR_Add-" & pevent.FormUID.Replace("IXVINOR_AA", "") & "-", pevent.FormUID, False)
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("SD-One : frmAssistantActivites : rightClickEvent : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Enables or disables the given menu ID in this form's own Menus collection; errors only
    ''' produce a status bar message.
    ''' </summary>
    Private Shared Sub EnableMenu(ByRef idMenu As String, ByRef sFormUID As String, ByVal EnableFlag As Boolean)
        Try
            SBOTools.UI.Menus.Enable(SBOforms.Item(sFormUID).Menu, idMenu, EnableFlag, False)
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("SD-One : frmAssistantActivites : EnableMenu : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Handles the child entries of the wizard popups, acting on the active form's GR_3 and the row
    ''' saved by beforeRightClickEvent: delete removes that data table row, duplicate opens
    ''' frmCbLigne for it. The prefix test ignores the form number in the ID, so the active form
    ''' decides which wizard is affected.
    ''' </summary>
    Public Shared Sub menuEvent(ByRef pEvent As SAPbouiCOM.MenuEvent)
        Try

            If pEvent.MenuUID.StartsWith("IXVINOR_Sup1") Then
                '' si on clique sur le sous-menu supprimer
                CType(SBOTools.SboActiveForm.Items.Item("GR_3").Specific, SAPbouiCOM.Grid).DataTable.Rows.Remove(row)
            ElseIf pEvent.MenuUID.StartsWith("IXVINOR_Add1") Then
                '' Si on clique sur le sous menu dupliquer
                frmCbLigne.Load(SBOTools.SboActiveForm.UniqueID, row)
            End If

        Catch ex As Exception
            SBOTools.SetStatusBarMessage("SD-One : frmAssistantActivites : menuEvent : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Creates one activity per GR_3 row inside a single transaction. The first failed Add rolls
    ''' back every row already added and stops, and False is returned so the form stays open.
    ''' </summary>
    Private Shared Function CreationActiviteGR_3(ByVal pFormUID As String) As Boolean
        ' A wait window stays up for the whole run; each exit path below closes it.
        Dim frmWait As New clsWaiter
        frmWait.Show("Création en cours." & vbCrLf & "Merci de bien vouloir patienter...", "CC")
        Dim oGrid As SAPbouiCOM.Grid = SBOapp.Forms.Item(pFormUID).Items.Item("GR_3").Specific
        Dim i As Integer = 0

        ' Déclaration des variables
        Dim itemCode As String '' le code article
        Dim oCode As String '' Le type d'origine de l'activité

        Dim hDeb As Integer
        Dim mDeb As Integer
        Dim hFin As Integer
        Dim mFin As Integer

        Dim dDeb As DateTime
        Dim dFin As DateTime

        Dim oParamDOne As Dictionary(Of String, SD_One_Tools.clsOptSaisie)


        ' Collects one entry per distinct document line that received an activity, shaped type -
        ' entry - line - new activity key, e.g. 17 - 245 - 3 - 1021.
        Dim hashLiaisons As New Hashtable
        Dim oRecordSet As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim oActivity As SAPbobsCOM.Contacts
        ' Everything up to the commit or rollback runs in one transaction, so either all GR_3 rows
        ' become activities or none do.
        SBOTools.StartTransaction("")
        Try
            ' count is the last row index; an empty GR_3 runs no iteration, commits an empty
            ' transaction and returns True.
            Dim count As Integer = oGrid.DataTable.Rows.Count - 1
            For i = 0 To count
                '' Creation en memoire de l'activité
                oActivity = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oContacts)
                itemCode = ""
                Dim iA As Integer = 0
                With oGrid.DataTable
                    oActivity.Activity = SAPbobsCOM.BoActivities.cn_Meeting
                    oActivity.UserFields.Fields.Item("U_IXVINOR_Dossier").Value = .GetValue("Dossier", i)

                    ' recuperation code tache
                    oActivity.UserFields.Fields.Item("U_IXVINOR_LinkedTache").Value = .GetValue("Tâche liée", i)

                    ' --> code origine
                    oCode = oGrid.DataTable.GetValue("Type de document", i)
                    ' An empty document type is stored as -, the same marker
                    ' DesaffectationActivites writes when it removes a link.
                    If oCode = "" Then
                        oActivity.UserFields.Fields.Item("U_IXVINOR_LinkedObj").Value = "-"
                    Else
                        oActivity.UserFields.Fields.Item("U_IXVINOR_LinkedObj").Value = oCode
                    End If

                    ' --> numero origine 
                    oActivity.UserFields.Fields.Item("U_IXVINOR_LinkedOrder").Value = oGrid.DataTable.GetValue("Document lié", i).ToString()


                    ' --> Numero de ligne

                    If oGrid.DataTable.GetValue("Document lié", i).ToString() <> "" Then
                        ' Only types 17 and 13 set DocType; DocEntry is then derived from DocType
                        ' and Document lié through GetObjectKeyFromStrings, and the line number
                        ' goes to U_IXVINOR_LinkOrdrL.
                        Select Case oGrid.DataTable.GetValue("Type de document", i)
                            Case "13"
                                oActivity.DocType = 13
                            Case "17"
                                oActivity.DocType = 17
                        End Select
                        oActivity.DocEntry = SBOTools.GetObjectKeyFromStrings(oActivity.DocType.ToString(), oGrid.DataTable.GetValue("Document lié", i).ToString())
                        oActivity.UserFields.Fields.Item("U_IXVINOR_LinkOrdrL").Value = oGrid.DataTable.GetValue("Ligne de document", i)

                        ' Alimentation de la collection pour la gestion des relations de document, on verifie avant si la ligne n'y à pas déjà été ajoutée

                        Dim c As String() = New String(4) {}
                        ' itemCode becomes DocType - DocEntry - line, e.g. 17 - 245 - 3; rows
                        ' without a linked document keep an empty itemCode and are not recorded.
                        c(0) = oActivity.DocType.ToString()
                        c(1) = " - "
                        c(2) = oActivity.DocEntry.ToString()
                        c(3) = " - "
                        c(4) = oGrid.DataTable.GetValue("Ligne de document", i).ToString()
                        itemCode = String.Concat(c)


                    End If

                    ' HandledBy takes the Traité par value, the same employee MAJTauxHoraire used
                    ' to fill the rate.
                    oActivity.HandledBy = .GetValue("Traité par", i)

                    ' Taux horaire
                    oActivity.UserFields.Fields.Item("U_IXVINOR_Taux").Value = .GetValue("Taux horaire", i)

                    ' Contenus
                    oActivity.Details = Left(.GetValue("Remarques", i), 60)
                    oActivity.CardCode = .GetValue("Partenaire", i)


                    ' Details holds at most 60 characters of Remarques, the limit
                    ' ControleChampsGR_3 already checks. Type is converted with CInt, so the combo
                    ' value must be numeric.
                    oActivity.ActivityType = CInt(.GetValue("Type", i))
                    ' Sujet holds a subject name; GetOCLSCodeWithName maps it to a code, and a
                    ' result of 0 leaves Subject unset.
                    Dim st As Integer = modSDOne.GetOCLSCodeWithName(.GetValue("Sujet", i))
                    If st <> 0 Then
                        oActivity.Subject = st.ToString()
                    End If
                    oActivity.Recontact = .GetValue("Date de début", i)

                    iA = 0
                    ' Hours are stored as HHMM integers: DivRem splits 930 into hour 9 and
                    ' remainder 30, giving 09:30 on the Recontact date.
                    hDeb = Math.DivRem(CInt(.GetValue("Heure de début", i)), 100, iA)

                    mDeb = iA

                    dDeb = New DateTime(oActivity.Recontact.Year, oActivity.Recontact.Month, oActivity.Recontact.Day, hDeb, mDeb, 0)
                    oActivity.StartTime = dDeb

                    ' The end time is built on the Recontact date, as the start is; Heure de fin
                    ' supplies only hour and minute, e.g. 1745 gives 17:45.
                    oActivity.EndDuedate = .GetValue("Date de fin", i)
                    hFin = Math.DivRem(CInt(.GetValue("Heure de fin", i)), 100, iA)
                    mFin = iA
                    dFin = New DateTime(oActivity.Recontact.Year, oActivity.Recontact.Month, oActivity.Recontact.Day, hFin, mFin, 0)

                    oActivity.EndTime = dFin

                    oActivity.UserFields.Fields.Item("U_IXVINOR_Effectif").Value = .GetValue("Heures effectives", i)

                    oActivity.UserFields.Fields.Item("U_IXVINOR_Trajet").Value = .GetValue("Heures de déplacement", i)

                    ' Heures de Pause
                    oActivity.UserFields.Fields.Item("U_IXVINOR_Pause").Value = .GetValue("Heures de pause", i)

                    ' Lieu
                    oActivity.Location = .GetValue("Lieu", i)
                    oActivity.Notes = .GetValue("Contenus", i)

                    ' Facturable
                    oActivity.UserFields.Fields.Item("U_IXVINOR_Facturabl").Value = .GetValue("Facturable", i)

                    ' Facturation HT
                    oActivity.UserFields.Fields.Item("U_IXVINOR_FactuHT").Value = .GetValue("Facturation HT", i)
                    ' Configurable entry fields: each clsOptSaisie names a GR_3 column
                    ' (Description) and an OCLG user field U_FieldID. An empty cell takes the
                    ' field default (DfltDate for type D); a filled cell takes FldDate for date
                    ' fields, else the raw grid value.
                    oParamDOne = SD_One_Tools.clsOptSaisie.OptSaisies(True)
                    For Each asi As SD_One_Tools.clsOptSaisie In oParamDOne.Values
                        If .GetValue(asi.Description, i).ToString() = "" Then
                            Dim oCUfd As New modSDOne.clsCUFD("OCLG", asi.FieldID)
                            If oCUfd.TypeID <> "D" Then
                                oActivity.UserFields.Fields.Item("U_" & asi.FieldID).Value = oCUfd.Dflt
                            Else
                                oActivity.UserFields.Fields.Item("U_" & asi.FieldID).Value = oCUfd.DfltDate
                            End If
                        Else
                            Dim oUFD1 As New modSDOne.clsUFD1("OCLG", asi.FieldID, .GetValue(asi.Description, i).ToString())
                            If oUFD1.TypeID = "D" Then
                                oActivity.UserFields.Fields.Item("U_" & asi.FieldID).Value = oUFD1.FldDate
                            Else
                                oActivity.UserFields.Fields.Item("U_" & asi.FieldID).Value = oGrid.DataTable.GetValue(asi.Description, i)
                            End If

                        End If

                    Next

                End With
                ' Add returns 0 on success. On the first non-zero code the whole transaction is
                ' rolled back, the error text is read and shown, and Exit Function returns False,
                ' keeping the wizard open.
                lRetCode = oActivity.Add()
                If lRetCode <> 0 Then
                    SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    SBOcomp.GetLastError(lRetCode, sErr)
                    SBOTools.SetStatusBarMessage("La création de l'activité a échouée : " & sErr, SAPbouiCOM.BoMessageTime.bmt_Long, True)
                    oRecordSet = Nothing
                    frmWait.Close()
                    Exit Function
                Else
                    '' relations
                    If Not hashLiaisons.ContainsKey(itemCode) And itemCode <> "" Then
                        ' GetNewObjectKey gives the key of the activity just added, so the stored
                        ' entry reads e.g. 17 - 245 - 3 - 1021; a document line already present is
                        ' not added again.
                        itemCode += " - " & SBOcomp.GetNewObjectKey().ToString
                        hashLiaisons.Add(itemCode, itemCode)
                    End If
                End If
            Next
        Catch ex As Exception
            ' Any exception, such as a failed CInt conversion, rolls back everything added so far
            ' and returns False.
            SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
            oRecordSet = Nothing
            frmWait.Close()
            SBOTools.StatusBarSetText(ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Success)
            Exit Function
        End Try

        ' Reached only after every row was added: the commit runs and True lets callers close the
        ' form.
        SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")
        oRecordSet = Nothing
        frmWait.Close()
        SBOTools.StatusBarSetText("Les activités ont été créés.", SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Success)
        Return True

    End Function

    ''' <summary>
    ''' Positions items from the current form size. The filter area and GR_4 span the width minus
    ''' two margins; GR_5 and GR_6 sit side by side with the buttons between them. For 800 x 600:
    ''' GR_4 is 216 high; GR_5 and GR_6 start at top 300, are 200 high and 307 wide, at left 20 and
    ''' 467; the buttons sit at left 352, 87 wide, tops 372 and 420.
    ''' </summary>
    Private Shared Sub resizeForm(ByVal sFormUID As String)
        Dim oform As SAPbouiCOM.Form = SBOforms.Item(sFormUID)
        Dim h As Integer = oform.Height
        Dim w As Integer = oform.Width

        ' resizefilterform =======================================================================

        With oform.Items.Item("rFiltre")
            .Left = bord
            .Top = bord
            .Width = w - 2 * bord
        End With

        ' Commentaires on pane 2 and Contenus on pane 3 are held at 200 pixels on each resize, the
        ' width LoadGR_2 also sets after AutoResizeColumns.
        If oform.PaneLevel = 2 Then
            With CType(oform.Items.Item("GR_2").Specific, SAPbouiCOM.Grid).Columns.Item("Commentaires")
                .Width = 200
            End With
        End If

        If oform.PaneLevel = 3 Then
            With CType(oform.Items.Item("GR_3").Specific, SAPbouiCOM.Grid).Columns.Item("Contenus")
                .Width = 200
            End With
        End If

        ' resizefome ============================================================================

        With oform.Items.Item("sGR_4")
            .Left = bord
            .Top = bord
            .Width = w - 2 * bord
        End With

        With oform.Items.Item("GR_4")
            .Left = bord
            .Top = bord + 20
            .Height = CType(hGR_4 * h / 100, Integer)
            .Width = w - 2 * bord
        End With

        With oform.Items.Item("sGR_5")
            .Left = bord
            .Top = CType(tSGR_56 * h / 100, Integer)
            .Width = CType(wGR_56 * w / 100, Integer)
        End With

        With oform.Items.Item("GR_5")
            .Left = bord
            .Top = CType(tGR_56 * h / 100, Integer)
            .Height = CType(hGR_56 * h / 100, Integer)
            .Width = CType(wGR_56 * w / 100, Integer)
        End With

        With oform.Items.Item("sGR_6")
            .Left = CType(lGR_6 * w / 100, Integer)
            .Top = CType(tSGR_56 * h / 100, Integer)
            .Width = CType(wGR_56 * w / 100, Integer)
        End With

        With oform.Items.Item("GR_6")
            .Left = CType(lGR_6 * w / 100, Integer)
            .Top = CType(tGR_56 * h / 100, Integer)
            .Height = CType(hGR_56 * h / 100, Integer)
            .Width = CType(wGR_56 * w / 100, Integer)
        End With

        With oform.Items.Item("BU_Aff")
            .Left = CType(lBAffDesaff * w / 100, Integer)
            .Top = CType(tBaff * h / 100, Integer)
            .Width = CType(wBAffDesaff * w / 100, Integer)
        End With

        With oform.Items.Item("BU_DeAff")
            .Left = CType(lBAffDesaff * w / 100, Integer)
            .Top = CType(tBdesaff * h / 100, Integer)
            .Width = CType(wBAffDesaff * w / 100, Integer)
        End With

        ' GR_5 and GR_6 columns are auto-sized only while pane 4 is shown.
        If oform.PaneLevel = 4 Then
            CType(oform.Items.Item("GR_5").Specific, SAPbouiCOM.Grid).AutoResizeColumns()
            CType(oform.Items.Item("GR_6").Specific, SAPbouiCOM.Grid).AutoResizeColumns()
        End If
    End Sub

    ''' <summary>
    ''' Toggles the clicked row in a multi-select grid: with nothing selected it is added; otherwise
    ''' the selected rows are scanned in row order and the clicked row is removed if found, added if
    ''' not. E.g. with {2, 5} selected, clicking 5 leaves {2} and clicking 7 gives {2, 5, 7}.
    ''' </summary>
    Private Shared Sub GridSelect(ByVal sFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent)
        Dim oGrid As SAPbouiCOM.Grid = SBOforms.Item(sFormUID).Items.Item(pEvent.ItemUID).Specific
        If oGrid.Rows.SelectedRows.Count = 0 Then
            oGrid.Rows.SelectedRows.Add(pEvent.Row)
        Else
            Dim i As Integer = 0
            Dim actuelRow As Object = oGrid.Rows.SelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_RowOrder)
            ' The loop stops on a match or at the last selected index, so afterwards actuelRow
            ' holds either the clicked row or the last selected row.
            While actuelRow <> pEvent.Row And i < oGrid.Rows.SelectedRows.Count - 1
                i += 1
                actuelRow = oGrid.Rows.SelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_RowOrder)
            End While
            If actuelRow = pEvent.Row Then
                oGrid.Rows.SelectedRows.Remove(actuelRow)
            Else
                oGrid.Rows.SelectedRows.Add(pEvent.Row)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Propagates an edited Facturation HT from GR_5 or GR_6. Rows with Index nouvelle activité
    ''' filled point at a GR_3 row still to be created, so only GR_3 changes; other rows name an
    ''' existing activity by Code activité, which is loaded and updated at once, outside any
    ''' transaction.
    ''' </summary>
    Private Shared Sub MAJFactuHT(ByVal sFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent)
        ' The first lost-focus after an assign or unassign press is ignored, since those handlers
        ' set blocLost before the grids are reloaded.
        If blocLost Then
            blocLost = False
            Exit Sub
        End If

        Dim oGridGR_56 As SAPbouiCOM.Grid = SBOforms.Item(sFormUID).Items.Item(pEvent.ItemUID).Specific

        ' A negative data table index means the clicked grid row maps to no data row, and nothing
        ' is updated.
        If oGridGR_56.GetDataTableRowIndex(pEvent.Row) >= 0 Then

            Dim oGridGRID3 As SAPbouiCOM.Grid = SBOforms.Item(sFormUID).Items.Item("GR_3").Specific

            Dim row As Integer = oGridGR_56.GetDataTableRowIndex(pEvent.Row)

            Dim factuHT As Double = oGridGR_56.DataTable.GetValue("Facturation HT", row)

            If oGridGR_56.DataTable.GetValue("Facturation HT", row) Is Nothing Then
                oGridGR_56.DataTable.SetValue("Facturation HT", row, 0)
            End If

            ' The index is a GR_3 data table row, e.g. 4 makes GR_3 row 4 receive the same amount.
            If oGridGR_56.DataTable.GetValue("Index nouvelle activité", row).ToString() <> "" Then
                oGridGRID3.DataTable.SetValue("Facturation HT", CInt(oGridGR_56.DataTable.GetValue("Index nouvelle activité", row)), oGridGR_56.DataTable.GetValue("Facturation HT", row))
            Else
                Dim oActivity As SAPbobsCOM.Contacts = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oContacts)
                If oActivity.GetByKey(CInt(oGridGR_56.DataTable.GetValue("Code activité", row))) Then
                    oActivity.UserFields.Fields.Item("U_IXVINOR_FactuHT").Value = oGridGR_56.DataTable.GetValue("Facturation HT", row)
                    lRetCode = oActivity.Update()
                    If lRetCode <> 0 Then
                        SBOTools.StatusBarSetText("Mise à jour de l'activité " & oGridGR_56.DataTable.GetValue("Code activité", row) & " impossible", SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Success)
                    End If
                End If
                oActivity = Nothing
            End If

        End If
    End Sub

    ''' <summary>
    ''' Filter button: acts only for a menu-opened wizard on pane 1, reloading GR_1 with filtering
    ''' requested when a responsible or client is chosen.
    ''' </summary>
    Private Shared Sub filtrer(ByVal sFormUID As String)
        Dim oForm As SAPbouiCOM.Form = SBOforms.Item(sFormUID)
        Dim pointEntree As String = oForm.DataSources.UserDataSources.Item("ptEntree").ValueEx
        If pointEntree = "menu" Then
            Select Case oForm.PaneLevel
                Case 1
                    LoadGR_1(sFormUID, estFiltrable(sFormUID))
            End Select
        End If
    End Sub

    ''' <summary>
    ''' True when either the Resp or the Client user data source holds a non-empty value; both empty
    ''' makes LoadGR_1 reload unfiltered.
    ''' </summary>
    Private Shared Function estFiltrable(ByVal sFormUID As String) As Boolean

        Dim oUserDsS As SAPbouiCOM.UserDataSources = SBOforms.Item(sFormUID).DataSources.UserDataSources
        Dim selResp As Object = oUserDsS.Item("Resp").ValueEx
        Dim selClient As Object = oUserDsS.Item("Client").ValueEx

        Return selResp <> "" Or selClient <> ""
    End Function

    ''' <summary>
    ''' Fills the cbResp and cbClient combos from the dossiers now in GR_1. One query per GR_1 row,
    ''' built from a resource with the dossier code substituted and passed through
    ''' TransformReqForCompatibility, supplies the responsible employee and client; only the first
    ''' returned record is read.
    ''' </summary>
    Private Shared Sub loadChampsFiltre(ByVal sFormUID As String)
        ' Ajout des valeurs possibles pour Responsable et Client

        Dim oRecordSet As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim oGrid1 As SAPbouiCOM.Grid
        Try


            Dim oRespCombo As SAPbouiCOM.ComboBox = SBOforms.Item(sFormUID).Items.Item("cbResp").Specific
            SBOforms.Item(sFormUID).Items.Item("cbResp").DisplayDesc = True
            If SBOcomp.Version >= 882000 Then
                oRespCombo.ExpandType = SAPbouiCOM.BoExpandType.et_DescriptionOnly
            End If
            ' An empty value is added first so the filter can be cleared; the Hashtables are
            ' seeded with it so an empty employee or client code is not added a second time.
            oRespCombo.ValidValues.Add("", "")

            Dim hashTableResp As New Hashtable
            hashTableResp.Add("", "")

            Dim oClientCombo As SAPbouiCOM.ComboBox = CType(SBOforms.Item(sFormUID).Items.Item("cbClient").Specific, SAPbouiCOM.ComboBox)
            SBOforms.Item(sFormUID).Items.Item("cbClient").DisplayDesc = True
            If SBOcomp.Version >= 882000 Then
                oClientCombo.ExpandType = SAPbouiCOM.BoExpandType.et_DescriptionOnly
            End If
            oClientCombo.ValidValues.Add("", "")

            Dim hashtableClient As New Hashtable
            hashtableClient.Add("", "")

            ' Calcul des liste de valeurs possibles pour les combos responsable et client
            oGrid1 = CType(SBOforms.Item(sFormUID).Items.Item("GR_1").Specific, SAPbouiCOM.Grid)
            Dim cpt As Integer = 0
            For cpt = 0 To oGrid1.DataTable.Rows.Count - 1
                Dim req As String = modSDOne.TransformReqForCompatibility(My.Resources.res_AssistantActivites.Req_LoadChampFiltre.Replace(My.Resources.res_AssistantActivites.StrReplace_DossierCode, oGrid1.DataTable.GetValue("Dossier", cpt).ToString()), True, False, False)

                oRecordSet.DoQuery(req)
                Dim empId As String = oRecordSet.Fields.Item("empId").Value.ToString()
                ' The Hashtables remember codes already added, so each code appears once in its
                ' combo; five dossiers of one client yield a single client entry.
                If Not hashTableResp.ContainsKey(empId) Then
                    Dim empName As String = oRecordSet.Fields.Item("Responsable").Value.ToString()
                    oRespCombo.ValidValues.Add(empId, empName)
                    hashTableResp.Add(empId, empName)
                End If

                Dim cardCode As String = oRecordSet.Fields.Item("CardCode").Value.ToString()
                If Not hashtableClient.ContainsKey(cardCode) Then
                    Dim cardName As String = oRecordSet.Fields.Item("CardName").Value.ToString()
                    oClientCombo.ValidValues.Add(cardCode, cardName)
                    hashtableClient.Add(cardCode, cardName)
                End If

            Next
            oRecordSet = Nothing

        Catch ex As Exception
            ' Errors here go through modSDOne.Fatal, whereas most handlers in this class only
            ' write to the status bar or the log.
            modSDOne.Fatal("Assistant Création Activités : loadChampsFiltre : " & ex.Message)
            oRecordSet = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Selects in GR_1 the rows whose Dossier equals each code in codeDoss. E.g. D1;D3 with GR_1
    ''' rows D1, D2, D3 selects rows 0 and 2; a code absent from GR_1 is ignored, and only the first
    ''' matching row of a code is selected.
    ''' </summary>
    Public Shared Sub selectionDossierGR_1(ByVal pStrFormUID As String)
        Try
            Dim oGridGR_1 As SAPbouiCOM.Grid
            oGridGR_1 = SBOforms.Item(pStrFormUID).Items.Item("GR_1").Specific
            Dim codeDoss() As String = SBOforms.Item(pStrFormUID).DataSources.UserDataSources.Item("codeDoss").ValueEx.Split(";"c)
            Dim str As String
            For Each str In codeDoss
                Dim row As Integer = -1
                For i As Integer = 0 To oGridGR_1.DataTable.Rows.Count - 1
                    If CType(oGridGR_1.DataTable.GetValue("Dossier", i), String) = str Then
                        row = i
                        Exit For
                    End If
                Next
                If row <> -1 Then
                    oGridGR_1.Rows.SelectedRows.Add(row)
                End If
            Next
        Catch ex As Exception
            modSDOne.LogError("frmAssistantActivites.selectionDossierGR_1", ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Returns the GR_2 query resource with {{TacheSup}} replaced by a label such as 03 - parent
    ''' code - parent description. With IsB1HVersion the two-digit order comes from RIGHT('00' || n,
    ''' 2); otherwise STUFF('00', 3 - len, len, n) does the same: n = 3 gives STUFF('00', 2, 1, '3')
    ''' = 03, n = 12 gives 12.
    ''' </summary>
    Private Shared ReadOnly Property strReqGR2() As String
        Get
            Dim strReq As String = My.Resources.resSQL_HANA.Req_AsssistantActivites_GR2
            If SBOTools.IsB1HVersion Then
                strReq = strReq.Replace(strReqGR2ReplaceTacheSup, "RIGHT('00' || CAST(""OrdreSup"" AS VARCHAR), 2) || ' - ' || T0.""U_TacheSup"" || ' - ' || (SELECT T2.""U_Description"" FROM ""@IXVINOR_TACHE"" T2 WHERE T2.""Code"" = T0.""U_TacheSup"")")
            Else
                strReq = strReq.Replace(strReqGR2ReplaceTacheSup, "STUFF('00', 3-LEN(CAST(OrdreSup AS VARCHAR)), LEN(CAST(OrdreSup AS VARCHAR)), CAST(OrdreSup AS VARCHAR)) + ' - ' + T0.[U_TacheSup] + ' - ' + (SELECT T2.U_Description FROM [@IXVINOR_TACHE] T2 WHERE T2.Code = T0.U_TacheSup)")
            End If
            Return strReq
        End Get
    End Property

    ''' <summary>
    ''' Joins one task sub-query per selected GR_1 dossier with UNION ALL, each limited to top-level
    ''' tasks (empty U_TacheSup). Dossier codes pass through StrClean before being quoted; with no
    ''' selected rows the result is an empty string.
    ''' </summary>
    Private Shared Function GetGR2SousReqForCmdMenu(ByRef pGrid1 As SAPbouiCOM.Grid) As String
        Dim strReq As String = ""
        Dim i As Integer = 0
        For i = 0 To pGrid1.Rows.SelectedRows.Count - 1
            If i <> 0 Then
                strReq &= " UNION ALL "
            End If
            Dim cDoss As String = pGrid1.DataTable.GetValue("Dossier", pGrid1.Rows.SelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_RowOrder)).ToString()
            strReq &= strReqGR2SousReq & " T1.""U_Dossier"" = '" & IXVINOR_ClassLib.Objets.StrClean(cDoss, False) & "' AND COALESCE(""U_TacheSup"", '') = ''"
        Next
        Return strReq
    End Function


    ''' <summary>
    ''' Single-dossier form of the same sub-query for the dossier entry point, fed with the codeDoss
    ''' value.
    ''' </summary>
    Private Shared Function GetGR2SousReqForDossier(ByVal pDossier As String) As String
        Return strReqGR2SousReq & "T1.""U_Dossier"" = '" & IXVINOR_ClassLib.Objets.StrClean(pDossier, False) & "' AND COALESCE(""U_TacheSup"", '') = ''"
    End Function

    ''' <summary>
    ''' Fills GR_2 with the tasks of the chosen dossiers. strReqGR2's placeholders are replaced in
    ''' turn: {SousReq} by the numbered sub-query, {ListDossiers} by an OR list on T1.U_Dossier and
    ''' {ListDossiersOCLG} by the same list on U_IXVINOR_Dossier. Returns 1 when tasks were found, 2
    ''' when the first row has no dossier, and 0 if any step throws.
    ''' </summary>
    Public Shared Function LoadGR_2(ByVal pformUID As String) As Integer
        Try
            Dim oGrid1 As SAPbouiCOM.Grid = SBOapp.Forms.Item(pformUID).Items.Item("GR_1").Specific
            Dim strReq As String = strReqGR2

            Dim listDoss As String = ""
            Select Case SBOforms.Item(pformUID).DataSources.UserDataSources.Item("ptEntree").ValueEx()
                Case "menu", "cmd"
                    Dim i As Integer = 0
                    ' Builds e.g. T1.U_Dossier = 'A' OR T1.U_Dossier = 'B', doubling single quotes
                    ' in each code; the cmd path depends on selectionDossierGR_1 having selected
                    ' these rows.
                    For i = 0 To oGrid1.Rows.SelectedRows.Count - 1
                        If i <> 0 Then
                            listDoss &= " OR "
                        End If
                        Dim cDoss As String = oGrid1.DataTable.GetValue("Dossier", oGrid1.Rows.SelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_RowOrder)).ToString()
                        listDoss &= " T1.U_Dossier = '" & cDoss.Replace("'", "''") & "'"
                    Next
                Case "dossier"
                    listDoss &= "T1.U_Dossier = '" & SBOforms.Item(pformUID).DataSources.UserDataSources.Item("codeDoss").ValueEx.Replace("'", "''") & "'"
            End Select

            ' Plain text substitution, so the same condition list can filter activity rows on
            ' their U_IXVINOR_Dossier field.
            Dim listDossOCLG As String = listDoss.Replace("T1.U_Dossier", "U_IXVINOR_Dossier")

            Select Case SBOforms.Item(pformUID).DataSources.UserDataSources.Item("ptEntree").ValueEx
                Case "menu", "cmd"
                    strReq = strReq.Replace("{SousReq}", GetGR2SousReqForCmdMenu(oGrid1))
                Case "dossier"
                    strReq = strReq.Replace("{SousReq}", GetGR2SousReqForDossier(SBOforms.Item(pformUID).DataSources.UserDataSources.Item("codeDoss").ValueEx))
            End Select
            strReq = strReq.Replace("{ListDossiers}", listDoss)
            strReq = strReq.Replace("{ListDossiersOCLG}", listDossOCLG)
            Dim oGrid2 As SAPbouiCOM.Grid = SBOforms.Item(pformUID).Items.Item("GR_2").Specific
            oGrid2.DataTable.ExecuteQuery(strReq)
            oGrid2.SelectionMode = SAPbouiCOM.BoMatrixSelect.ms_None
            ' CollapseLevel 2 groups the result on its first two columns; with row selection off
            ' and every listed column read-only, only unlisted columns can still be edited.
            oGrid2.CollapseLevel = 2

            oGrid2.Columns.Item("Dossier").Editable = False
            oGrid2.Columns.Item("Tâche supérieure").Editable = False
            oGrid2.Columns.Item("Code Tâche").Editable = False
            oGrid2.Columns.Item("Nom Tâche").Editable = False
            oGrid2.Columns.Item("Description").Editable = False
            oGrid2.Columns.Item("Nb activités créées").Editable = False
            oGrid2.Columns.Item("Commentaires").Editable = False
            oGrid2.Columns.Item("Partenaire").Editable = False
            oGrid2.Columns.Item("Responsable").Editable = False
            oGrid2.Columns.Item("Service").Editable = False
            oGrid2.Columns.Item("Ordre").Editable = False

            oGrid2.AutoResizeColumns()
            oGrid2.Columns.Item("Commentaires").Width = 200

            ' An empty result still leaves one row with blank values, so the first row's Dossier
            ' decides between 1 and 2.
            If oGrid2.DataTable.GetValue("Dossier", 0).ToString() <> "" Then
                Return 1
            Else
                Return 2
            End If
        Catch ex As Exception
            SBOTools.SetStatusBarMessage(ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Asks whether activities are task-linked and routes accordingly. MessageBox returns the
    ''' button number: 1 Oui, 2 Non, 3 Précédent for menu or Annuler for dossier.
    ''' </summary>
    Public Shared Sub MessageLiaisonTaches(ByVal pFormUID As String)
        Dim oForm As SAPbouiCOM.Form = SBOapp.Forms.Item(pFormUID)
        Dim pointEntree As String = oForm.DataSources.UserDataSources.Item("ptEntree").ValueEx
        Select Case pointEntree
            Case "menu"
                lRetCode = SBOapp.MessageBox("Les activités seront-elles liées à des tâches ?", 2, "Oui", "Non", "Précédent")
            Case "dossier"
                lRetCode = SBOapp.MessageBox("Les activités seront-elles liées à des tâches ?", 2, "Oui", "Non", "Annuler")
        End Select

        ' Non skips the task pane: avecTache becomes F and GR_3 is loaded with True before pane 3.
        ' The third button closes a dossier-opened wizard and leaves a menu-opened one on its
        ' current pane.
        Select Case lRetCode
            Case 2
                oForm.DataSources.UserDataSources.Item("avecTache").ValueEx = "F"
                LoadGR_3(pFormUID, True)
                oForm.PaneLevel = 3
            Case 3
                If pointEntree = "dossier" Then
                    oForm.Close()
                End If
            ' Oui, or any other code, loads GR_2: result 1 shows pane 2, result 2 offers to go on
            ' without tasks, and 0 reports a load error and leaves the current pane.
            Case Else
                oForm.DataSources.UserDataSources.Item("avecTache").ValueEx = "T"
                lRetCode = LoadGR_2(pFormUID)

                Select Case lRetCode
                    Case 1
                        oForm.PaneLevel = 2
                    Case 2
                        lRetCode = SBOapp.MessageBox("Ce(s) dossier(s) n'ont pas de tâches, voulez-vous faire la création des activités sans liaisons avec des tâches ?", 1, "Oui", "Non", "")
                        If lRetCode = 1 Then
                            LoadGR_3(pFormUID, True)
                            oForm.PaneLevel = 3
                        End If
                    Case Else
                        SBOTools.SetStatusBarMessage("ERREUR -> Il y a une erreur lors du chargement des tâches", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                End Select
        End Select

    End Sub

    Private Shared Sub remplissageGR_2(ByVal pStrFormUID As String)
        Dim oRecordSet As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Try

            Dim oGrid2 As SAPbouiCOM.Grid = SBOforms.Item(pStrFormUID).Items.Item("GR_2").Specific
            For i As Integer = 0 To oGrid2.DataTable.Rows.Count - 1
                oGrid2.DataTable.SetValue("Nombre d'activités", i, 0)
            Next

            Dim cmdNum As String = SBOforms.Item(pStrFormUID).DataSources.UserDataSources.Item("cmdNum").ValueEx
            Dim req As String = "SELECT ""lCmd"".""U_IXVINOR_Dossier"", ""lCmd"".""U_IXVINOR_TACHEDossier"", ""lCmd"".""Quantity"" " & _
                                "FROM ORDR ""Cmd"" " & _
                                "INNER JOIN RDR1 ""lCmd"" ON ""lCmd"".""DocEntry"" = ""Cmd"".""DocEntry"" AND ""Cmd"".""DocNum"" = " & Val(cmdNum) & " AND ""lCmd"".""LineStatus"" <> 'C'"
            oRecordSet.DoQuery(req)
            While Not oRecordSet.EoF
                Dim dossier As String = oRecordSet.Fields.Item("U_IXVINOR_Dossier").Value.ToString()
                Dim codeTache As String = oRecordSet.Fields.Item("U_IXVINOR_TACHEDossier").Value.ToString()
                Dim quantity As Double = oRecordSet.Fields.Item("Quantity").Value
                For i As Integer = 0 To oGrid2.DataTable.Rows.Count - 1
                    Dim doss As String = oGrid2.DataTable.GetValue("Dossier", i).ToString()
                    Dim tache As String = oGrid2.DataTable.GetValue("Code Tâche", i).ToString()
                    ' The inner loop has no early exit, so every GR_2 row matching the dossier and
                    ' task pair receives the quantity.
                    If doss = dossier And tache = codeTache Then
                        Dim acti As Integer = oGrid2.DataTable.GetValue("Nombre d'activités", i)
                        oGrid2.DataTable.SetValue("Nombre d'activités", i, CInt(Ceiling(acti + quantity)))
                    End If
                Next
                oRecordSet.MoveNext()
            End While
            oRecordSet = Nothing
        Catch ex As Exception
            modSDOne.LogError("frmAssistantActivites.remplissageGR_2", ex, "")
            oRecordSet = Nothing
        End Try
    End Sub

    Private Shared Sub MAJLibelleDossier(ByVal pFormUID As String, ByVal indexRow As Integer)
        Dim oGrid3 As SAPbouiCOM.Grid = SBOapp.Forms.Item(pFormUID).Items.Item("GR_3").Specific
        If oGrid3.DataTable.GetValue("Dossier", indexRow) <> "" Then

            Dim oRecordSet As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Dim req As String = "SELECT T0.""U_Libelle"", T0.""U_CardCode"", T1.""CardName"", T0.""U_Contact"" " & _
                                "FROM ""@IXVINOR_DOSSIER"" T0 " & _
                                "INNER JOIN OCRD T1 ON T0.""U_CardCode"" = T1.""CardCode"" " & _
                                "WHERE T0.""Code"" = '" & oGrid3.DataTable.GetValue("Dossier", indexRow).ToString().Replace("'", "''") & "'"
            oRecordSet.DoQuery(req)
            oGrid3.DataTable.SetValue("Libelle", indexRow, oRecordSet.Fields.Item("U_Libelle").Value)
            If oGrid3.DataTable.GetValue("Partenaire", indexRow) = "" Then
                oGrid3.DataTable.SetValue("Partenaire", indexRow, oRecordSet.Fields.Item("U_CardCode").Value)
                oGrid3.DataTable.SetValue("Nom", indexRow, oRecordSet.Fields.Item("CardName").Value)
                oGrid3.DataTable.SetValue("Contact", indexRow, oRecordSet.Fields.Item("U_Contact").Value)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sets the hourly rate from the employee in Traité par through clsOHEM.GetTaux; an empty
    ''' Traité par leaves the rate unchanged. Total is not recomputed here; MAJTotal does that when
    ''' Taux horaire itself loses focus.
    ''' </summary>
    Private Shared Sub MAJTauxHoraire(ByVal pFormUID As String, ByVal indexRow As Integer)
        Dim oGrid3 As SAPbouiCOM.Grid = SBOforms.Item(pFormUID).Items.Item("GR_3").Specific

        If oGrid3.DataTable.GetValue("Traité par", indexRow) <> "" Then
            oGrid3.DataTable.SetValue("Taux horaire", indexRow, clsOHEM.GetTaux(oGrid3.DataTable.GetValue("Traité par", indexRow)))
        End If
    End Sub

    ''' <summary>
    ''' Recalculates only when ValOnGetFocus, captured on GOT_FOCUS, differs from ValOnLostFocus.
    ''' Rate and hour-count columns only recompute Total; date and time-of-day columns go through
    ''' UpdateDuration, with flags saying which side (start or end) changed and whether it was a
    ''' date or a time.
    ''' </summary>
    Private Shared Sub MAJTotal(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent)
        If ValOnGetFocus <> ValOnLostFocus Then
            SBOforms.Item(pFormUID).Freeze(True)

            Select Case pEvent.ColUID
                Case "Taux horaire", "Heures effectives", "Heures de déplacement", "Heures de pause"
                    RecalculTotal(pFormUID, pEvent.Row)
                Case "Date de début"
                    UpdateDuration(pFormUID, pEvent.Row, True, False, True)
                Case "Date de fin"
                    UpdateDuration(pFormUID, pEvent.Row, False, True, True)
                Case "Heure de début"
                    UpdateDuration(pFormUID, pEvent.Row, True, False, False)
                Case "Heure de fin"
                    UpdateDuration(pFormUID, pEvent.Row, False, True, False)
            End Select

            SBOforms.Item(pFormUID).Freeze(False)
        End If

    End Sub

    ''' <summary>
    ''' Keeps a GR_3 row's dates and hours coherent after one of them changes, then recomputes
    ''' travel, pause and effective hours with getValue and finally Total. Debut and fin tell which
    ''' side was edited, IsDate whether a date rather than an hour changed.
    ''' </summary>
    Private Shared Sub UpdateDuration(ByVal pFormUID As String, ByVal indexRow As Integer, ByVal Debut As Boolean, ByVal fin As Boolean, ByVal IsDate As Boolean)

        Dim oGrid3 As SAPbouiCOM.Grid = SBOforms.Item(pFormUID).Items.Item("GR_3").Specific

        Dim startDate As DateTime = oGrid3.DataTable.GetValue("Date de début", indexRow)
        Dim EndDate As DateTime = oGrid3.DataTable.GetValue("Date de fin", indexRow)

        SBOforms.Item(pFormUID).Freeze(True)

        ' Same day with start hour after end hour: the hour not being edited is aligned to the
        ' edited one, e.g. setting Heure de fin to 800 while the start is 900 moves the start to
        ' 800 too.
        If startDate = EndDate And oGrid3.DataTable.GetValue("Heure de début", indexRow) > oGrid3.DataTable.GetValue("Heure de fin", indexRow) Then
            If Not IsDate And fin Then
                oGrid3.DataTable.SetValue("Heure de début", indexRow, oGrid3.DataTable.GetValue("Heure de fin", indexRow))
            End If
            If Not IsDate And Debut Then
                oGrid3.DataTable.SetValue("Heure de fin", indexRow, oGrid3.DataTable.GetValue("Heure de début", indexRow))
            End If
        End If

        ' A start date after the end date is settled toward the edited side: editing the start
        ' pushes the end date to it, editing the end pulls the start date back. Both dates are
        ' then equal, so the multi-day block below is skipped.
        If startDate > EndDate Then
            If Debut Then
                EndDate = startDate
                fin = True
                oGrid3.DataTable.SetValue("Date de fin", indexRow, oGrid3.DataTable.GetValue("Date de début", indexRow))
            Else
                Debut = True
                startDate = EndDate
                oGrid3.DataTable.SetValue("Date de début", indexRow, oGrid3.DataTable.GetValue("Date de fin", indexRow))
            End If
        End If

        ' Multi-day span: the start weekday's parameters give default hours. A date edit on the
        ' start sets Heure de début to that day's HeureDebut; Heure de fin is set to HeureFin only
        ' on an end-date edit when the day after the start lies beyond the end date.
        If startDate < EndDate Then
            ' mise à jour des heures de fin et de début
            oGrid3.DataTable.SetValue("Date de fin", indexRow, EndDate)

            Dim oParamsH As SD_One_Tools.clsParamHoraires
            ' If building clsParamHoraires for the start weekday throws, the fallback writes 900
            ' as the start on a start-date edit, and 1800 as the end on an end-date edit when the
            ' day after the start equals the end date.
            Try
                oParamsH = New SD_One_Tools.clsParamHoraires(startDate.DayOfWeek)
            Catch ex As Exception
                If Debut And IsDate Then
                    oGrid3.DataTable.SetValue("Heure de début", indexRow, 900)
                    Debut = False
                End If
                startDate = startDate.AddDays(1)
                If fin And IsDate And startDate = EndDate Then
                    oGrid3.DataTable.SetValue("Heure de fin", indexRow, 1800)
                End If
            End Try
            If oParamsH IsNot Nothing Then
                If Debut And IsDate Then
                    oGrid3.DataTable.SetValue("Heure de début", indexRow, oParamsH.HeureDebut)
                    Debut = False
                End If
                startDate = startDate.AddDays(1)
                If fin And IsDate And startDate > EndDate Then
                    oGrid3.DataTable.SetValue("Heure de fin", indexRow, oParamsH.HeureFin)
                End If
            End If


        End If

        ' Mise à jour du champ Heures de déplacement
        oGrid3.DataTable.SetValue("Heures de déplacement", indexRow, getValue("Trajet", oGrid3.DataTable.GetValue("Date de début", indexRow), oGrid3.DataTable.GetValue("Heure de début", indexRow), oGrid3.DataTable.GetValue("Date de fin", indexRow), oGrid3.DataTable.GetValue("Heure de fin", indexRow)))
        ' Mise à jour du champ Heures de pause
        oGrid3.DataTable.SetValue("Heures de pause", indexRow, getValue("Pause", oGrid3.DataTable.GetValue("Date de début", indexRow), oGrid3.DataTable.GetValue("Heure de début", indexRow), oGrid3.DataTable.GetValue("Date de fin", indexRow), oGrid3.DataTable.GetValue("Heure de fin", indexRow)))
        ' Mise à jour du champ Heures effectives
        oGrid3.DataTable.SetValue("Heures effectives", indexRow, getValue("Effectif", oGrid3.DataTable.GetValue("Date de début", indexRow), oGrid3.DataTable.GetValue("Heure de début", indexRow), oGrid3.DataTable.GetValue("Date de fin", indexRow), oGrid3.DataTable.GetValue("Heure de fin", indexRow)))
        ' Freeze is released before RecalculTotal, which freezes and releases the form again on
        ' its own.
        SBOforms.Item(pFormUID).Freeze(False)

        ' Mise à jour du champ Total

        RecalculTotal(pFormUID, indexRow)

    End Sub

    ''' <summary>
    ''' Computes Effectif, Trajet or Pause hours between two dates and HHMM times from the weekday
    ''' parameters in clsParamHoraires. Each day in the range adds its own Effectif, Pause and
    ''' Trajet; the first and last day then lose the hours cut off by a custom start or end time. A
    ''' weekday whose parameters cannot be built is skipped, and an unknown type falls through the
    ''' Select and returns 0.
    ''' </summary>
    Private Shared Function getValue(ByVal type As String, ByVal StartDate As DateTime, ByVal hrDeb As Integer, ByVal EndDate As DateTime, ByVal hrFin As Integer) As Double
        Dim h As Double = 0
        Dim pause As Double = 0
        Dim trajet As Double = 0
        Dim d As DateTime = StartDate
        Do While d <= EndDate
            Try
                Dim oParamsH As SD_One_Tools.clsParamHoraires = New SD_One_Tools.clsParamHoraires(d.DayOfWeek)
                ' Single day with custom hours: hours are computed directly and the loop ends.
                ' With defaults 900-1800, Effectif 8, Pause 1, Trajet 0.5: 900-1200 gives x = 3,
                ' at most half of 8, so Effectif 3 with no pause or travel; 800-1800 gives x = 10,
                ' so Pause 1, Trajet 0.5 and Effectif 10 - 1 - 0.5 = 8.5.
                If StartDate = EndDate And (oParamsH.HeureDebut <> hrDeb Or oParamsH.HeureFin <> hrFin) Then
                    ' Cas ou on a modifié les heures de début et fin de façon à ce qu'ils ne correspondent pas à ceux par defaut
                    Dim mDtDeb As DateTime
                    Dim mDtFin As DateTime
                    mDtDeb = d.AddHours(hrDeb \ 100)
                    mDtDeb = mDtDeb.AddMinutes(hrDeb Mod 100)

                    mDtFin = EndDate.AddHours(hrFin \ 100)
                    mDtFin = mDtFin.AddMinutes(hrFin Mod 100)
                    Dim x As Double = DateDiff(DateInterval.Minute, mDtDeb, mDtFin) / 60
                    If x <= oParamsH.Effectif / 2 Then
                        h = x
                    Else
                        pause += oParamsH.Pause
                        trajet += oParamsH.Trajet
                        h = x - pause - trajet
                    End If

                    Exit Do

                End If

                ' General path, also taken by a single day matching the defaults, which then
                ' yields exactly that day's Effectif, Pause and Trajet.
                h += oParamsH.Effectif
                pause += oParamsH.Pause
                trajet += oParamsH.Trajet
                Dim Pbis As Double = 0
                ' Late start on the first day: the gap from the default start is subtracted from
                ' h, and if it exceeds half of h the day's pause is marked in Pbis for removal.
                ' E.g. default 900, Effectif 8, Pause 1, start 1400: gap 5 > 4, so h = 3 and pause
                ' drops by 1. An earlier start gives a negative gap, which adds hours.
                If d = StartDate And oParamsH.HeureDebut <> hrDeb Then
                    Dim mDtDeb As DateTime
                    Dim mHeureDeb As DateTime
                    Dim paramDtDeb As DateTime
                    Dim paramHeureDeb As DateTime

                    mDtDeb = d.AddHours(hrDeb \ 100)
                    mHeureDeb = mDtDeb.AddMinutes(hrDeb Mod 100)

                    paramDtDeb = d.AddHours(oParamsH.HeureDebut \ 100)
                    paramHeureDeb = paramDtDeb.AddMinutes(oParamsH.HeureDebut Mod 100)

                    Dim minute As Double = DateDiff(DateInterval.Minute, paramHeureDeb, mHeureDeb) / 60
                    If minute > h / 2 Then
                        Pbis = oParamsH.Pause
                    End If
                    h -= minute
                End If

                ' Early finish on the last day works the same way with the gap before the default
                ' end; Pbis stays at one pause even when both ends qualify. The half-of-h test
                ' uses h accumulated over all days so far.
                If d = EndDate And oParamsH.HeureFin <> hrFin Then
                    Dim mDtFin As DateTime
                    Dim mHeureFin As DateTime
                    Dim paramDtFin As DateTime
                    Dim paramHeureFin As DateTime

                    mDtFin = d.AddHours(hrFin \ 100)
                    mHeureFin = mDtFin.AddMinutes(hrFin Mod 100)

                    paramDtFin = d.AddHours(oParamsH.HeureFin \ 100)
                    paramHeureFin = paramDtFin.AddMinutes(oParamsH.HeureFin Mod 100)

                    Dim minute As Double = DateDiff(DateInterval.Minute, mHeureFin, paramHeureFin) / 60
                    If minute > h / 2 And Pbis = 0 Then
                        Pbis = oParamsH.Pause
                    End If
                    h -= minute
                End If
                ' Pbis is reset for each day, so at most one pause is removed per day before
                ' moving to the next.
                pause -= Pbis

                d = d.AddDays(1)
            Catch ex As Exception
                ' A day whose parameters cannot be read adds nothing, and the loop still advances.
                d = d.AddDays(1)
            End Try
        Loop

        Select Case type
            Case "Effectif"
                Return h
            Case "Trajet"
                Return trajet
            Case "Pause"
                Return pause
        End Select
    End Function

    ''' <summary>
    ''' Sets Total = Taux horaire x billable hours for one GR_3 row. Row is a grid row, mapped
    ''' through GetDataTableRowIndex for every read and write. Example: flags Effectif Y, Trajet Y,
    ''' Pause N with 7, 0.5 and 1 hours at rate 50 give 50 x 7.5 = 375.
    ''' </summary>
    Private Shared Sub RecalculTotal(ByVal pFormUID As String, ByVal Row As Integer)
        SBOforms.Item(pFormUID).Freeze(True)
        Dim oGrid3 As SAPbouiCOM.Grid = SBOforms.Item(pFormUID).Items.Item("GR_3").Specific
        Dim rst As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        Dim tready As Double
        ' The dossier's type selects a @IXVINOR_PARAMTEMPS row. Its Y/N flags decide which kinds
        ' of hours are billed.
        rst.DoQuery("SELECT * FROM ""@IXVINOR_PARAMTEMPS"" WHERE ""U_TypeDossier"" = (SELECT ""U_TypeDossier"" FROM ""@IXVINOR_DOSSIER"" WHERE ""Code"" = '" & oGrid3.DataTable.GetValue("Dossier", oGrid3.GetDataTableRowIndex(Row)).ToString().Replace("'", "''") & "')")
        If Not rst.EoF Then
            tready = 0
            If rst.Fields.Item("U_Pause").Value = "Y" Then
                tready += oGrid3.DataTable.GetValue("Heures de pause", oGrid3.GetDataTableRowIndex(Row))
            End If
            If rst.Fields.Item("U_Effectif").Value = "Y" Then
                tready += oGrid3.DataTable.GetValue("Heures effectives", oGrid3.GetDataTableRowIndex(Row))
            End If
            If rst.Fields.Item("U_Trajet").Value = "Y" Then
                tready += oGrid3.DataTable.GetValue("Heures de déplacement", oGrid3.GetDataTableRowIndex(Row))
            End If

        Else
            ' Without a matching parameter row, effective and travel hours are billed and pause is
            ' left out.
            tready = oGrid3.DataTable.GetValue("Heures effectives", oGrid3.GetDataTableRowIndex(Row)) + oGrid3.DataTable.GetValue("Heures de déplacement", oGrid3.GetDataTableRowIndex(Row))
        End If
        oGrid3.DataTable.SetValue("Total", oGrid3.GetDataTableRowIndex(Row), oGrid3.DataTable.GetValue("Taux horaire", oGrid3.GetDataTableRowIndex(Row)) * tready)
        SBOforms.Item(pFormUID).Freeze(False)

    End Sub

    ''' <summary>
    ''' Copies the unit price of the linked document line into Facturation HT. {{Table}} becomes RDR
    ''' for type 17 (ORDR/RDR1) or INV for 13 (OINV/INV1); any other type returns before querying.
    ''' The line is chosen by LineNum = Val of Ligne de document.
    ''' </summary>
    Private Shared Sub MAJMontantFacturation(ByVal pFormUID As String, ByVal indexRow As Integer)
        Dim oGrid3 As SAPbouiCOM.Grid = SBOforms.Item(pFormUID).Items.Item("GR_3").Specific

        Dim oDataTable As SAPbouiCOM.DataTable = oGrid3.DataTable
        Dim oRecordSet As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        Dim req As String = "SELECT T1.""Price"" " & _
                            "FROM ""O{{Table}}"" T0 " & _
                            "INNER JOIN ""{{Table}}1"" T1 ON T0.""DocEntry"" = T1.""DocEntry"" " & _
                            "WHERE T0.""DocEntry"" = " & SBOTools.GetObjectKeyFromStrings(oDataTable.GetValue("Type de document", indexRow).ToString(), oDataTable.GetValue("Document lié", indexRow).ToString()) & " AND T1.""LineNum"" = " & Val(oGrid3.DataTable.GetValue("Ligne de document", indexRow).ToString)

        Select Case oDataTable.GetValue("Type de document", indexRow).ToString()
            Case "17"
                req = req.Replace("{{Table}}", "RDR")
            Case "13"
                req = req.Replace("{{Table}}", "INV")
            Case Else
                Exit Sub

        End Select

        oRecordSet.DoQuery(req)
        oDataTable.SetValue("Facturation HT", indexRow, oRecordSet.Fields.Item("Price").Value)

        oDataTable = Nothing

    End Sub

    ''' <summary>
    ''' Clears the row's partner, name and contact, then fills them with CardCode, CardName and
    ''' CntctPrsn of the first selected record of the choose-from-list event. Errors are ignored.
    ''' </summary>
    Private Shared Sub ChooseFromListPartenaire(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent)

        Try

            Dim oGrid3 As SAPbouiCOM.Grid = SBOapp.Forms.Item(pFormUID).Items.Item("GR_3").Specific
            oGrid3.DataTable.SetValue("Partenaire", pEvent.Row, "")
            oGrid3.DataTable.SetValue("Nom", pEvent.Row, "")
            oGrid3.DataTable.SetValue("Contact", pEvent.Row, "")
            If pEvent IsNot Nothing AndAlso CObj(pEvent).SelectedObjects IsNot Nothing Then

                Dim i As Integer = 0

                For i = 0 To CType(pEvent, SAPbouiCOM.ChooseFromListEvent).SelectedObjects.Rows.Count - 1

                    oGrid3.DataTable.SetValue("Partenaire", pEvent.Row, CType(pEvent, SAPbouiCOM.ChooseFromListEvent).SelectedObjects.GetValue("CardCode", 0))
                    oGrid3.DataTable.SetValue("Nom", pEvent.Row, CType(pEvent, SAPbouiCOM.ChooseFromListEvent).SelectedObjects.GetValue("CardName", 0))
                    oGrid3.DataTable.SetValue("Contact", pEvent.Row, CType(pEvent, SAPbouiCOM.ChooseFromListEvent).SelectedObjects.GetValue("CntctPrsn", 0))

                Next
            End If

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Appends one GR_3 row and presets Traité par, Type, Lieu and Facturable to the first valid
    ''' value of each combo column. The new row is the last data table row, which affectationDocGR_3
    ''' uses as lastRow. Each combo needs at least one valid value, or Item(0) throws.
    ''' </summary>
    Private Shared Sub AjoutLigneGR_3(ByVal sFormUID As String)
        Dim oGrid3 As SAPbouiCOM.Grid = SBOforms.Item(sFormUID).Items.Item("GR_3").Specific

        oGrid3.DataTable.Rows.Add(1)
        Dim cbCol As SAPbouiCOM.ComboBoxColumn

        cbCol = CType(oGrid3.Columns.Item("Traité par"), SAPbouiCOM.ComboBoxColumn)
        oGrid3.DataTable.SetValue("Traité par", oGrid3.DataTable.Rows.Count - 1, cbCol.ValidValues.Item(0).Value)

        cbCol = CType(oGrid3.Columns.Item("Type"), SAPbouiCOM.ComboBoxColumn)
        oGrid3.DataTable.SetValue("Type", oGrid3.DataTable.Rows.Count - 1, cbCol.ValidValues.Item(0).Value)

        cbCol = CType(oGrid3.Columns.Item("Lieu"), SAPbouiCOM.ComboBoxColumn)
        oGrid3.DataTable.SetValue("Lieu", oGrid3.DataTable.Rows.Count - 1, cbCol.ValidValues.Item(0).Value)

        cbCol = CType(oGrid3.Columns.Item("Facturable"), SAPbouiCOM.ComboBoxColumn)
        oGrid3.DataTable.SetValue("Facturable", oGrid3.DataTable.Rows.Count - 1, cbCol.ValidValues.Item(0).Value)
    End Sub

    Private Shared Sub MAJRemarquesContenu(ByVal sFormUID As String, ByVal indexRow As Integer)
        Dim oGrid3 As SAPbouiCOM.Grid = SBOforms.Item(sFormUID).Items.Item("GR_3").Specific

        Dim oRecordSet As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim req As String = "SELECT ""U_Description"", ""U_Commentaires"" FROM ""@IXVINOR_SUIVITACHE"" " & _
                            "WHERE ""U_Dossier"" = '" & oGrid3.DataTable.GetValue("Dossier", indexRow).ToString().Replace("'", "''") & "' AND ""U_Tache"" = '" & oGrid3.DataTable.GetValue("Tâche liée", indexRow).ToString().Replace("'", "''") & "'"
        oRecordSet.DoQuery(req)

        oGrid3.DataTable.SetValue("Remarques", indexRow, oRecordSet.Fields.Item("U_Description").Value)
        oGrid3.DataTable.SetValue("Contenus", indexRow, oRecordSet.Fields.Item("U_commentaires").Value)

    End Sub

    ''' <summary>
    ''' Checks GR_3 before creation and stops at the first problem: missing dossier, no start date,
    ''' or Remarques longer than 60 characters. An empty grid passes.
    ''' </summary>
    Private Shared Function ControleChampsGR_3(ByVal pFormUID As String) As Boolean
        Dim oGridGR_3 As SAPbouiCOM.Grid = SBOforms.Item(pFormUID).Items.Item("GR_3").Specific

        Dim i As Integer = 0
        For i = 0 To oGridGR_3.DataTable.Rows.Count - 1
            With oGridGR_3.DataTable
                If .GetValue("Dossier", i).ToString() = "" Then
                    SBOTools.SetStatusBarMessage("Veuillez entrer un Code Dossier.", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                    Return False
                End If

                ' Year 1 is the year of DateTime.MinValue, treated here as no date entered.
                If CType(.GetValue("Date de début", i), DateTime).Year = 1 Then
                    SBOTools.SetStatusBarMessage("Veuillez entrer une Date de début.", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                    Return False
                End If

                If .GetValue("Remarques", i).ToString().Length > 60 Then
                    SBOTools.SetStatusBarMessage("La taille de la remarques doit-être inférieure à 60 caractères", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                    Return False
                End If


            End With
        Next

        Return True
    End Function

    ''' <summary>
    ''' cmd path: turns the open, non-inventory lines of the cmd order into GR_3 activities. Lines
    ''' without a task get QtyRound new rows filled with dossier, partner, today's date, the
    ''' weekday's default hours and the line price; lines with a task are attached to existing GR_3
    ''' rows of that task with no document yet, one row per unit.
    ''' </summary>
    Private Shared Sub affectationDocGR_3(ByVal pStrFormUID As String)
        Dim oRecordSet3 As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Try
            Dim oGridGR_3 As SAPbouiCOM.Grid = SBOforms.Item(pStrFormUID).Items.Item("GR_3").Specific
            Dim oDT3 As SAPbouiCOM.DataTable = oGridGR_3.DataTable
            Dim cmdNum As String = SBOforms.Item(pStrFormUID).DataSources.UserDataSources.Item("cmdNum").ValueEx

            ' The parameter sub-query is cross joined, so each order line carries today's weekday
            ' hours from @IXVINOR_PARAMHORAIRES; if that sub-query returns no row, the whole
            ' result is empty. Quantity is rounded to whole units, e.g. 2.4 gives 2 rows.
            Dim req2 As String = "SELECT ""lCmd"".""DocEntry"", ""lCmd"".""U_IXVINOR_Dossier"", ""Dos"".""U_Libelle"", ""cmd"".""CardCode"", ""par"".""CardName"", ""par"".""CntctPrsn"", ""lCmd"".""LineNum"", ROUND(CAST(""lCmd"".""Quantity"" AS DECIMAL), 0) AS ""QtyRound"", ""lCmd"".""U_IXVINOR_TACHEDossier"", CURRENT_TIMESTAMP AS ""DateJour"", ""hor"".""U_HeureDebut"", ""hor"".""U_HeureFin"", ""hor"".""U_Effectif"", ""hor"".""U_Pause"", ""hor"".""U_Trajet"", ""lCmd"".""Price"" " & _
                                "FROM ORDR ""cmd"" " & _
                                "INNER JOIN RDR1 ""lCmd"" ON ""lCmd"".""DocEntry"" = ""cmd"".""DocEntry"" AND ""cmd"".""DocNum"" = " & Val(cmdNum) & " AND ""lCmd"".""LineStatus"" <> 'C' " & _
                                "INNER JOIN OITM ""art"" ON ""art"".""ItemCode"" = ""lCmd"".""ItemCode"" AND ""art"".""InvntItem"" = 'N' " & _
                                "LEFT JOIN ""@IXVINOR_DOSSIER"" ""Dos"" ON ""Dos"".""Code"" = ""lCmd"".""U_IXVINOR_Dossier"" " & _
                                "INNER JOIN OCRD ""par"" ON ""par"".""CardCode"" = ""cmd"".""CardCode"", " & _
                                "(SELECT ""U_HeureDebut"", ""U_HeureFin"", ""U_Effectif"", ""U_Pause"", ""U_Trajet"" FROM ""@IXVINOR_PARAMHORAIRES"" WHERE ""Code"" = '" & IXVINOR_ClassLib.Objets.StrClean(SD_One_Tools.clsParamHoraires.GetStrJourForParamsHoraires(Now.DayOfWeek), False) & "') hor"
            oRecordSet3.DoQuery(req2)

            While Not oRecordSet3.EoF
                Dim doc As String = oRecordSet3.Fields.Item("DocEntry").Value.ToString()
                Dim codeTache As String = oRecordSet3.Fields.Item("U_IXVINOR_TACHEDossier").Value.ToString()
                Dim ligne As String = oRecordSet3.Fields.Item("LineNum").Value

                Dim quantite As Integer = oRecordSet3.Fields.Item("QtyRound").Value
                Dim price As Double = oRecordSet3.Fields.Item("Price").Value

                If codeTache = "" Then
                    ' pas de tache liée, il faut donc créer les lignes manquantes
                    Dim doss As String = oRecordSet3.Fields.Item("U_IXVINOR_Dossier").Value.ToString()
                    Dim libD As String = oRecordSet3.Fields.Item("U_Libelle").Value.ToString()
                    Dim cardCode As String = oRecordSet3.Fields.Item("Cardcode").Value.ToString()
                    Dim cardName As String = oRecordSet3.Fields.Item("CardName").Value.ToString()
                    Dim contact As String = oRecordSet3.Fields.Item("CntctPrsn").Value.ToString()
                    Dim hrDeb As Integer = oRecordSet3.Fields.Item("U_HeureDebut").Value
                    Dim hrFin As Integer = oRecordSet3.Fields.Item("U_HeureFin").Value
                    Dim effectif As Double = oRecordSet3.Fields.Item("U_Effectif").Value
                    Dim pause As Double = oRecordSet3.Fields.Item("U_Pause").Value
                    Dim trajet As Double = oRecordSet3.Fields.Item("U_Trajet").Value
                    For i As Integer = 0 To quantite - 1
                        AjoutLigneGR_3(pStrFormUID)
                        Dim lastRow As Integer = oDT3.Rows.Count - 1
                        oDT3.SetValue("Dossier", lastRow, doss)
                        oDT3.SetValue("Libelle", lastRow, libD)
                        ' Type 17 with the order number from cmdNum in Document lié lets
                        ' CreationActiviteGR_3 later derive DocEntry from them.
                        oDT3.SetValue("Type de document", lastRow, "17")
                        oDT3.SetValue("Document lié", lastRow, cmdNum)
                        oDT3.SetValue("Ligne de document", lastRow, ligne)
                        oDT3.SetValue("Partenaire", lastRow, cardCode)
                        oDT3.SetValue("Nom", lastRow, cardName)
                        oDT3.SetValue("Contact", lastRow, contact)
                        oDT3.SetValue("Date de début", lastRow, Now)
                        oDT3.SetValue("Heure de début", lastRow, hrDeb)
                        oDT3.SetValue("Date de fin", lastRow, Now)
                        oDT3.SetValue("Heure de fin", lastRow, hrFin)
                        oDT3.SetValue("Heures effectives", lastRow, effectif)
                        oDT3.SetValue("Heures de déplacement", lastRow, trajet)
                        oDT3.SetValue("Heures de pause", lastRow, pause)
                        oDT3.SetValue("Facturation HT", lastRow, price)
                    Next
                Else
                    For i As Integer = 0 To oGridGR_3.DataTable.Rows.Count - 1
                        ' on doit vérifier que le document/ligne n'a pas déjà été affecté, si c'est le cas tant pis, on change rien
                        Dim tdoss As String = oDT3.GetValue("Tâche liée", i).ToString
                        Dim docOf As String = oDT3.GetValue("Document lié", i).ToString

                        ' Example: a line of quantity 2 for task T with three unlinked T rows
                        ' links the first two and leaves the third free; rows that already carry a
                        ' document are not touched.
                        If tdoss = codeTache And docOf = "" Then
                            oDT3.SetValue("Type de document", i, "17")
                            oDT3.SetValue("Document lié", i, cmdNum)
                            oDT3.SetValue("Ligne de document", i, ligne)
                            oDT3.SetValue("Facturation HT", i, price)
                            quantite -= 1
                            If quantite = 0 Then
                                Exit For
                            End If
                        End If
                    Next
                End If

                oRecordSet3.MoveNext()

            End While
            oDT3 = Nothing
            oRecordSet3 = Nothing

        Catch ex As Exception
            modSDOne.LogError("frmAssistantActivites.affectationDocGR_3", ex, "")
            oRecordSet3 = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Returns IsLeaf for the grid row, True for data rows and False for group rows;
    ''' beforeItemEvent lets only leaf clicks through.
    ''' </summary>
    Public Shared Function GR_4RowIsCollapse(ByVal pFormUID As String, ByVal indexRow As Integer) As Boolean
        Return CType(SBOapp.Forms.Item(pFormUID).Items.Item("GR_4").Specific, SAPbouiCOM.Grid).Rows.IsLeaf(indexRow)
    End Function

    ''' <summary>
    ''' Links each selected GR_5 activity to the document line selected in GR_4, read as selection
    ''' item 0 since GR_4 keeps one selected row. New activities only change their GR_3 row;
    ''' existing ones are loaded by Code activité and updated one by one, each Update on its own.
    ''' Facturation HT takes the line's Prix Unitaire only while it is still 0.
    ''' </summary>
    Public Shared Sub AffectationActivites(ByVal pFormUID As String)
        Dim frmWait As New clsWaiter
        frmWait.Show("Affectation à la ligne de document." & vbCrLf & "Merci de bien vouloir patienter...", "CC")
        ' Makes MAJFactuHT ignore the next Facturation HT lost-focus event.
        blocLost = True
        Dim oGridGR_5 As SAPbouiCOM.Grid = SBOforms.Item(pFormUID).Items.Item("GR_5").Specific
        Dim oGridGR_3 As SAPbouiCOM.Grid = SBOforms.Item(pFormUID).Items.Item("GR_3").Specific
        Dim oGridGR_4 As SAPbouiCOM.Grid = SBOforms.Item(pFormUID).Items.Item("GR_4").Specific

        Dim i As Integer = 0
        For i = 0 To oGridGR_5.Rows.SelectedRows.Count - 1
            Dim rowGR5 As Integer = oGridGR_5.Rows.SelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_RowOrder)
            Dim rowGR4 As Integer = oGridGR_4.GetDataTableRowIndex(oGridGR_4.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder))

            ' A filled Index nouvelle activité is the GR_3 data table row of an activity not yet
            ' created.
            If oGridGR_5.DataTable.GetValue("Index nouvelle activité", rowGR5) <> "" Then
                Select Case oGridGR_4.DataTable.GetValue("Type de document", rowGR4)
                    Case "17"
                        oGridGR_3.DataTable.SetValue("Type de document", CInt(oGridGR_5.DataTable.GetValue("Index nouvelle activité", rowGR5)), "17")
                    Case "13"
                        oGridGR_3.DataTable.SetValue("Type de document", CInt(oGridGR_5.DataTable.GetValue("Index nouvelle activité", rowGR5)), "13")
                End Select
                oGridGR_3.DataTable.SetValue("Document lié", CInt(oGridGR_5.DataTable.GetValue("Index nouvelle activité", rowGR5)), oGridGR_4.DataTable.GetValue("Document", rowGR4))
                oGridGR_3.DataTable.SetValue("Ligne de document", CInt(oGridGR_5.DataTable.GetValue("Index nouvelle activité", rowGR5)), oGridGR_4.DataTable.GetValue("N° de la ligne", rowGR4))
                If oGridGR_3.DataTable.GetValue("Facturation HT", CInt(oGridGR_5.DataTable.GetValue("Index nouvelle activité", rowGR5))) = 0 Then
                    oGridGR_3.DataTable.SetValue("Facturation HT", CInt(oGridGR_5.DataTable.GetValue("Index nouvelle activité", rowGR5)), oGridGR_4.DataTable.GetValue("Prix Unitaire", rowGR4))
                End If
            Else
                ' Existing activity: only the custom link fields are set here, not DocType or
                ' DocEntry, which DesaffectationActivites does reset.
                Dim oActivity As SAPbobsCOM.Contacts = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oContacts)
                If oActivity.GetByKey(CInt(oGridGR_5.DataTable.GetValue("Code activité", rowGR5))) Then
                    Select Case oGridGR_4.DataTable.GetValue("Type de document", rowGR4)
                        Case "17"
                            oActivity.UserFields.Fields.Item("U_IXVINOR_LinkedObj").Value = "17"
                        Case "13"
                            oActivity.UserFields.Fields.Item("U_IXVINOR_LinkedObj").Value = "13"
                    End Select
                    oActivity.UserFields.Fields.Item("U_IXVINOR_LinkedOrder").Value = oGridGR_4.DataTable.GetValue("Document", rowGR4).ToString()
                    oActivity.UserFields.Fields.Item("U_IXVINOR_LinkOrdrL").Value = oGridGR_4.DataTable.GetValue("N° de la ligne", rowGR4).ToString()
                    If oActivity.UserFields.Fields.Item("U_IXVINOR_FactuHT").Value = 0 Then
                        oActivity.UserFields.Fields.Item("U_IXVINOR_FactuHT").Value = oGridGR_4.DataTable.GetValue("Prix Unitaire", rowGR4)
                    End If
                    lRetCode = oActivity.Update()
                    If lRetCode <> 0 Then
                        SBOTools.StatusBarSetText("Mise à jour de l'activité " & oGridGR_5.DataTable.GetValue("Code activité", rowGR5) & " impossible", SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Success)
                    End If
                End If
            End If
        Next
        frmWait.Close()
    End Sub

    Public Shared Sub DesaffectationActivites(ByVal pFormUID As String)
        Dim frmWait As New clsWaiter
        frmWait.Show("Désaffectation à la ligne de document." & vbCrLf & "Merci de bien vouloir patienter...", "CC")
        blocLost = True
        Dim oGridGR_6 As SAPbouiCOM.Grid = SBOforms.Item(pFormUID).Items.Item("GR_6").Specific
        Dim oGridGR_3 As SAPbouiCOM.Grid = SBOforms.Item(pFormUID).Items.Item("GR_3").Specific
        Dim oGridGR_4 As SAPbouiCOM.Grid = SBOforms.Item(pFormUID).Items.Item("GR_4").Specific

        ' Read once before the loop, from the single row selected in GR_4.
        Dim prixUnitaire As Double = oGridGR_4.DataTable.GetValue("Prix Unitaire", oGridGR_4.GetDataTableRowIndex(oGridGR_4.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder)))

        Dim i As Integer = 0
        For i = 0 To oGridGR_6.Rows.SelectedRows.Count - 1
            Dim rowGR6 As Integer = oGridGR_6.Rows.SelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_RowOrder)

            If oGridGR_6.DataTable.GetValue("Index nouvelle activité", rowGR6) <> "" Then
                oGridGR_3.DataTable.SetValue("Type de document", CInt(oGridGR_6.DataTable.GetValue("Index nouvelle activité", rowGR6)), "-")
                oGridGR_3.DataTable.SetValue("Document lié", CInt(oGridGR_6.DataTable.GetValue("Index nouvelle activité", rowGR6)), "")
                oGridGR_3.DataTable.SetValue("Ligne de document", CInt(oGridGR_6.DataTable.GetValue("Index nouvelle activité", rowGR6)), 0)
                If oGridGR_3.DataTable.GetValue("Facturation HT", CInt(oGridGR_6.DataTable.GetValue("Index nouvelle activité", rowGR6))) = prixUnitaire Then
                    oGridGR_3.DataTable.SetValue("Facturation HT", CInt(oGridGR_6.DataTable.GetValue("Index nouvelle activité", rowGR6)), 0)
                End If
            Else
                Dim oActivity As SAPbobsCOM.Contacts = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oContacts)
                If oActivity.GetByKey(CInt(oGridGR_6.DataTable.GetValue("Code activité", rowGR6))) Then
                    oActivity.DocType = 0
                    oActivity.DocEntry = 0
                    oActivity.UserFields.Fields.Item("U_IXVINOR_LinkedObj").Value = "-"
                    oActivity.UserFields.Fields.Item("U_IXVINOR_LinkedOrder").Value = ""
                    oActivity.UserFields.Fields.Item("U_IXVINOR_LinkOrdrL").Value = 0
                    If oActivity.UserFields.Fields.Item("U_IXVINOR_FactuHT").Value = prixUnitaire Then
                        oActivity.UserFields.Fields.Item("U_IXVINOR_FactuHT").Value = 0
                    End If
                    lRetCode = oActivity.Update()
                    If lRetCode <> 0 Then
                        SBOTools.StatusBarSetText("Mise à jour de l'activité " & oGridGR_6.DataTable.GetValue("Code activité", rowGR6) & " impossible", SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Success)
                    End If
                End If
            End If
        Next
        frmWait.Close()
    End Sub

End Class
