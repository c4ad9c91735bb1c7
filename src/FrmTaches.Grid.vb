Partial Public Class FrmTaches

    ''' <summary>
    ''' Shows the selected grid row in the detail fields, or empty fields for a new task when no row
    ''' is selected. bNew and bDelete are enabled only while a task is selected.
    ''' </summary>
    Private Shared Sub Zegrid_selected(ByVal pFormUID As String, ByVal pEvent As SAPbouiCOM.ItemEvent)
        Try
            Dim ogrid As SAPbouiCOM.Grid = SBOforms.Item(pFormUID).Items.Item("ZeGrid").Specific

            ' A click on a grid row selects that row alone; a header click (row -1) changes nothing.
            If pEvent.ItemUID = "ZeGrid" AndAlso pEvent.Row >= 0 Then
                ogrid.Rows.SelectedRows.Clear()
                ogrid.Rows.SelectedRows.Add(pEvent.Row)
            End If

            LoadDetails(pFormUID)

            SBOforms.Item(pFormUID).Items.Item("bNew").Enabled = ogrid.Rows.SelectedRows.Count > 0
            SBOforms.Item(pFormUID).Items.Item("bDelete").Enabled = ogrid.Rows.SelectedRows.Count > 0
        Catch ex As Exception
            LogError("frmTaches.Zegrid_selected", ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Saves the detail fields into @IXVINOR_TACHE: the task is updated when its code exists,
    ''' otherwise added with Name = Code. Then the grid is reloaded and the fields are ready for the
    ''' next task under the same parent.
    ''' </summary>
    Private Shared Sub AddTaches(ByVal pFormUID As String)
        Try
            Dim oUDS As SAPbouiCOM.UserDataSources = SBOforms.Item(pFormUID).DataSources.UserDataSources
            Dim UTab As SAPbobsCOM.UserTable = SBOcomp.UserTables.Item("IXVINOR_TACHE")
            Dim bExists As Boolean = UTab.GetByKey(oUDS.Item("IdTache").ValueEx)

            If Not bExists Then
                UTab.Code = oUDS.Item("IdTache").ValueEx
                UTab.Name = oUDS.Item("IdTache").ValueEx
            End If
            UTab.UserFields.Fields.Item("U_Description").Value = oUDS.Item("LibTache").ValueEx
            UTab.UserFields.Fields.Item("U_TacheSup").Value = oUDS.Item("TacheSup").ValueEx
            UTab.UserFields.Fields.Item("U_Commentaire").Value = oUDS.Item("DescTache").ValueEx
            UTab.UserFields.Fields.Item("U_Partenaire").Value = oUDS.Item("Partenaire").ValueEx
            UTab.UserFields.Fields.Item("U_Ordre").Value = oUDS.Item("Ordre").Value
            UTab.UserFields.Fields.Item("U_Service").Value = oUDS.Item("Service").ValueEx
            UTab.UserFields.Fields.Item("U_Responsable").Value = oUDS.Item("Respons").ValueEx
            UTab.UserFields.Fields.Item("U_Contenus").Value = oUDS.Item("Contenus").ValueEx
            UTab.UserFields.Fields.Item("U_TypeAct").Value = oUDS.Item("Type").Value
            ' As in frmCreationTacheDossier, an empty subject is not written.
            If oUDS.Item("Sujet").ValueEx <> "" Then
                UTab.UserFields.Fields.Item("U_Sujet").Value = oUDS.Item("Sujet").Value
            End If

            If If(bExists, UTab.Update(), UTab.Add()) <> 0 Then
                SBOTools.SetStatusBarMessage(SBOcomp.GetLastErrorDescription, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                Exit Sub
            End If

            LoadSelect(pFormUID, "Tache Supérieure")
            CType(SBOforms.Item(pFormUID).Items.Item("ZeGrid").Specific, SAPbouiCOM.Grid).Rows.SelectedRows.Clear()
            LoadDetails(pFormUID)
            SBOforms.Item(pFormUID).Items.Item("bNew").Enabled = False
            SBOforms.Item(pFormUID).Items.Item("bDelete").Enabled = False
        Catch ex As Exception
            LogError("frmTaches.AddTaches", ex, "")
        End Try
    End Sub

End Class
