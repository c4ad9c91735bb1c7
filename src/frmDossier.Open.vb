' Builds and opens one case form in the SAP Business One client. It reads the form XML from
' FicheDossier.srf, widens some user data sources to sizes set elsewhere, creates the form under a
' new numbered UID and registers it in ColForms. It then caches the form, its items and its grids
' in fields shared with the rest of the partial class. It also sets which items are editable and
' which change the form mode, narrows a choose-from-list, restores saved filter choices and adds
' menu entries for this form. Setup runs frozen behind a waiting window, and the application event
' filter is cleared while the form is added and put back at the end.
Imports SAPbouiCOM
Imports System.Xml
Imports IXVINOR_ClassLib.Objets
Imports IXVINOR_SBOClass.SBOTools
Imports IXVINOR_Waiter
Partial Public Class frmDossier

    ''' <summary>
    ''' The order matters: a UID is reserved, then the XML is patched, then the method waits for any
    ''' modal window to close. Only then is the form created and registered. Its handles are cached
    ''' next, and item behaviour and menus are set up. A preset case is loaded or creation fields
    ''' are filled last.
    ''' </summary>
    Public Sub LoadInThread()
        ' This empty document is replaced by the one returned from LoadAndCleanSRF before it is
        ' used.
        Dim xmlDoc As New XmlDocument

        Dim formCreationParameters As FormCreationParams
        ' The current event filter is kept here and restored after the Try. The filter is cleared
        ' before AddEx further down.
        Dim savedFilter As Object = SBOapp.GetFilter
        ' This starts as Nothing so the Catch can tell whether the waiting window was already
        ' shown before closing it.
        Dim tWait As clsWaiter = Nothing

        Try
            ' Each opened case form gets its own UID from the running counter, for example counter
            ' 3 gives "IXVINOR_Dos3" and the next form "IXVINOR_Dos4". The UID is also the key in
            ' ColForms, so it must not repeat.
            FormUid = "IXVINOR_Dos" & IXVINOR_Dossiers
            ' The counter moves on before anything can fail. A load that aborts or throws still
            ' uses up its number, so UIDs are never reused.
            IXVINOR_Dossiers += 1
            ' The .srf file is read from the application folder. Its user data source sizes are
            ' then changed in memory before the form is built from it.
            xmlDoc = LoadAndCleanSRF(AppPath & "FicheDossier.srf")
            ' Only the children of the userdatasources action node are visited. Each one must
            ' carry a uid attribute, and the matched ones a size attribute. Nodes with any other
            ' uid keep the size written in the file.
            For Each attNode As XmlNode In xmlDoc.SelectSingleNode("/Application/forms/action/form/datasources/userdatasources/action").ChildNodes
                Select Case attNode.Attributes("uid").Value
                    Case "CodeDos", "TypeDoss"
                        ' The size value is assigned to a string attribute and converted
                        ' implicitly. For example, a SizeOfCodeTU of 20 becomes "20".
                        attNode.Attributes("size").Value = SizeOfCodeTU
                    Case "CodeCli"
                        attNode.Attributes("size").Value = SizeOfCardCode
                    Case "CodeAdr"
                        attNode.Attributes("size").Value = SizeOfAdresse
                    Case "Projet"
                        attNode.Attributes("size").Value = SizeOfProject
                    Case "Status"
                        ' Status is two characters wider than the case code. For example, a
                        ' SizeOfCodeTU of 20 gives a size of "22".
                        attNode.Attributes("size").Value = SizeOfCodeTU + 2
                End Select
            Next
            ' The creation parameters only carry the patched XML and the UID. No form exists until
            ' AddEx is called below.
            formCreationParameters = SBOapp.CreateObject(BoCreatableObjectType.cot_FormCreationParams)
            formCreationParameters.XmlData = xmlDoc.InnerXml
            formCreationParameters.UniqueID = FormUid
            tWait = New clsWaiter
            ' The waiting window stays open for the whole setup. It is closed on the modal abort,
            ' on success and in the Catch.
            tWait.Show("Traitement en cours..." & vbCrLf & "Merci de bien vouloir patienter...", "CC")
            Dim i As Integer
            ' i starts at 0, so this polls at most 20 times with 500 ms between checks. That is
            ' about ten seconds waiting for a modal window to close.
            While SboActiveForm.Modal And i < 20
                System.Threading.Thread.Sleep(500)
                i += 1
            End While

            ' The check runs again after the loop, so a modal window still open after the last
            ' sleep also aborts the load.
            If SboActiveForm.Modal Then
                SetStatusBarMessage("Message système actif, impossible de charger la fenêtre", BoMessageTime.bmt_Long, True)
                tWait.Close()
                ' This leaves before the filter is changed and before any form is created or
                ' registered. That is why skipping the restore at the end does no harm here.
                Exit Sub
            End If
            ' With no filter set, the add-on receives every event while the new form is being
            ' added. The saved filter is put back at the end.
            SBOapp.SetFilter(Nothing)
            SBOapp.Forms.AddEx(formCreationParameters)
            ' The form is registered under its UID only after AddEx has succeeded. A creation that
            ' throws leaves no entry behind.
            ColForms.Add(Me.FormUid, Me)
            ' The form and its items and user data sources are cached in fields that the other
            ' methods of this partial class use.
            SboForm = SBOforms.Item(FormUid)
            SboFormItems = SboForm.Items
            SboUserDataSources = SboForm.DataSources.UserDataSources
            ZeGridMarge = SboFormItems.Item("ZeGridMarg").Specific
            ZeGridDoc = SboFormItems.Item("ZeGridDoc").Specific
            ZeGridFrais = SboFormItems.Item("ZeGridFrai").Specific
            ZeGridTemp = SboFormItems.Item("ZeGridTemp").Specific
            ' The follow-up grid field is bound to the item "ZeGridSui", not to a name built from
            ' the field name.
            ZeGridTache = SboFormItems.Item("ZeGridSui").Specific
            FormLoadSettings("SD-One", FormUid, True, False, "")
            ResizeForm()
            ' Everything up to the matching Freeze(False) further down runs without redrawing. The
            ' Catch also unfreezes, so an error does not leave the form frozen.
            SboForm.Freeze(True)
            LoadZUDossier()
            ' The form opens in find mode, which is the only mode where tCodeDos and tLibCli are
            ' editable. The user starts by looking up a case.
            SboForm.Mode = BoFormMode.fm_FIND_MODE
            SboUserDataSources.Item("F1").ValueEx = DefaultFolder
            ' The F1 data source and the pane level get the same DefaultFolder value, so the
            ' selected folder and the visible pane match.
            SboForm.PaneLevel = DefaultFolder
            SboForm.Settings.Enabled = False
            Try
                ' Adding the print button has its own empty Catch. A failure there does not stop
                ' the rest of the form from loading.
                ClsImpressions.addButtonForPrint(FormUid)
            Catch ex As Exception
            End Try
            loadParams()
            LoadStaticInfos()
            ' Focus is moved only when this new form is the active one. If another form has taken
            ' over, focus is left alone.
            If SboActiveForm.UniqueID = FormUid Then SboForm.ActiveItem = "tCodeDos"
            ' These buttons start disabled because no case is loaded yet in find mode.
            SboFormItems.Item("bNewAct").Enabled = False
            SboFormItems.Item("bActCli").Enabled = False
            SboForm.DataSources.UserDataSources.Item("SousTache").ValueEx = "Y"
            SboFormItems.Item("bDeletePJ").Enabled = False
            ' Four menu entries are enabled on this form.
            SboForm.EnableMenu("1291", True)
            SboForm.EnableMenu("1289", True)
            SboForm.EnableMenu("1288", True)
            SboForm.EnableMenu("1290", True)
            With SboFormItems
                ' AffectsFormMode = False means changing the item does not switch the form into
                ' update mode. The folders and the filter and total fields here are for viewing,
                ' not data to save.
                .Item("Fold1").AffectsFormMode = False
                .Item("Fold2").AffectsFormMode = False
                .Item("Fold3").AffectsFormMode = False
                .Item("Fold4").AffectsFormMode = False
                .Item("Fold5").AffectsFormMode = False
                .Item("Fold6").AffectsFormMode = False
                .Item("Fold7").AffectsFormMode = False
                .Item("Fold8").AffectsFormMode = False
                .Item("Fold9").AffectsFormMode = False
                ' afm_All makes these items editable in every mode, find mode included. Folders,
                ' filters and refresh buttons therefore work before a case is loaded.
                .Item("Fold1").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_All, BoModeVisualBehavior.mvb_True)
                .Item("Fold2").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_All, BoModeVisualBehavior.mvb_True)
                .Item("Fold3").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_All, BoModeVisualBehavior.mvb_True)
                .Item("Fold4").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_All, BoModeVisualBehavior.mvb_True)
                .Item("Fold5").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_All, BoModeVisualBehavior.mvb_True)
                .Item("Fold6").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_All, BoModeVisualBehavior.mvb_True)
                .Item("Fold7").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_All, BoModeVisualBehavior.mvb_True)
                .Item("Fold8").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_All, BoModeVisualBehavior.mvb_True)
                .Item("Fold9").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_All, BoModeVisualBehavior.mvb_True)
                .Item("cRetard").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_All, BoModeVisualBehavior.mvb_True)
                .Item("cSousTache").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_All, BoModeVisualBehavior.mvb_True)
                .Item("bDevelop").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_All, BoModeVisualBehavior.mvb_True)
                .Item("bReduire").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_All, BoModeVisualBehavior.mvb_True)
                .Item("tRechTache").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_All, BoModeVisualBehavior.mvb_True)
                .Item("chDocAchat").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_All, BoModeVisualBehavior.mvb_True)
                .Item("chDocVtes").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_All, BoModeVisualBehavior.mvb_True)
                .Item("chDocStock").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_All, BoModeVisualBehavior.mvb_True)
                .Item("cTypeDoc").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_All, BoModeVisualBehavior.mvb_True)
                .Item("tDebDoc").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_All, BoModeVisualBehavior.mvb_True)
                .Item("tFinDoc").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_All, BoModeVisualBehavior.mvb_True)
                .Item("cClosedDoc").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_All, BoModeVisualBehavior.mvb_True)
                .Item("cOpenDoc").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_All, BoModeVisualBehavior.mvb_True)
                .Item("bActualise").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_All, BoModeVisualBehavior.mvb_True)
                .Item("bDocMgEnt").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_All, BoModeVisualBehavior.mvb_True)
                .Item("bActMarg").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_All, BoModeVisualBehavior.mvb_True)
                .Item("bOpenPJ").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_All, BoModeVisualBehavior.mvb_True)
                .Item("cDetailDoc").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_All, BoModeVisualBehavior.mvb_True)
                .Item("cAchSto").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_All, BoModeVisualBehavior.mvb_True)
                .Item("cActClot").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_All, BoModeVisualBehavior.mvb_True)
                .Item("cActEnCour").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_All, BoModeVisualBehavior.mvb_True)
                .Item("cFraisInt").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_All, BoModeVisualBehavior.mvb_True)
                .Item("176").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_All, BoModeVisualBehavior.mvb_True)
                .Item("178").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_All, BoModeVisualBehavior.mvb_True)
                .Item("179").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_All, BoModeVisualBehavior.mvb_True)
                .Item("180").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_All, BoModeVisualBehavior.mvb_True)
                .Item("bCalSynt").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_All, BoModeVisualBehavior.mvb_True)
                .Item("cTyMargDoc").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_All, BoModeVisualBehavior.mvb_True)
                .Item("cRegMethod").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_All, BoModeVisualBehavior.mvb_True)
                .Item("cTmpG1").AffectsFormMode = False
                .Item("cTmpG2").AffectsFormMode = False
                .Item("cTmpG3").AffectsFormMode = False
                .Item("cTyMargDoc").AffectsFormMode = False
                .Item("cRegMethod").AffectsFormMode = False
                .Item("chDocAchat").AffectsFormMode = False
                .Item("chDocVtes").AffectsFormMode = False
                .Item("chDocStock").AffectsFormMode = False
                .Item("cTypeDoc").AffectsFormMode = False
                .Item("cOpenDoc").AffectsFormMode = False
                .Item("cClosedDoc").AffectsFormMode = False
                .Item("cDetailDoc").AffectsFormMode = False
                ' The case type, the time, expenses and follow-up grids, the contact and the
                ' retention fields are set to True. Editing them marks the case as changed.
                .Item("cTypeDoss").AffectsFormMode = True
                .Item("tDebDoc").AffectsFormMode = False
                .Item("tFinDoc").AffectsFormMode = False
                .Item("ZeGridTemp").AffectsFormMode = True
                .Item("ZeGridFrai").AffectsFormMode = True
                .Item("ZeGridSui").AffectsFormMode = True
                .Item("ZeGridDoc").AffectsFormMode = False
                .Item("ZeGridPJ").AffectsFormMode = False
                .Item("tFacture").AffectsFormMode = False
                .Item("tFactureC").AffectsFormMode = False
                .Item("tLivraison").AffectsFormMode = False
                .Item("tCommande").AffectsFormMode = False
                .Item("tAcompte").AffectsFormMode = False
                .Item("tAvoir").AffectsFormMode = False
                .Item("tSumVentes").AffectsFormMode = False
                .Item("tPFacture").AffectsFormMode = False
                .Item("tPFactureC").AffectsFormMode = False
                .Item("tPLivraiso").AffectsFormMode = False
                .Item("tPCommande").AffectsFormMode = False
                .Item("tPAcompte").AffectsFormMode = False
                .Item("tPAvoir").AffectsFormMode = False
                .Item("tVteSto").AffectsFormMode = False
                .Item("tFraisInt").AffectsFormMode = False
                .Item("tSumAchat").AffectsFormMode = False
                .Item("tResult").AffectsFormMode = False
                .Item("tActClot").AffectsFormMode = False
                .Item("tActEnCour").AffectsFormMode = False
                .Item("tSumProd").AffectsFormMode = False
                .Item("cContact").AffectsFormMode = True
                .Item("tRetenue").AffectsFormMode = True
                .Item("tDateRete").AffectsFormMode = True
                .Item("cSousTache").AffectsFormMode = False
                .Item("cRetard").AffectsFormMode = False
                .Item("tRechTache").AffectsFormMode = False

                ' These four items are set here to change the form mode. Earlier in this block
                ' they were only made editable in all modes.
                .Item("cFraisInt").AffectsFormMode = True
                .Item("cActClot").AffectsFormMode = True
                .Item("cActEnCour").AffectsFormMode = True
                .Item("cAchSto").AffectsFormMode = True

                .Item("176").AffectsFormMode = False
                .Item("179").AffectsFormMode = False
                .Item("178").AffectsFormMode = False
                .Item("180").AffectsFormMode = False
            End With
            ' The two conditions nest as ((CardType = 'C') OR (CardType = 'L')). The first opens
            ' two brackets and closes one, and the second opens one and closes two. Only business
            ' partners with either value are offered in CFL_Part.
            Dim oCons As Conditions = SBOapp.CreateObject(BoCreatableObjectType.cot_Conditions)
            Dim oCon As Condition = oCons.Add()
            oCon.BracketOpenNum = 2
            oCon.Alias = "CardType"
            oCon.Operation = BoConditionOperation.co_EQUAL
            oCon.CondVal = "C"
            oCon.BracketCloseNum = 1
            oCon.Relationship = BoConditionRelationship.cr_OR
            oCon = oCons.Add()
            oCon.BracketOpenNum = 1
            oCon.Alias = "CardType"
            oCon.Operation = BoConditionOperation.co_EQUAL
            oCon.CondVal = "L"
            oCon.BracketCloseNum = 2
            SboForm.ChooseFromLists.Item("CFL_Part").SetConditions(oCons)
            With SboFormItems
                ' Each mode is set one by one rather than with afm_All (update goes with OK).
                ' tLibCli and tCodeDos are editable only in find mode, tNewDos in none, cProjet in
                ' all, and cService in add and find modes.
                .Item("tLibCli").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_Ok, BoModeVisualBehavior.mvb_False)
                .Item("tLibCli").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_Add, BoModeVisualBehavior.mvb_False)
                .Item("tLibCli").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_Ok, BoModeVisualBehavior.mvb_False)
                .Item("tLibCli").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_Find, BoModeVisualBehavior.mvb_True)
                .Item("tCodeDos").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_Ok, BoModeVisualBehavior.mvb_False)
                .Item("tCodeDos").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_Add, BoModeVisualBehavior.mvb_False)
                .Item("tCodeDos").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_Ok, BoModeVisualBehavior.mvb_False)
                .Item("tCodeDos").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_Find, BoModeVisualBehavior.mvb_True)
                .Item("tNewDos").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_Ok, BoModeVisualBehavior.mvb_False)
                .Item("tNewDos").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_Add, BoModeVisualBehavior.mvb_False)
                .Item("tNewDos").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_Ok, BoModeVisualBehavior.mvb_False)
                .Item("tNewDos").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_Find, BoModeVisualBehavior.mvb_False)
                .Item("cProjet").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_Ok, BoModeVisualBehavior.mvb_True)
                .Item("cProjet").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_Add, BoModeVisualBehavior.mvb_True)
                .Item("cProjet").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_Ok, BoModeVisualBehavior.mvb_True)
                .Item("cProjet").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_Find, BoModeVisualBehavior.mvb_True)
                .Item("cService").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_Ok, BoModeVisualBehavior.mvb_False)
                .Item("cService").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_Add, BoModeVisualBehavior.mvb_True)
                .Item("cService").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_Ok, BoModeVisualBehavior.mvb_False)
                .Item("cService").SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, BoAutoFormMode.afm_Find, BoModeVisualBehavior.mvb_True)
                ' This gives bAssCreaAc a FromPane of 4, which ties whether it shows to the form's
                ' pane level.
                .Item("bAssCreaAc").FromPane = 4
            End With
            ' Each checkbox is restored from local settings under "frmDossier.SavedData". Its
            ' current value is passed as the default, so a first run keeps the value already on
            ' the form. This runs after loadParams and LoadStaticInfos, so these saved values win.
            With SboForm.DataSources.UserDataSources
                .Item("DocOpen").ValueEx = LocalGetSetting("SD-One", "frmDossier.SavedData", "DocOpen", .Item("DocOpen").ValueEx)
                .Item("DocClosed").ValueEx = LocalGetSetting("SD-One", "frmDossier.SavedData", "DocClosed", .Item("DocClosed").ValueEx)
                .Item("DetailDoc").ValueEx = LocalGetSetting("SD-One", "frmDossier.SavedData", "DetailDoc", .Item("DetailDoc").ValueEx)
                .Item("DocAchat").ValueEx = LocalGetSetting("SD-One", "frmDossier.SavedData", "DocAchat", .Item("DocAchat").ValueEx)
                .Item("DocVentes").ValueEx = LocalGetSetting("SD-One", "frmDossier.SavedData", "DocVentes", .Item("DocVentes").ValueEx)
                .Item("DocStock").ValueEx = LocalGetSetting("SD-One", "frmDossier.SavedData", "DocStock", .Item("DocStock").ValueEx)
            End With
            ' Only parameter tables with U_Visible = 'Y' get a menu entry. No rows means no
            ' entries are added.
            Dim qryString As String = "Select ""Code"", ""U_Name"" as ""Table"", ""U_DisplayName"" from ""@IXVINOR_PARAMTAB"" where ""U_Visible""='Y'"
            Dim tmpRec As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            tmpRec.DoQuery(qryString)
            While tmpRec.EoF = False
                ' Menu IDs carry the form number and the row Code, for example "IXVINOR_TB-3-<Code>",
                ' so the handler can find both the form and the parameter table. The "IXVINOR_Dos"
                ' prefix is stripped, so this must match the UID format set above.
                UI.Menus.Add(SboForm.Menu, "IXVINOR_TB-" + FormUid.Replace("IXVINOR_Dos", "") + "-" + tmpRec.Fields.Item("Code").Value, tmpRec.Fields.Item("U_DisplayName").Value, BoMenuType.mt_STRING, 0, True, False, "")
                ' Without MoveNext the loop would never reach EoF.
                tmpRec.MoveNext()
            End While
            ' The activity details entry uses the same form number with a trailing "-" and no code
            ' after it. SboForm.UniqueID equals FormUid at this point.
            UI.Menus.Add(SboForm.Menu, "IXVINOR_DetAct-" & SboForm.UniqueID.Replace("IXVINOR_Dos", "") & "-", "Détails activités", BoMenuType.mt_STRING, 0, True, False, "")
            ' A case code set before the call is loaded while the form is still frozen. Without
            ' one, the form stays empty in find mode.
            If Not CodeDossier Is Nothing Then LoadDossier(CodeDossier, True)
            SboForm.Freeze(False)
            ' Creation mode records the order document entry in user data sources before the
            ' fields are filled from it. RemplissageChamps runs after the form is unfrozen. Any
            ' value other than "Y", Nothing included, gives "N".
            If modeCreation = "Y" Then
                SboUserDataSources.Item("modeCrea").ValueEx = "Y"
                SboUserDataSources.Item("docEntry").ValueEx = docEntryCommande
                tWait.SetMessage("Remplissage des champs..." & vbCrLf & "Merci de bien vouloir patienter...")
                RemplissageChamps(docEntryCommande)
            Else
                SboUserDataSources.Item("modeCrea").ValueEx = "N"
            End If
            ' This closes the waiting window on the success path. The Catch closes it on the error
            ' path.
            tWait.Close()
        Catch ex As Exception
            ' Errors are logged, not rethrown, so the caller does not see a failed load; the form is
            ' unfrozen and the waiting window closed first.
            If SboForm IsNot Nothing Then SboForm.Freeze(False)
            If tWait IsNot Nothing Then tWait.Close()
            ' The error is logged under the source name "frmDossier.Load".
            LogError("frmDossier.Load", ex, "")
        End Try
        ' This runs after success and after a caught error alike, so the event filter cleared
        ' before AddEx is restored in both cases.
        SBOapp.SetFilter(savedFilter)
    End Sub
End Class
