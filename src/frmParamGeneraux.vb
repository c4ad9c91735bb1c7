' Builds and drives the add-on's general settings form. Load creates a uniquely named form from
' frmParamGen.srf, fills its combos and then calls LoadSelect, which fills the data sources, the
' two print grids and the extra-tables grid. itemEvent routes button presses: item "1" saves
' everything through UpdateParams inside one transaction, while the add and parameter buttons
' start an instance of this class on an STA thread that runs AddImpression with a file dialog.
' Print settings live in the @IXVINOR_SD_IMPR user table, where U_IsMenu splits them into menu
' rows and document rows. Both print grids and the extra-tables grid are saved by deleting every
' stored row and writing the grid contents back. ImportStandardRpt runs at the start of every
' print save and installs the standard reports once per report directory.
Imports IXVINOR_SBOClass
Imports IXVINOR_SBOClass.SBOTools
Imports IXVINOR_ClassLib.Objets
Imports SD_One_Tools

Public Class frmParamGeneraux

#Region "Impressions"
    ''' <summary>
    ''' Shared counter that only Load increments and nothing resets. Each form opened in the same
    ''' process therefore gets a different UID suffix, so several settings forms can be open at
    ''' once.
    ''' </summary>
    Private Shared IXVINOR_ParamGen As Integer = 0

    ''' <summary>
    ''' UID of the settings form that AddImpression saves and then reloads. itemEvent sets it before
    ''' starting the thread, because AddImpression is an instance method and has no other way to
    ''' find the form.
    ''' </summary>
    Public FormUID As String
    ''' <summary>
    ''' Chooses what a new row from AddImpression becomes: enDossier makes a document row (U_IsMenu
    ''' "N"), and anything else makes a menu row with a U_Ordre value.
    ''' </summary>
    Public TypeImpression As enTypeImpression
    ''' <summary>
    ''' Code of the grid row whose parameter file is being chosen, and only bParam sets it. When it
    ''' is filled, AddImpression filters the dialog on .txt files and writes the chosen name into
    ''' U_ParamFile of that row instead of adding a row.
    ''' </summary>
    Public ParamsForCode As String
    ''' <summary>
    ''' The numeric values only pick a branch in RemoveImpression and AddImpression. enMenu maps to
    ''' ZeGridMenu and U_IsMenu "Y"; enDossier maps to ZeGridDos and "N".
    ''' </summary>
    Public Enum enTypeImpression As Integer
        enMenu = 1
        enDossier = 2
    End Enum

#Region "Fonction"

    ' 2016-0225 : Gestion MenuEvent
    Public Shared Sub Load()
        Dim oXMLDoc As New Xml.XmlDocument
        Dim oForm As SAPbouiCOM.Form
        Dim sFrmUID As String
        Try
            ' The UID uses the counter before the increment, so the first form is IXVINOR_PGen0
            ' and each later Load gets a new UID.
            sFrmUID = "IXVINOR_PGen" & IXVINOR_ParamGen.ToString
            IXVINOR_ParamGen += 1

            ' The form XML is loaded from the add-on folder, and its form UID is rewritten before
            ' LoadBatchActions. This lets the same .srf create a separate form for every call.
            oXMLDoc = IXVINOR_SBOClass.SBOTools.LoadAndCleanSRF(AppPath & "frmParamGen.srf")
            oXMLDoc.SelectSingleNode("/Application/forms/action/form/@uid").Value = sFrmUID
            SBOapp.LoadBatchActions(TransformReqForCompatibility(oXMLDoc.InnerXml, False, False, True))

            ' The form can only be fetched by the UID it was just given, after the batch action
            ' has created it.
            oForm = SBOforms.Item(sFrmUID)
            ' 320-0225 : Correctif AffectsFormMode
            oForm.Freeze(True)

            ' These eight standard menu entries are disabled on this form only, by their IDs.
            oForm.EnableMenu("1292", False)
            oForm.EnableMenu("1293", False)
            oForm.EnableMenu("1281", False)
            oForm.EnableMenu("1291", False)
            oForm.EnableMenu("1282", False)
            oForm.EnableMenu("1289", False)
            oForm.EnableMenu("1290", False)
            oForm.EnableMenu("1288", False)

            'Licence
            oForm.Items.Item("lRepScan").Visible = LicenseLib.Options.ToUpper.Contains("ASS_PJ_ACH")
            oForm.Items.Item("tRepScan").Visible = LicenseLib.Options.ToUpper.Contains("ASS_PJ_ACH")

            'Combo Zone utilisateur
            SBOTools.UI.ComboBox.LoadValidValuesByInLine(oForm.Items.Item("cZuRegr").Specific, "SELECT UPPER(""AliasID"") FROM CUFD WHERE ""TableID"" = 'RDR1' AND ""TypeID"" = 'A'", False)

            'Maca
            oForm.Items.Item("49").TextStyle = SAPbouiCOM.BoTextStyle.ts_UNDERLINE
            ' The entries get fixed keys with readable descriptions. SelectExclusive on index 0
            ' picks the first one as a default before LoadSelect puts the stored value in place.
            DirectCast(oForm.Items.Item("cRegMethod").Specific, SAPbouiCOM.ComboBox).ValidValues.Add("Projet", "Codes projet")
            DirectCast(oForm.Items.Item("cRegMethod").Specific, SAPbouiCOM.ComboBox).ValidValues.Add("Profit", "Centres de profit")
            DirectCast(oForm.Items.Item("cRegMethod").Specific, SAPbouiCOM.ComboBox).ValidValues.Add("GrpArt", "Groupe artilces")
            DirectCast(oForm.Items.Item("cRegMethod").Specific, SAPbouiCOM.ComboBox).SelectExclusive(0, SAPbouiCOM.BoSearchKey.psk_Index)
            oForm.Items.Item("cRegMethod").DisplayDesc = True

            ' Same pattern as cRegMethod: two fixed keys, with the first one preselected.
            DirectCast(oForm.Items.Item("cTimeMarge").Specific, SAPbouiCOM.ComboBox).ValidValues.Add("GrpArt", "Groupe(s) article(s) identifié(s)")
            DirectCast(oForm.Items.Item("cTimeMarge").Specific, SAPbouiCOM.ComboBox).ValidValues.Add("Docs", "Zone base temps (Doc)")
            DirectCast(oForm.Items.Item("cTimeMarge").Specific, SAPbouiCOM.ComboBox).SelectExclusive(0, SAPbouiCOM.BoSearchKey.psk_Index)
            oForm.Items.Item("cTimeMarge").DisplayDesc = True

            'Mafa
            DirectCast(oForm.Items.Item("cValConso").Specific, SAPbouiCOM.ComboBox).ValidValues.Add("-3", "Prix de base des documents")
            DirectCast(oForm.Items.Item("cValConso").Specific, SAPbouiCOM.ComboBox).ValidValues.Add("-2", "Dernier prix determiné")
            DirectCast(oForm.Items.Item("cValConso").Specific, SAPbouiCOM.ComboBox).ValidValues.Add("-1", "Dernier prix d'achat")

            Dim dicFromOPLN As Dictionary(Of String, String) = clsOPLN.PriceLists()
            For Each Key As String In dicFromOPLN.Keys
                DirectCast(oForm.Items.Item("cValConso").Specific, SAPbouiCOM.ComboBox).ValidValues.Add(Key, dicFromOPLN(Key))
            Next

            'Mao
            oForm.DataSources.UserDataSources.Item("FolderDS").ValueEx = "1"
            ' With AffectsFormMode off, switching tabs does not change the form mode, so browsing
            ' folders alone does not ask for an update.
            oForm.Items.Item("Fold1").AffectsFormMode = False
            oForm.Items.Item("Fold2").AffectsFormMode = False
            oForm.Items.Item("Fold3").AffectsFormMode = False
            oForm.Items.Item("Fold4").AffectsFormMode = False

            ' 2015-1216 : Mult-Serie
            Dim oCB As SAPbouiCOM.ComboBox = DirectCast(oForm.Items.Item("cbSerie").Specific, SAPbouiCOM.ComboBox)
            ' The version is compared here as a string. At or above 882000, the combo shows both
            ' value and description.
            If SBOcomp.Version >= "882000" Then oCB.ExpandType = SAPbouiCOM.BoExpandType.et_ValueDescription
            ' Every series name from clsNNM1.Series(17) is added with its value equal to its
            ' description.
            For Each sItem As String In clsNNM1.Series(17) '17 -> Devis
                oCB.ValidValues.Add(sItem, sItem)
            Next

            ' Unfreezing only after the pane is set means the user sees a single finished redraw.
            oForm.PaneLevel = 1
            oForm.Freeze(False)

            ' Stored settings are loaded only after every combo has its valid values, so the
            ' stored selections can be matched.
            LoadSelect(sFrmUID)

            ' OK mode is set last. The values that LoadSelect writes then do not leave the form
            ' open as modified.
            oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
        Catch ex As Exception
            LogError("frmParamGeneraux.Load", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Loads everything that UpdateParams saves: general parameters into the form's data sources,
    ''' then both print grids, then the extra-tables grid. LoadImpressions reads the CheminRpt data
    ''' source to decide whether the print grids are filled, so the data sources must be loaded
    ''' before it.
    ''' </summary>
    Public Shared Sub LoadSelect(pformUid As String)
        Try
            SBOforms.Item(pformUid).Freeze(True)

            SD_One_Tools.clsParamGeneraux.LoadDataInFormDataSource(pformUid)

            LoadImpressions(pformUid)

            LoadTablesSup(pformUid)
        Catch ex As Exception
            LogError("frmParamGeneraux.LoadSelect", ex)
        End Try

        ' The unfreeze sits outside the Try, so the form is unfrozen even when one of the loads
        ' throws and the error is only logged.
        SBOforms.Item(pformUid).Freeze(False)
    End Sub

#End Region

#Region "UIAPI"

    ''' <summary>
    ''' Handles only item-pressed events. A folder press changes the pane, and then the pressed
    ''' item's UID picks the action. Save, delete, and extra-table row actions run on the UI thread.
    ''' Adding a report or choosing a parameter file runs on its own thread.
    ''' </summary>
    Public Shared Sub itemEvent(pFormUID As String, pEvent As SAPbouiCOM.ItemEvent)
        Try
            Select Case pEvent.EventType
                Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                    If SBOforms.Item(pFormUID).Items.Item(pEvent.ItemUID).Type = SAPbouiCOM.BoFormItemTypes.it_FOLDER Then
                        SBOforms.Item(pFormUID).Freeze(True)
                        ' The value held in FolderDS becomes the pane level, so each folder's
                        ' value in the form must match the pane number it shows.
                        SBOforms.Item(pFormUID).PaneLevel = SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("FolderDS").ValueEx
                        SBOforms.Item(pFormUID).Freeze(False)
                    End If

                    'Trait
                    Select Case pEvent.ItemUID
                        Case "1"
                            ' Item "1" saves all settings, and UpdateParams then reloads the form.
                            UpdateParams(pFormUID)
                        Case "bAddMenu"
                            Dim CreateImpression As New frmParamGeneraux
                            CreateImpression.FormUID = pFormUID
                            CreateImpression.TypeImpression = enTypeImpression.enMenu

                            Dim tThread As System.Threading.Thread
                            ' Each press creates a new instance to carry FormUID and
                            ' TypeImpression to the thread. itemEvent returns at once while the
                            ' dialog is open.
                            tThread = New System.Threading.Thread(AddressOf CreateImpression.AddImpression)
                            ' STA is needed because AddImpression shows a Windows Forms
                            ' OpenFileDialog.
                            tThread.SetApartmentState(Threading.ApartmentState.STA)
                            tThread.Start()
                        Case "bParam"
                            Dim ZeGrid As SAPbouiCOM.Grid = SBOforms.Item(pFormUID).Items.Item("ZeGridMenu").Specific
                            ' Without a selected row there is no Code to attach the parameter file
                            ' to.
                            If ZeGrid.Rows.SelectedRows.Count = 0 Then
                                SBOapp.MessageBox("Selectionner un état à paramétrer.")
                                Exit Sub
                            End If

                            Dim RowID As Integer = ZeGrid.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder)
                            Dim CreateImpression As New frmParamGeneraux
                            CreateImpression.FormUID = pFormUID
                            ' GetDataTableRowIndex turns the selected grid row into its data table
                            ' row, so the right Code is read even when the grid is sorted.
                            CreateImpression.ParamsForCode = ZeGrid.DataTable.GetValue("Code", ZeGrid.GetDataTableRowIndex(RowID)).ToString
                            CreateImpression.TypeImpression = enTypeImpression.enMenu

                            Dim tThread As System.Threading.Thread
                            tThread = New System.Threading.Thread(AddressOf CreateImpression.AddImpression)
                            tThread.SetApartmentState(Threading.ApartmentState.STA)
                            tThread.Start()
                        Case "bAddDoss"
                            Dim CreateImpression As New frmParamGeneraux
                            CreateImpression.FormUID = pFormUID
                            CreateImpression.TypeImpression = enTypeImpression.enDossier

                            Dim tThread As System.Threading.Thread
                            tThread = New System.Threading.Thread(AddressOf CreateImpression.AddImpression)
                            tThread.SetApartmentState(Threading.ApartmentState.STA)
                            tThread.Start()
                        Case "bDelMenu"
                            RemoveImpression(pFormUID, enTypeImpression.enMenu)
                        Case "bDelDos"
                            RemoveImpression(pFormUID, enTypeImpression.enDossier)
                        Case "bAddTab"
                            ' Only adds an empty row to the data table. Nothing is stored until
                            ' the next save through item "1".
                            CType(SBOforms.Item(pFormUID).Items.Item("ZeTbSup").Specific, SAPbouiCOM.Grid).DataTable.Rows.Add()
                        Case "bDelTab"
                            Dim ZeGrid As SAPbouiCOM.Grid = SBOforms.Item(pFormUID).Items.Item("ZeTbSup").Specific
                            If ZeGrid.Rows.SelectedRows.Count > 0 Then
                                ' The row is removed from the data table only. SaveTablesSup
                                ' deletes and rewrites every row, so the removal is persisted on
                                ' the next save.
                                Dim RowID As Integer = ZeGrid.GetDataTableRowIndex(ZeGrid.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder))
                                ZeGrid.DataTable.Rows.Remove(RowID)
                            End If
                        Case "bInitSQL"
                            ' MessageBox returns the number of the pressed button, and 1 is the
                            ' first one, "Oui".
                            If SBOapp.MessageBox("Confirmez-vous la ré-installation des procédures et fonctions SQL ? ", , "Oui", "Non") = 1 Then
                                SQLInstall(True)
                                SBOTools.SetStatusBarMessage("SD-One : Procédures SQL ré-installées", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                            End If

                    End Select
            End Select
        Catch ex As Exception
            ' An exception can occur after a folder press froze the form, so the form is unfrozen
            ' here before the error is logged.
            SBOforms.Item(pFormUID).Freeze(False)
            LogError("frmParamGeneraux.itemEvent", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Saves the general parameters, the print grids and the extra tables in one transaction. If
    ''' either grid save reports False or any step throws, it rolls back. It commits only when all
    ''' three steps succeed.
    ''' </summary>
    Public Shared Sub UpdateParams(pFormUID As Object)
        Try
            StartTransaction()

            ' An empty or zero level is replaced by "1" before saving. This also keeps the
            ' Integer.Parse below from failing on an empty string.
            If CType(SBOforms.Item(pFormUID).Items.Item("tNbNiv").Specific, SAPbouiCOM.EditText).String = "" Or CType(SBOforms.Item(pFormUID).Items.Item("tNbNiv").Specific, SAPbouiCOM.EditText).String = "0" Then
                CType(SBOforms.Item(pFormUID).Items.Item("tNbNiv").Specific, SAPbouiCOM.EditText).String = "1"
            End If

            clsParamGeneraux.UpdateWithFormData(pFormUID)

            '2. Impressions
            If SaveImpressions(pFormUID) = False Then
                ' The InTransaction check avoids ending a transaction that is no longer open.
                If InTransaction = True Then
                    EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                End If
                Exit Sub
            End If

            If SaveTablesSup(pFormUID) = False Then
                If InTransaction = True Then
                    EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                End If
                Exit Sub
            End If

            EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")

            ' A restart is asked for when search was off and RechAv is now "Y". It is also asked
            ' for when search is on and the new level is above the running SearchLevel. For
            ' example, with SearchLevel 2, a level of 3 shows the message and 1 does not.
            If RechercheActivated = False Then
                'Pour redemarrer l'initialisation de SD-One
                If SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("RechAv").ValueEx = "Y" Then
                    SBOapp.MessageBox("Veuillez relancer SD-One pour qu'il se ré-initialise suivant ces nouvelles options.")
                End If
            ElseIf Integer.Parse(CType(SBOforms.Item(pFormUID).Items.Item("tNbNiv").Specific, SAPbouiCOM.EditText).String) > SearchLevel Then
                SBOapp.MessageBox("Veuillez relancer SD-One pour qu'il se ré-initialise suivant ces nouvelles options.")
            End If

            ' This message is shown after every successful save, whether or not the print or
            ' extra-table settings changed.
            SBOapp.MessageBox("Veuillez relancer SD-One si les paramètres d'impression ou de tables supplémentaires ont été modifiés")

            ' The reload shows what the save wrote.
            LoadSelect(pFormUID)
        Catch ex As Exception
            If InTransaction = True Then
                EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
            End If
            LogError("frmParamGeneraux.UpdateParams", ex)
        End Try
    End Sub

#End Region

#Region " Impression "


    ''' <summary>
    ''' Fills the menu grid with rows whose U_IsMenu is 'Y' and the document grid with rows whose
    ''' U_IsMenu is 'N', both ordered by U_Ordre. It then enables or disables the grids and their
    ''' buttons depending on whether a report directory (CheminRpt) is set.
    ''' </summary>
    Public Shared Sub LoadImpressions(pformUID As String)
        Dim sSQL As String

        Try
            'Liste des Menus
            sSQL = "SELECT ""Code"", ""U_RptFile"" AS ""Fichier Modèle"", ""U_MenuName"" AS ""Nom Menu"", ""U_ParamFile"" AS ""Fichier Paramètres"", ""U_Ordre"" AS ""Ordre"", ""U_Active"" AS ""Actif"", ""U_UseActiveX"" AS ""Mode param. Crystal"" FROM ""@IXVINOR_SD_IMPR"" WHERE ""U_IsMenu"" = 'Y'"
            ' With no report directory, the always-false clause returns the columns but no rows.
            ' The column settings below still find every column they name.
            If SBOforms.Item(pformUID).DataSources.UserDataSources.Item("CheminRpt").ValueEx = "" Then sSQL &= " AND 1 = 2 "
            sSQL &= " ORDER BY ""U_Ordre"""

            Dim gImp As SAPbouiCOM.Grid = SBOforms.Item(pformUID).Items.Item("ZeGridMenu").Specific

            ' The table is cleared before the query so the rows of an earlier load are not kept.
            gImp.DataTable.Clear()
            gImp.DataTable.ExecuteQuery(sSQL)
            ' Code stays in the data table, hidden, because bParam, RemoveImpression and
            ' SaveImpressions read it.
            gImp.Columns.Item("Code").Visible = False
            ' The file columns are read-only because they are only filled through AddImpression's
            ' file dialog.
            gImp.Columns.Item("Fichier Modèle").Editable = False
            gImp.Columns.Item("Fichier Paramètres").Editable = False
            gImp.Columns.Item("Actif").Type = SAPbouiCOM.BoGridColumnType.gct_CheckBox
            gImp.Columns.Item("Mode param. Crystal").Type = SAPbouiCOM.BoGridColumnType.gct_CheckBox

            ' 2015-1026 : Impression dossier
            sSQL = "SELECT ""Code"", ""U_RptFile"" AS ""Fichier Modèle"", ""U_FormType"" AS ""Type Formulaire"", ""U_MenuName"" AS ""Nom Impression"", ""U_Active"" AS ""Actif"", ""U_UseActiveX"" AS ""Mode param. Crystal"" FROM ""@IXVINOR_SD_IMPR"" WHERE ""U_IsMenu"" = 'N'"
            If SBOforms.Item(pformUID).DataSources.UserDataSources.Item("CheminRpt").ValueEx = "" Then sSQL &= " AND 1 = 2 "
            Dim gImpDos As SAPbouiCOM.Grid = SBOforms.Item(pformUID).Items.Item("ZeGridDos").Specific

            gImpDos.DataTable.Clear()
            gImpDos.DataTable.ExecuteQuery(sSQL & " ORDER BY ""U_Ordre""")
            gImpDos.Columns.Item("Code").Visible = False
            gImpDos.Columns.Item("Fichier Modèle").Editable = False
            gImpDos.Columns.Item("Actif").Type = SAPbouiCOM.BoGridColumnType.gct_CheckBox
            gImpDos.Columns.Item("Mode param. Crystal").Type = SAPbouiCOM.BoGridColumnType.gct_CheckBox
            gImpDos.AutoResizeColumns()

            ' The grids and every add, delete and parameter button follow the report directory, so
            ' prints cannot be managed while it is empty.
            If SBOforms.Item(pformUID).DataSources.UserDataSources.Item("CheminRpt").ValueEx <> "" Then
                SBOforms.Item(pformUID).Items.Item("ZeGridDos").Enabled = True
                SBOforms.Item(pformUID).Items.Item("ZeGridMenu").Enabled = True
                SBOforms.Item(pformUID).Items.Item("bAddMenu").Enabled = True
                SBOforms.Item(pformUID).Items.Item("bDelMenu").Enabled = True
                SBOforms.Item(pformUID).Items.Item("bParam").Enabled = True
                SBOforms.Item(pformUID).Items.Item("bAddDoss").Enabled = True
                SBOforms.Item(pformUID).Items.Item("bDelDos").Enabled = True
            Else
                SBOforms.Item(pformUID).Items.Item("ZeGridDos").Enabled = False
                SBOforms.Item(pformUID).Items.Item("ZeGridMenu").Enabled = False
                SBOforms.Item(pformUID).Items.Item("bAddMenu").Enabled = False
                SBOforms.Item(pformUID).Items.Item("bDelMenu").Enabled = False
                SBOforms.Item(pformUID).Items.Item("bParam").Enabled = False
                SBOforms.Item(pformUID).Items.Item("bAddDoss").Enabled = False
                SBOforms.Item(pformUID).Items.Item("bDelDos").Enabled = False
            End If
        Catch ex As Exception
            LogError("frmParamGeneraux.LoadImpressions", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when the rows were written or the standard reports were just installed. It
    ''' returns False when a row is rejected or an Add fails, and callers then roll back.
    ''' </summary>
    Public Shared Function SaveImpressions(ByVal pformUID As String) As Boolean
        Dim iIndex As Integer = 0
        Dim QR As SAPbobsCOM.Recordset

        Try
            Dim gImp As SAPbouiCOM.Grid
            QR = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            gImp = SBOforms.Item(pformUID).Items.Item("ZeGridMenu").Specific

            ' When the standard reports are installed here, the function returns True without
            ' deleting or writing any row from the grids.
            If ImportStandardRpt() = True Then
                SBOapp.MessageBox("Les paramétres standards d'impressions ont été importés")
                Return True
            Else
                ' All print rows are deleted and rewritten from both grids. UpdateParams and
                ' AddImpression run this inside a transaction, so a later failure rolls the delete back too.
                QR.DoQuery("DELETE FROM ""@IXVINOR_SD_IMPR""")

                ' 2016-0218 : Paramétrage état
                'Save Impression Menu
                For iGridIndex As Integer = 0 To gImp.DataTable.Rows.Count - 1
                    ' Rows with no model file are skipped. Because the table was just emptied,
                    ' those rows are dropped from storage.
                    If gImp.DataTable.GetValue("Fichier Modèle", iGridIndex).ToString <> "" Then
                        ' The table holds only rows written earlier in this pass. A match
                        ' therefore means an earlier menu row in the grid has the same name.
                        QR.DoQuery("SELECT * FROM ""@IXVINOR_SD_IMPR"" WHERE ""U_MenuName"" = '" & StrClean(gImp.DataTable.GetValue("Nom Menu", iGridIndex).ToString, False) & "' AND ""U_IsMenu"" = 'Y'")
                        ' A menu row is written only when its name is not empty and not already
                        ' used by another menu row.
                        If QR.EoF AndAlso gImp.DataTable.GetValue("Nom Menu", iGridIndex).ToString <> "" Then
                            With SBOcomp.UserTables.Item("IXVINOR_SD_IMPR")
                                ' Each row keeps its Code, which bParam has already read from the
                                ' grid. One counter runs over both grids for the Names: 3 menu rows
                                ' get 0 to 2 and the first document row gets 3.
                                .Code = gImp.DataTable.GetValue("Code", iGridIndex).ToString
                                .Name = iIndex
                                .UserFields.Fields.Item("U_RptFile").Value = gImp.DataTable.GetValue("Fichier Modèle", iGridIndex).ToString
                                .UserFields.Fields.Item("U_ParamFile").Value = gImp.DataTable.GetValue("Fichier Paramètres", iGridIndex).ToString
                                .UserFields.Fields.Item("U_FormType").Value = ""
                                .UserFields.Fields.Item("U_MenuName").Value = gImp.DataTable.GetValue("Nom Menu", iGridIndex).ToString
                                .UserFields.Fields.Item("U_IsMenu").Value = "Y"
                                .UserFields.Fields.Item("U_Ordre").Value = gImp.DataTable.GetValue("Ordre", iGridIndex).ToString
                                .UserFields.Fields.Item("U_Active").Value = gImp.DataTable.GetValue("Actif", iGridIndex).ToString
                                .UserFields.Fields.Item("U_UseActiveX").Value = gImp.DataTable.GetValue("Mode param. Crystal", iGridIndex).ToString
                                ' Add returns a non-zero code on failure. The error text is shown,
                                ' and returning False lets the caller roll back.
                                If .Add() <> 0 Then
                                    SBOapp.SetStatusBarMessage("frmParamGeneraux.SaveImpressions : " & SBOcomp.GetLastErrorDescription, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    Return False
                                End If

                                iIndex += 1
                            End With
                        Else
                            ' The rejected row is selected so the user can see which name is empty
                            ' or duplicated.
                            SBOapp.SetStatusBarMessage("Impossible d'enregistrer les paramètres d'impression.", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                            gImp.Rows.SelectedRows.Clear()
                            gImp.Rows.SelectedRows.Add(iGridIndex)
                            Return False
                        End If
                    End If
                Next

                ' The same Recordset and the same counter continue with the document grid.
                gImp = SBOforms.Item(pformUID).Items.Item("ZeGridDos").Specific

                'Save Impression dossier
                For iGridIndex As Integer = 0 To gImp.DataTable.Rows.Count - 1
                    If gImp.DataTable.GetValue("Fichier Modèle", iGridIndex).ToString <> "" Then
                        QR.DoQuery("SELECT * FROM ""@IXVINOR_SD_IMPR"" WHERE ""U_MenuName"" = '" & StrClean(gImp.DataTable.GetValue("Nom Impression", iGridIndex).ToString, False) & "' AND ""U_IsMenu"" = 'N'")
                        ' Document rows also need a form type, and names are checked only against
                        ' other document rows. A menu row and a document row may therefore share a
                        ' name.
                        If QR.EoF AndAlso (gImp.DataTable.GetValue("Nom Impression", iGridIndex).ToString) <> "" AndAlso (gImp.DataTable.GetValue("Type Formulaire", iGridIndex).ToString) <> "" Then
                            With SBOcomp.UserTables.Item("IXVINOR_SD_IMPR")
                                .Code = gImp.DataTable.GetValue("Code", iGridIndex).ToString
                                .Name = iIndex
                                .UserFields.Fields.Item("U_RptFile").Value = gImp.DataTable.GetValue("Fichier Modèle", iGridIndex).ToString
                                ' Document rows never have a parameter file, so the field is
                                ' written empty.
                                .UserFields.Fields.Item("U_ParamFile").Value = ""
                                .UserFields.Fields.Item("U_MenuName").Value = gImp.DataTable.GetValue("Nom Impression", iGridIndex).ToString
                                .UserFields.Fields.Item("U_FormType").Value = gImp.DataTable.GetValue("Type Formulaire", iGridIndex).ToString
                                .UserFields.Fields.Item("U_IsMenu").Value = "N"
                                .UserFields.Fields.Item("U_Active").Value = gImp.DataTable.GetValue("Actif", iGridIndex).ToString
                                .UserFields.Fields.Item("U_UseActiveX").Value = gImp.DataTable.GetValue("Mode param. Crystal", iGridIndex).ToString
                                If .Add() <> 0 Then
                                    SBOapp.SetStatusBarMessage("frmParamGeneraux.SaveImpressions : " & SBOcomp.GetLastErrorDescription, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                    Return False
                                End If

                                iIndex += 1
                            End With
                        Else
                            gImp.Rows.SelectedRows.Clear()
                            gImp.Rows.SelectedRows.Add(iGridIndex)
                            SBOapp.SetStatusBarMessage("Impossible d'enregistrer les paramètres d'impression.", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                            Return False
                        End If
                    End If
                Next

                Return True
            End If
        Catch ex As Exception
            ' After logging, the function falls through and returns False, the default of a
            ' Boolean function, so the caller rolls back.
            LogError("frmParamGeneraux.LoadImpressions", ex)
        End Try
    End Function

    ''' <summary>
    ''' Runs on the STA thread started by itemEvent. It shows a hint bubble, lets the user pick a
    ''' file, saves both grids in their own transaction, and then copies the file into the report
    ''' directory. Depending on ParamsForCode, it then either updates that row's parameter file or
    ''' adds a new print row, and reloads the grids.
    ''' </summary>
    Public Sub AddImpression()
        Dim sFullFileName As String
        Dim sFileName As String
        Dim sCheminRPT As String

        Dim QR As SAPbobsCOM.Recordset

        Try
#Region "Message info"

            ' Traitement de la fenêtre bulle 
            Dim FMBulle As New frmMessageBulle
            QR = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Dim oUTs As SAPbobsCOM.UserTable = SBOcomp.UserTables.Item("IXVINOR_SD_IMPR")

            ' The bubble starts fully transparent, with 128 as its nominal opacity.
            FMBulle.frmMessageBulle_Load(Nothing, Nothing)
            FMBulle.OpaciteNominale = 128
            FMBulle.SetOpacite(0)

            ' The bubble is placed 100 pixels above the bottom of the working area. It starts 200
            ' pixels left of the centred position that BackGround_Move is given next.
            FMBulle.Top = System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Height - FMBulle.Height - 100
            FMBulle.Left = System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Width / 2 - FMBulle.Width / 2 - 200

            FMBulle.SetInfos("Veuillez sélectionner un fichier de rapport")

            FMBulle.BackGround_Move(System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Width / 2 - FMBulle.Width / 2, System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Height - FMBulle.Height - 100, 3)

            FMBulle.GoUp()
            FMBulle.TopMost = True
            FMBulle.Show()

            ' This loop pumps window messages 91 times with a 10 ms sleep each, so the bubble gets
            ' roughly a second to appear before the modal dialog blocks.
            For i As Integer = 0 To 90
                System.Windows.Forms.Application.DoEvents()
                Threading.Thread.Sleep(10)
            Next

#End Region

            'Sélection F
            Dim wDlgFichier As New System.Windows.Forms.OpenFileDialog()

            With wDlgFichier
                .Title = "Sélection de l'Etat"

                ' The dialog opens in the last folder used, which is stored in local settings. It
                ' falls back to the application's startup folder.
                .InitialDirectory = LocalGetSetting("SD-One", "Config", "RepertoireEtat", System.Windows.Forms.Application.StartupPath)
                .AutoUpgradeEnabled = False

                'Paramètres
                If ParamsForCode IsNot Nothing AndAlso ParamsForCode <> "" Then
                    .Filter = "Fichier Texte (*.txt)|*.txt"
                Else
                    .Filter = "Rapports Crystal (*.rpt)|*.rpt"
                End If

                ' Cancelling leaves the method here, before any save or file copy.
                If .ShowDialog = Windows.Forms.DialogResult.OK Then
                    sFullFileName = .FileName
                    ' The folder part is stored for next time. For "C:\Rpt\Ventes.rpt",
                    ' LastIndexOf("\") is 6, so "C:\Rpt" is saved.
                    LocalSaveSetting("SD-One", "Config", "RepertoireEtat", sFullFileName.Substring(0, sFullFileName.LastIndexOf("\")))
                Else
                    Exit Sub
                End If
                .Dispose()
            End With

            ' The grids are saved first, so the MAX query and GetByKey below see the current rows.
            ' Nothing is added if that save fails, and its delete is rolled back.
            StartTransaction()
            ' A failed save is rolled back, and then no file is copied and no row is added.
            If SaveImpressions(Me.FormUID) Then
                EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")
                ' For "C:\Rpt\Ventes.rpt", the backslash is at index 6, so Substring(7, 17 - 7)
                ' gives "Ventes.rpt". Only this file name is stored in the table.
                sFileName = sFullFileName.Substring(sFullFileName.LastIndexOf("\") + 1, sFullFileName.Length - (sFullFileName.LastIndexOf("\") + 1))
                sCheminRPT = clsParamGeneraux.CheminRPT

                ' With no report directory, the method stops after the save, and no file is copied
                ' or recorded.
                If sCheminRPT <> "" Then
                    ' The file is copied only when that name is not already in the report
                    ' directory. An existing file with the same name is kept, and the new row
                    ' points to it.
                    If Not System.IO.File.Exists(sCheminRPT & "\" & sFileName) Then
                        System.IO.File.Copy(sFullFileName, sCheminRPT & "\" & sFileName, True)
                    End If

                    'Paramètres
                    If ParamsForCode IsNot Nothing AndAlso ParamsForCode <> "" Then
                        ' GetByKey looks up the row by the Code read from the grid in bParam. The
                        ' grids were saved just before, keeping their Codes, so the key is still
                        ' present after the delete and rewrite.
                        If oUTs.GetByKey(ParamsForCode) = True Then
                            oUTs.UserFields.Fields.Item("U_ParamFile").Value = sFileName
                            If oUTs.Update <> 0 Then
                                SBOapp.MessageBox("Impossible de paramétrer l'état. " & SBOcomp.GetLastErrorDescription)
                            Else
                                LoadImpressions(Me.FormUID)
                            End If
                        Else
                            SBOapp.MessageBox("Impossible de paramétrer l'état. Etat introuvable")
                        End If
                    Else
                        ' A new Code is one more than the highest numeric Code, and a menu row's
                        ' order is one more than the highest U_Ordre. With a maximum Code of 7 and
                        ' a maximum order of 4, the new row gets Code "8", Name "8" and order 5.
                        QR.DoQuery("SELECT MAX(CAST(""Code"" AS INTEGER)), MAX(""U_Ordre"") FROM ""@IXVINOR_SD_IMPR""")
                        If QR.EoF Then
                            oUTs.Code = "0"
                        Else
                            oUTs.Code = (QR.Fields.Item(0).Value + 1).ToString
                        End If
                        ' Name takes the new Code. SaveImpressions later overwrites Name with its
                        ' running counter.
                        oUTs.Name = oUTs.Code

                        oUTs.UserFields.Fields.Item("U_RptFile").Value = sFileName
                        oUTs.UserFields.Fields.Item("U_FormType").Value = ""
                        oUTs.UserFields.Fields.Item("U_ParamFile").Value = ""
                        ' The name is left empty for the user to fill in the grid. Until it is
                        ' filled, SaveImpressions stops on this row.
                        oUTs.UserFields.Fields.Item("U_MenuName").Value = ""
                        If TypeImpression = enTypeImpression.enDossier Then
                            oUTs.UserFields.Fields.Item("U_IsMenu").Value = "N"
                        Else
                            oUTs.UserFields.Fields.Item("U_Ordre").Value = QR.Fields.Item(1).Value + 1
                            oUTs.UserFields.Fields.Item("U_IsMenu").Value = "Y"
                        End If

                        ' This Add happens after the commit above, so it is written on its own,
                        ' outside that transaction.
                        If oUTs.Add <> 0 Then
                            SBOapp.MessageBox("Impossible de créer l'enregistrement. " & SBOcomp.GetLastErrorDescription)
                        Else
                            LoadImpressions(Me.FormUID)
                        End If
                    End If
                End If
            Else
                EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
            End If

            ' The bubble is moved past the right edge of the working area. The short message loop
            ' below gives that about 0.2 seconds before Close.
            FMBulle.BackGround_Move(System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Width + 5, System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Height - FMBulle.Height - 100, 3)

            FMBulle.GoAway()

            For i As Integer = 0 To 20
                System.Windows.Forms.Application.DoEvents()
                Threading.Thread.Sleep(10)
            Next

            FMBulle.Close()
        Catch ex As Exception
            LogError("frmParamGeneraux.AddImpressions", ex)
        End Try
        ' Only the Recordset reference is released here.
        QR = Nothing
    End Sub

    ''' <summary>
    ''' Deletes the stored row for the first selected line of the chosen grid, along with its report
    ''' file, and then reloads both grids from the table. Unsaved edits in the grids are therefore
    ''' replaced by the stored rows.
    ''' </summary>
    Private Shared Sub RemoveImpression(ByVal pFormUID As String, ByVal type As enTypeImpression)

        Try
            Dim oGrid As SAPbouiCOM.Grid

            If type = enTypeImpression.enDossier Then
                oGrid = SBOforms.Item(pFormUID).Items.Item("ZeGridDos").Specific
            Else
                oGrid = SBOforms.Item(pFormUID).Items.Item("ZeGridMenu").Specific
            End If

            ' Without a selection nothing is deleted or reloaded.
            If oGrid.Rows.SelectedRows.Count = 0 Then Exit Sub

            Dim sCheminRPT As String
            ' The grid row is turned into its data table row before reading Code, so sorting does
            ' not change which row is deleted.
            Dim RowID As Integer = oGrid.GetDataTableRowIndex(oGrid.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder))
            Dim sKey As String = oGrid.DataTable.GetValue("Code", RowID)
            Dim oTable As SAPbobsCOM.UserTable = SBOcomp.UserTables.Item("IXVINOR_SD_IMPR")
            If oTable.GetByKey(sKey) Then
                ' 2016-0222 : Suppression fichier : début
                sCheminRPT = clsParamGeneraux.CheminRPT
                ' With no report directory, neither the row nor the file is deleted.
                If sCheminRPT <> "" Then
                    Dim sFullFileName As String = sCheminRPT & "/" & oTable.UserFields.Fields.Item("U_RptFile").Value.ToString

                    ' The file is deleted only after the row was removed. A failed Remove leaves
                    ' both in place.
                    If oTable.Remove <> 0 Then
                        SBOapp.MessageBox("Impossible de supprimer l'impression sélectionnée : " & SBOcomp.GetLastErrorDescription)
                    Else
                        ' The file path is built from the report directory and the removed row's
                        ' U_RptFile. The file is deleted only if it exists.
                        If System.IO.File.Exists(sFullFileName) Then System.IO.File.Delete(sFullFileName)
                    End If
                    ' 2016-0222 : Supression fichier : fin
                End If
            End If

            LoadImpressions(pFormUID)
        Catch ex As Exception
            LogError("frmParamGeneraux.RemoveImpression", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Installs the standard reports at most once per report directory, using the marker file
    ''' 2_0_0_0.ver. It backs up the directory's current contents, unzips the standard reports, runs
    ''' the matching SQL script line by line, and deletes the scripts. It returns True only when
    ''' this installation ran, and False when the directory is not set, does not exist, or already
    ''' has the marker.
    ''' </summary>
    Public Shared Function ImportStandardRpt() As Boolean
        Try
            Dim QR As SAPbobsCOM.Recordset
            QR = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            ' 2016-1001 : AutoParam SQL
            Dim sDir As String = clsParamGeneraux.CheminRPT
            ' Every exit that skips the installation returns False, so SaveImpressions goes on to
            ' its normal save.
            If sDir <> "" Then
                If IO.Directory.Exists(sDir) Then
                    If Not IO.File.Exists(sDir & "/2_0_0_0.ver") Then
                        SBOapp.SetStatusBarMessage("Installation des rapports standards...", SAPbouiCOM.BoMessageTime.bmt_Long, False)

                        Dim sSubDirs(), sFiles(), sVerDir As String

                        sDir &= "/"
                        ' sFiles is taken now, before the backup folder exists. The directory list
                        ' is read again after the rename below.
                        sSubDirs = IO.Directory.GetDirectories(sDir)
                        sFiles = IO.Directory.GetFiles(sDir)

                        '1. Save les reports
                        sVerDir = sDir & "SaveReports_2_0_0_0/"
                        ' An earlier backup folder gets a free numbered name. For example, if "_1"
                        ' exists, i goes from 1 to 2 and the folder becomes SaveReports_2_0_0_0_2.
                        If IO.Directory.Exists(sVerDir) Then
                            'Renommage dossier si déja existant
                            Dim i As Integer = 1
                            Dim sVerDir2 As String
                            While IO.Directory.Exists(sVerDir.Replace("2_0_0_0", "2_0_0_0_" & i.ToString))
                                i += 1
                            End While
                            sVerDir2 = sVerDir.Replace("2_0_0_0", "2_0_0_0_" & i.ToString)
                            IO.Directory.Move(sVerDir, sVerDir2)
                        End If

                        ' The directories are listed again, so the renamed older backup is also
                        ' moved into the new backup folder. Only the folder named like the new one
                        ' is skipped.
                        sSubDirs = IO.Directory.GetDirectories(sDir)
                        Dim oDstInfo As IO.DirectoryInfo = IO.Directory.CreateDirectory(sVerDir)
                        For i As Integer = 0 To sSubDirs.Length - 1
                            If New IO.DirectoryInfo(sSubDirs(i)).Name <> oDstInfo.Name Then IO.Directory.Move(sSubDirs(i), sVerDir & sSubDirs(i).Substring(sSubDirs(i).LastIndexOf("/") + 1))
                        Next

                        ' sDir ends with "/", so the text after the last "/" is the entry name.
                        ' Once everything is moved, the .ver marker is created next, so a later
                        ' failure does not rerun this step.
                        For i As Integer = 0 To sFiles.Length - 1
                            IO.File.Move(sFiles(i), sVerDir & sFiles(i).Substring(sFiles(i).LastIndexOf("/") + 1))
                        Next

                        '2. Ajout du fichier .VER
                        IO.File.Create(sDir & "2_0_0_0.ver").Close()

                        '3. Décompression des rapports
                        Dim sh As New Shell32.Shell
                        Dim sZipFileName As String = "StdReports.zip"
                        ' The HANA edition of the business platform uses its own archive.
                        If SBOTools.IsB1HVersion Then sZipFileName = "StdReports_HANA.zip"

                        Try
                            ' The archive is taken from the application's startup folder and
                            ' unzipped into the report directory, with "/" turned into "\" and no
                            ' trailing "\".
                            IXVINOR_ZIP.IXVINOR_ZIP.UnZip((System.Windows.Forms.Application.StartupPath & "\" & sZipFileName).Replace("/", "\"), sDir.Replace("/", "\").TrimEnd("\"c), False)
                        Catch ex As Exception
                            ' If the first unzip throws, the engine is switched to Shell32 and the
                            ' unzip is tried once more. A second failure goes to the outer
                            ' handler.
                            IXVINOR_ZIP.IXVINOR_ZIP.MoteurZIP = IXVINOR_ZIP.IXVINOR_ZIP.en_MoteurZIP.Shell32
                            IXVINOR_ZIP.IXVINOR_ZIP.UnZip((System.Windows.Forms.Application.StartupPath & "\" & sZipFileName).Replace("/", "\"), sDir.Replace("/", "\").TrimEnd("\"c), False)
                        End Try

                        '3. SQL
                        Dim sSR As IO.StreamReader
                        ' The script is picked by edition and version: HANA first, then versions
                        ' at or above 881000, then the default. The file comes from the archive
                        ' just unzipped.
                        If SBOTools.IsB1HVersion Then
                            sSR = New IO.StreamReader(sDir & "/AutoParamHANA.sql", System.Text.Encoding.UTF8)
                        ElseIf SBOcomp.Version >= 881000 Then
                            sSR = New IO.StreamReader(sDir & "/AutoParam8_81.sql", System.Text.Encoding.UTF8)
                        Else
                            sSR = New IO.StreamReader(sDir & "/AutoParam.sql", System.Text.Encoding.UTF8)
                        End If

                        ' Each line is run as a separate query, so every statement in the script
                        ' must fit on one line.
                        While Not sSR.EndOfStream
                            QR.DoQuery(sSR.ReadLine)
                        End While

                        sSR.Close()

                        '4. Suppression des AutoParamSql
                        IO.File.Delete(sDir & "/AutoParam.sql")
                        ' All three scripts are deleted, not only the one that ran. Each file is
                        ' removed if present.
                        IO.File.Delete(sDir & "/AutoParam8_81.sql")
                        IO.File.Delete(sDir & "/AutoParamHANA.sql")

                        SBOapp.SetStatusBarMessage("Installation des rapports standards terminée", SAPbouiCOM.BoMessageTime.bmt_Medium, False)
                        ' Returning True makes SaveImpressions skip deleting and rewriting the
                        ' grids.
                        Return True
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Catch ex As Exception
            ' The function then returns False, the Boolean default, and SaveImpressions is left
            ' without a result from this call.
            LogError("frmParamGeneraux.ImportStandardRpt", ex)
        End Try
    End Function

#End Region

#Region "Tables Supplémentaires"

    ''' <summary>
    ''' The grid is filled by clsParamTab.TablesToGridSAP. Code is hidden, and Visible is shown as a
    ''' check box, so SaveTablesSup reads "Y" for a checked box.
    ''' </summary>
    Public Shared Sub LoadTablesSup(ByVal pformUID As String)

        Try
            Dim oGrid As SAPbouiCOM.Grid
            oGrid = SBOforms.Item(pformUID).Items.Item("ZeTbSup").Specific

            clsParamTab.TablesToGridSAP(oGrid)

            oGrid.Columns.Item("Code").Visible = False
            oGrid.Columns.Item("Visible").Type = SAPbouiCOM.BoGridColumnType.gct_CheckBox
        Catch ex As Exception
            LogError("frmParamGeneraux.LoadTablesSup", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs inside UpdateParams' transaction. It removes every stored extra table with
    ''' clsParamTab.DeleteAll and writes one record for each grid row that has a table name. It
    ''' returns True on success and, after logging an exception, falls through to False.
    ''' </summary>
    Public Shared Function SaveTablesSup(ByVal pformUID As String) As Boolean
        Dim iIndex As Integer = 0

        Try
            Dim oGrid As SAPbouiCOM.Grid

            oGrid = SBOforms.Item(pformUID).Items.Item("ZeTbSup").Specific

            'Delete all
            clsParamTab.DeleteAll()

            ' Rows with an empty table name are skipped, so they disappear from storage.
            For iGridIndex As Integer = 0 To oGrid.DataTable.Rows.Count - 1
                If oGrid.DataTable.GetValue("Table", iGridIndex).ToString <> "" Then
                    ' Codes are renumbered from zero and padded to eight digits over the kept rows
                    ' only. For example, the third kept row gets "00000002".
                    Call New clsParamTab(iIndex.ToString.PadLeft(8, "0"c), CStr(oGrid.DataTable.GetValue("Table", iGridIndex)), CStr(oGrid.DataTable.GetValue("Menu affiché", iGridIndex)), oGrid.DataTable.GetValue("Visible", iGridIndex) = "Y").Save()
                    iIndex += 1
                End If
            Next

            ' True lets UpdateParams go on to commit.
            Return True
        Catch ex As Exception
            LogError("frmParamGeneraux.SaveTablesSup", ex)
        End Try
    End Function

#End Region

#End Region

End Class
