Imports IXVINOR_ClassLib
Imports IXVINOR_SBOClass
Imports SAPbouiCOM
Imports SD_One_Tools

Public Class frmDossierZU

    ''' <summary>
    ''' Shared counter that keeps form UIDs unique. Each Load uses the current value and then
    ''' adds 1, so the first form is IXVINOR_OptSRZU0, the next IXVINOR_OptSRZU1, and so on (the
    ''' router sends "IXVINOR_OptSR" forms of type IXVINOR_DossierZU here).
    ''' </summary>
    Private Shared IXVINOR_DossierZU As Integer = 0

    Public Shared Sub Load()
        Dim g_Doc As Xml.XmlDocument = New Xml.XmlDocument()
        Try
            Dim FormUID As String = "IXVINOR_OptSRZU" & IXVINOR_DossierZU.ToString
            IXVINOR_DossierZU += 1

            g_Doc = SBOTools.LoadAndCleanSRF(AppPath & "frmOptionSaisieRapide.srf")

            ' The layout comes from frmOptionSaisieRapide.srf, but the form type is replaced,
            ' so events for this screen arrive as IXVINOR_DossierZU.
            g_Doc.SelectSingleNode("/Application/forms/action/form/@FormType").Value = "IXVINOR_DossierZU"
            g_Doc.SelectSingleNode("/Application/forms/action/form/@uid").Value = FormUID
            ' The form must be created here before SBOforms.Item(FormUID) can find it.
            SBOapp.LoadBatchActions(g_Doc.InnerXml)
            SBOforms.Item(FormUID).Title = "Définition des ZU Dossier"

            SBOforms.Item(FormUID).EnableMenu("1292", False) 'Ajouter
            SBOforms.Item(FormUID).EnableMenu("1293", False) 'Supprimer
            SBOforms.Item(FormUID).EnableMenu("1281", False) 'Rechercher
            SBOforms.Item(FormUID).EnableMenu("1291", False) 'dernier
            SBOforms.Item(FormUID).EnableMenu("1282", False) 'nouveau
            SBOforms.Item(FormUID).EnableMenu("1289", False) 'Suivant
            SBOforms.Item(FormUID).EnableMenu("1290", False) 'Précédent
            SBOforms.Item(FormUID).EnableMenu("1288", False) 'Premier
            LoadSelect(FormUID)

        Catch ex As Exception
            LogError("frmDossierZU.Load", ex)
        End Try
    End Sub

    Shared Sub LoadSelect(ByVal pformUid As String)
        Try
            ' Lists the fields of @IXVINOR_DOSSIER plus those already saved in
            ' @IXVINOR_DOSSIERZU, minus the names in clsDossier.FieldNameList. Both sides are
            ' upper-cased, so that match ignores case. FieldNameList goes straight inside
            ' IN(...), so it must already be a quoted, comma-separated list. The inner join on
            ' CUFD drops saved rows whose field no longer exists with the same description.
            ' Fields never saved get order 0, 'N', 'N' and tab 'ZU'. The column aliases are
            ' the names the grid code and UpdateParams look up.
            Dim strSQL As String = "select T1.""AliasID"" as ""Nom ZU"",T1.""Descr"" as ""Description ZU"", COALESCE(T2.""U_PosX"",0) ""Ordre"", COALESCE(T2.""U_IsDisplayed"",'N') as ""Affichée dans dossier"",COALESCE(T2.""U_IsReadOnly"",'N') as ""Lecture " &
                "Seule"", COALESCE(T2.""U_DisplayType"",'ZU') as ""Onglet d'affichage"" from (select ""AliasID"",""Descr"" from CUFD where ""TableID""='@IXVINOR_DOSSIER' and left(""AliasID"",8)<>'IXVINOR_' and Upper(""AliasID"") not in(" & clsDossier.FieldNameList.ToUpper & ") union select ""U_FieldID"",""U_Description"" from " &
                """@IXVINOR_DOSSIERZU"" WHERE left(""U_FieldID"",8)<>'IXVINOR_' and Upper(""U_FieldID"") not in(" & clsDossier.FieldNameList.ToUpper & ") )v INNER join CUFD T1 on T1.""AliasID""=v.""AliasID"" and T1.""Descr""=v.""Descr""" &
                "left join ""@IXVINOR_DOSSIERZU"" T2 on T1.""AliasID""=T2.""U_FieldID"" and T1.""Descr""=T2.""U_Description"" group by T1.""AliasID"",T1.""Descr"" ,COALESCE(T2.""U_PosX"",0) , COALESCE(T2.""U_IsDispla" &
                "yed"",'N') , COALESCE(T2.""U_IsReadOnly"",'N') , COALESCE(T2.""U_DisplayType"",'ZU') "

            ' Freeze while the columns are retyped. The Catch also unfreezes, so an error does
            ' not leave the form frozen.
            SBOforms.Item(pformUid).Freeze(True)
            Dim oGrid As Grid = CType(SBOforms.Item(pformUid).Items.Item("ZeGrid").Specific, Grid)

            oGrid.DataTable.ExecuteQuery(strSQL)

            oGrid.Columns.Item("Nom ZU").Editable = False
            oGrid.Columns.Item("Description ZU").Editable = False
            oGrid.Columns.Item("Affichée dans dossier").Type = BoGridColumnType.gct_CheckBox
            oGrid.Columns.Item("Lecture Seule").Type = BoGridColumnType.gct_CheckBox
            oGrid.Columns.Item("Onglet d'affichage").Type = BoGridColumnType.gct_ComboBox

            ' These codes must match the U_DisplayType values stored in the table, including
            ' the 'ZU' default from the query.
            CType(oGrid.Columns.Item("Onglet d'affichage"), SAPbouiCOM.ComboBoxColumn).ValidValues.Add("ZU", "Onglet ""Zones utilisateur""")
            CType(oGrid.Columns.Item("Onglet d'affichage"), SAPbouiCOM.ComboBoxColumn).ValidValues.Add("GEN", "Onglet ""Généralités""")
            CType(oGrid.Columns.Item("Onglet d'affichage"), SAPbouiCOM.ComboBoxColumn).DisplayType = BoComboDisplayType.cdt_Description

            SBOforms.Item(pformUid).Freeze(False)
        Catch ex As Exception
            SBOforms.Item(pformUid).Freeze(False)
            LogError("frmDossierZU.LoadSelect", ex)
        End Try
    End Sub

    Public Shared Sub itemEvent(ByVal pFormUID As String, ByVal pEvent As SAPbouiCOM.ItemEvent)
        Try
            Select Case pEvent.EventType
                Case BoEventTypes.et_ITEM_PRESSED
                    ' Item "1" is the form's standard OK button. pEvent.BeforeAction is not
                    ' checked here.
                    If pEvent.ItemUID = "1" Then
                        UpdateParams(pFormUID)
                    End If
            End Select
        Catch ex As Exception
            SBOforms.Item(pFormUID).Freeze(False)
            LogError("frmDossierZU.itemEvent", ex)
        End Try
    End Sub
    Shared Sub UpdateParams(ByVal pFormUID As String)
        Try
            Dim oRset As SAPbobsCOM.Recordset = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)

            ' The table is emptied first, then every grid row is written back, checked or not.
            ' All in one transaction: an error part way through rolls back to the saved rows.
            SBOcomp.StartTransaction()
            oRset.DoQuery("Delete from ""@IXVINOR_DOSSIERZU""")

            Dim oGrid As Grid = CType(SBOforms.Item(pFormUID).Items.Item("ZeGrid").Specific, Grid)
            Dim iRow As Integer = 0
            Do While iRow < oGrid.DataTable.Rows.Count

                Dim ZuName As String = CStr(oGrid.DataTable.GetValue("Nom ZU", iRow))
                Dim ZuDesc As String = CStr(oGrid.DataTable.GetValue("Description ZU", iRow))
                ' CInt of an empty or non-numeric order throws, and nothing is saved.
                Dim ZuOrdre As Integer = CInt(oGrid.DataTable.GetValue("Ordre", iRow))
                Dim ZuDisplay As String = CStr(oGrid.DataTable.GetValue("Affichée dans dossier", iRow))
                Dim ZuLS As String = CStr(oGrid.DataTable.GetValue("Lecture Seule", iRow))
                Dim ZuOngl As String = CStr(oGrid.DataTable.GetValue("Onglet d'affichage", iRow))

                ' Code and Name both get max(Code)+1 from the same table. On an empty table
                ' the aggregate returns null, so the first row gets '0', the next '1', and so
                ' on. Every existing Code must cast to integer. Text values have quotes
                ' doubled, and the description goes through StrClean instead.
                oRset.DoQuery("Insert into ""@IXVINOR_DOSSIERZU"" (""Code"",""Name"",""U_FieldID"",""U_Description"", ""U_PosX"", ""U_IsDisplayed"", ""U_IsReadOnly"", ""U_DisplayType"") " &
                              " Select cast(coalesce(max(cast(""Code"" as integer)+1),'0') as varchar(8)), cast(coalesce(max(cast(""Code"" as integer)+1),'0') as varchar(8)), " &
                              " '" & Replace(ZuName, "'", "''") & "', '" & StrClean(ZuDesc,False) & "', " & ZuOrdre.ToString & ", '" & Replace(ZuDisplay, "'", "''") & "', '" & Replace(ZuLS, "'", "''") & "','" & Replace(ZuOngl, "'", "''") & "' from  ""@IXVINOR_DOSSIERZU"" ")

                iRow += 1
            Loop
            SBOcomp.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit)

            SBOapp.SetStatusBarMessage("Sauvegarde des ZU effectuées.", BoMessageTime.bmt_Short, False)

        Catch ex As Exception
            If SBOcomp.InTransaction Then SBOcomp.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
            LogError("frmDossierZU.UpdateParams", ex)
        End Try
    End Sub


End Class
