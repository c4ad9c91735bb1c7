' Shows, in an SAP Business One form, the user-defined fields of table OCLG with a visibility
' checkbox each, and saves the choices to the IXVINOR_OPTSAISIE table. Load creates the form from
' an SRF file under a unique UID, disables menus, then calls LoadSelect to fill the grid "ZeGrid".
' itemEvent sends a press of item "1" to UpdateParams, which rewrites the table from that same
' grid.
Imports SAPbouiCOM
Imports IXVINOR_Waiter
Imports IXVINOR_SBOClass
Imports SD_One_Tools

Public Class frmOptionSaisieRapide

#Region "Chargement de la form"
    ''' <summary>
    ''' Shared across every opened copy of this form and never reset, so each Load gets a distinct
    ''' UID.
    ''' </summary>
    Private Shared IXVINOR_OptionSaisieRapide As Integer = 0

    Public Shared Sub Load()
        Dim oXmlDoc As New System.Xml.XmlDocument, FormUid As String
        Try
            ' The UID is built before the increment, so the first form gets "IXVINOR_OptSR0", the
            ' next "IXVINOR_OptSR1".
            FormUid = "IXVINOR_OptSR" & IXVINOR_OptionSaisieRapide.ToString
            IXVINOR_OptionSaisieRapide += 1
            oXmlDoc = IXVINOR_SBOClass.SBOTools.LoadAndCleanSRF(AppPath & "frmOptionSaisieRapide.srf")
            ' The form's uid attribute is overwritten before the batch load, so every later
            ' SBOforms.Item(FormUid) lookup finds this instance.
            oXmlDoc.SelectSingleNode("/Application/forms/action/form/@uid").Value = FormUid
            SBOapp.LoadBatchActions(oXmlDoc.InnerXml)

            SBOforms.Item(FormUid).EnableMenu("1292", False)
            SBOforms.Item(FormUid).EnableMenu("1293", False)
            SBOforms.Item(FormUid).EnableMenu("1281", False)
            SBOforms.Item(FormUid).EnableMenu("1291", False)
            SBOforms.Item(FormUid).EnableMenu("1282", False)
            SBOforms.Item(FormUid).EnableMenu("1289", False)
            SBOforms.Item(FormUid).EnableMenu("1290", False)
            SBOforms.Item(FormUid).EnableMenu("1288", False)

            Call SBOforms.Item(FormUid)
            LoadSelect(FormUid)
        Catch ex As Exception
            LogError("frmOptionSaisieRapide.Load", ex)
        End Try
    End Sub

    Public Shared Sub LoadSelect(pformUid As String)
        Dim strSql As String, oGrid As Grid
        Try
            ' The union merges OCLG fields whose first 8 characters are not "IXVINOR_" with
            ' already saved rows, dropping duplicates. The inner join back to CUFD keeps only
            ' pairs whose alias and description still match an OCLG field, so a saved row for a
            ' removed field disappears. Fields never saved get "N" through COALESCE. The collation
            ' clause is added to the alias comparison only when IsB1HVersion is false.
            strSql = "SELECT T1.""AliasID"" AS ""Nom ZU"", T1.""Descr"" AS ""Description ZU"", COALESCE(T2.""U_IsDisplayed"", 'N') AS ""Visible"" " &
                     "FROM " &
                     "(" &
                         "SELECT ""AliasID"", ""Descr"" " &
                         "FROM CUFD " &
                         "WHERE ""TableID"" = 'OCLG' " &
                         "AND LEFT(""AliasID"", 8) <> 'IXVINOR_' " &
                         "UNION " &
                         "SELECT ""U_FieldID"", ""U_Description"" FROM ""@IXVINOR_OPTSAISIE""" &
                     ") ""v"" " &
                     "INNER JOIN CUFD T1 " &
                     "ON T1.""AliasID""= ""v"".""AliasID"" AND T1.""Descr"" = ""v"".""Descr"" " &
                     "AND ""TableID"" = 'OCLG' " &
                     "LEFT JOIN ""@IXVINOR_OPTSAISIE"" T2 ON T1.""AliasID"" = T2.""U_FieldID""" +
                     IIf(IXVINOR_SBOClass.SBOTools.IsB1HVersion, "", " COLLATE FRENCH_CS_AS") +
                     " AND T1.""Descr"" = T2.""U_Description"""
            ' Freezing during the refresh is paired with an unfreeze in both the normal path and
            ' the catch, so an error does not leave the form frozen.
            SBOforms.Item(pformUid).Freeze(True)
            oGrid = SBOforms.Item(pformUid).Items.Item("ZeGrid").Specific
            oGrid.DataTable.ExecuteQuery(strSql)

            oGrid.Columns.Item("Nom ZU").Editable = False
            oGrid.Columns.Item("Description ZU").Editable = False
            ' The checkbox column holds "Y" or "N", which is what UpdateParams compares against.
            oGrid.Columns.Item("Visible").Type = BoGridColumnType.gct_CheckBox
            oGrid.Columns.Item("Visible").TitleObject.Caption = "Visible dans l'assistant de création d'activités"

            SBOforms.Item(pformUid).Freeze(False)
        Catch ex As Exception
            SBOforms.Item(pformUid).Freeze(False)
            LogError("frmOptionSaisieRapide.LoadSelect", ex)
        End Try
    End Sub
#End Region

#Region "Gestion des événements"

    Public Shared Sub itemEvent(ByVal pFormUID As String, ByVal pEvent As SAPbouiCOM.ItemEvent)
        Try
            Select Case pEvent.EventType
                Case BoEventTypes.et_ITEM_PRESSED
                    Select Case pEvent.ItemUID
                        Case "1"
                            UpdateParams(pFormUID)
                    End Select
            End Select
        Catch ex As Exception
            SBOforms.Item(pFormUID).Freeze(False)
            LogError("frmOptionSaisieRapide.itemEvent", ex)
        End Try
    End Sub

    ''' <summary>Mettre à jour les paramétres</summary>
    Public Shared Sub UpdateParams(pFormUID As String)
        Dim oGrid As Grid
        Try
            ' Deleting everything first, then inserting one row per grid line, makes the table
            ' mirror the grid, unchecked rows included (stored with False).
            Call clsOptSaisie.DeleteAll()
            oGrid = SBOforms.Item(pFormUID).Items.Item("ZeGrid").Specific
            For i As Integer = 0 To oGrid.DataTable.Rows.Count - 1
                Call New clsOptSaisie("0", oGrid.DataTable.GetValue("Nom ZU", i), oGrid.DataTable.GetValue("Description ZU", i), oGrid.DataTable.GetValue("Visible", i) = "Y").InsertToDB()
            Next
            SBOapp.SetStatusBarMessage("Sauvegarde des options pour les ZUs activité effectuée.", SAPbouiCOM.BoMessageTime.bmt_Short, False)
        Catch ex As Exception
            LogError("frmOptionSaisieRapide.UpdateParams", ex)
        End Try
    End Sub
#End Region

End Class
