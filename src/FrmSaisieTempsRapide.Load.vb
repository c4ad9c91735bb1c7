Partial Public Class FrmSaisieTempsRapide

    ''' <summary>
    ''' Fills the grid with the open time entries: one row per activity linked to a case, neither
    ''' closed nor marked "SUPPRIME" by RemoveActivity, plus one column per displayed entry option.
    ''' With no such activity the grid starts with one row of defaults, as menu 1293 keeps it.
    ''' </summary>
    Private Shared Sub LoadSelect(ByVal pFormUID As String)
        Dim oGrid As SAPbouiCOM.Grid = SBOforms.Item(pFormUID).Items.Item("ZeGrid").Specific
        Dim oRecord As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim oCombo As SAPbouiCOM.ComboBoxColumn

        ' Activité, Salarie and Type are text: a new row has an empty activity, and the combo keys
        ' are strings. The employee is the one linked to the user who handles the activity.
        Dim sQuery As String = "SELECT CAST(T0.""ClgCode"" AS NVARCHAR(11)) AS ""Activité"", T0.""U_IXVINOR_Dossier"" AS ""Dossier"", T1.""U_Libelle"" AS ""Libellé dossier"", " &
            "T0.""CardCode"" AS ""Partenaire"", T2.""CardName"" AS ""Nom"", T3.""Name"" AS ""Contact"", " &
            "CAST((SELECT MIN(T4.""empID"") FROM OHEM T4 WHERE T4.""userId"" = T0.""AttendUser"") AS NVARCHAR(11)) AS ""Salarie"", " &
            "T0.""U_IXVINOR_Taux"" AS ""Taux horaire"", CAST(T0.""CntctType"" AS NVARCHAR(11)) AS ""Type"", T5.""Name"" AS ""Sujet"", " &
            "T0.""Details"" AS ""Description"", T0.""Notes"" AS ""Remarques"", T0.""Recontact"" AS ""Date début"", T0.""endDate"" AS ""Date fin"", " &
            "T0.""BeginTime"" AS ""Hr début"", T0.""ENDTime"" AS ""Hr fin"", T0.""U_IXVINOR_Effectif"" AS ""Effectif (Hr)"", T0.""U_IXVINOR_Trajet"" AS ""Trajet (Hr)"", " &
            "T0.""U_IXVINOR_Pause"" AS ""Pause (Hr)"", CAST(0 AS FLOAT) AS ""Total"", T0.""Closed"" AS ""Terminé"""
        ' Each displayed option is the activity field U_<FieldId>, titled by its description, as
        ' Validation writes it back.
        For Each oField As SD_One_Tools.clsOptSaisie In SD_One_Tools.clsOptSaisie.OptSaisies(True).Values
            sQuery &= ", T0.""U_" & oField.FieldID & """ AS """ & oField.Description & """"
        Next
        sQuery &= " FROM OCLG T0 LEFT JOIN ""@IXVINOR_DOSSIER"" T1 ON T1.""Code"" = T0.""U_IXVINOR_Dossier"" LEFT JOIN OCRD T2 ON T2.""CardCode"" = T0.""CardCode"" " &
            "LEFT JOIN OCPR T3 ON T3.""CntctCode"" = T0.""CntctCode"" LEFT JOIN OCLS T5 ON T5.""Code"" = T0.""CntctSbjct"" " &
            "WHERE T0.""Closed"" = 'N' AND COALESCE(T0.""U_IXVINOR_Dossier"", '') NOT IN ('', 'SUPPRIME') " &
            "ORDER BY T0.""Recontact"", T0.""BeginTime"", T0.""ClgCode"""
        oGrid.DataTable.ExecuteQuery(sQuery)

        oGrid.Columns.Item("Salarie").Type = SAPbouiCOM.BoGridColumnType.gct_ComboBox
        oCombo = oGrid.Columns.Item("Salarie")
        oCombo.DisplayType = SAPbouiCOM.BoComboDisplayType.cdt_Description
        oRecord.DoQuery("SELECT ""empID"", ""firstName"", ""lastName"" FROM OHEM")
        While Not oRecord.EoF
            oCombo.ValidValues.Add(oRecord.Fields.Item(0).Value.ToString, oRecord.Fields.Item(1).Value.ToString & " " & oRecord.Fields.Item(2).Value.ToString.ToUpper)
            oRecord.MoveNext()
        End While

        oGrid.Columns.Item("Type").Type = SAPbouiCOM.BoGridColumnType.gct_ComboBox
        oCombo = oGrid.Columns.Item("Type")
        oCombo.DisplayType = SAPbouiCOM.BoComboDisplayType.cdt_Description
        oRecord.DoQuery("SELECT ""Code"", ""Name"" FROM OCLT")
        While Not oRecord.EoF
            oCombo.ValidValues.Add(oRecord.Fields.Item(0).Value.ToString, oRecord.Fields.Item(1).Value.ToString)
            oRecord.MoveNext()
        End While

        ' The subject is kept by name, which Validation turns back into its code.
        oGrid.Columns.Item("Sujet").Type = SAPbouiCOM.BoGridColumnType.gct_ComboBox
        oCombo = oGrid.Columns.Item("Sujet")
        oRecord.DoQuery("SELECT DISTINCT ""Name"" FROM OCLS")
        While Not oRecord.EoF
            oCombo.ValidValues.Add(oRecord.Fields.Item(0).Value.ToString, oRecord.Fields.Item(0).Value.ToString)
            oRecord.MoveNext()
        End While

        oGrid.Columns.Item("Terminé").Type = SAPbouiCOM.BoGridColumnType.gct_CheckBox

        CType(oGrid.Columns.Item("Partenaire"), SAPbouiCOM.EditTextColumn).ChooseFromListUID = "CFLPart"
        CType(oGrid.Columns.Item("Partenaire"), SAPbouiCOM.EditTextColumn).ChooseFromListAlias = "CardCode"

        ' Filled by the code, never typed.
        oGrid.Columns.Item("Activité").Editable = False
        oGrid.Columns.Item("Libellé dossier").Editable = False
        oGrid.Columns.Item("Nom").Editable = False
        oGrid.Columns.Item("Total").Editable = False

        ' Ship-to address names offered for the activities' address.
        Dim oAdresse As SAPbouiCOM.ComboBox = SBOforms.Item(pFormUID).Items.Item("cAdresDos").Specific
        If oAdresse.ValidValues.Count = 0 Then
            oRecord.DoQuery("SELECT DISTINCT ""Address"" FROM CRD1 WHERE ""AdresType"" = 'S'")
            While Not oRecord.EoF
                oAdresse.ValidValues.Add(oRecord.Fields.Item(0).Value.ToString, oRecord.Fields.Item(0).Value.ToString)
                oRecord.MoveNext()
            End While
        End If

        If oGrid.DataTable.Rows.Count = 0 Then oGrid.DataTable.Rows.Add(1)
        If oGrid.DataTable.GetValue("Activité", 0).ToString = "" Then
            LoadDefault(pFormUID, 0)
        Else
            For i As Integer = 0 To oGrid.Rows.Count - 1
                RecalculTotal(pFormUID, i)
            Next
        End If

        oGrid.AutoResizeColumns()
    End Sub

End Class
