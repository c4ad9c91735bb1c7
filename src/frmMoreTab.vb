' Shows the rows of one user-defined table that belong to a single dossier in an SAP Business One
' form, lets the user add and remove grid rows, and writes the grid back to the table. OpenTab
' builds the form from an SRF definition and stores the dossier and table code in the form's user
' data sources, then calls loadselect. loadselect reads those two values back, fills the grid and
' turns columns into combo boxes from field metadata. The two event handlers send a save or a
' close in update mode to UpdateTab, which rewrites the dossier's rows inside a company
' transaction and then calls loadselect again.
Option Explicit On
Option Strict Off

Imports System.Xml
Imports SD_One_Tools
Imports IXVINOR_ClassLib
Imports IXVINOR_SBOClass
Imports SAPbobsCOM
Imports SAPbouiCOM

Public Class frmMoreTab

    ''' <summary>
    ''' Counter that gives each opened form its own uid: the first call gets "IXVINOR_Tab0", the
    ''' next "IXVINOR_Tab1". It is shared and never reset here, and it only advances after the table
    ''' checks pass.
    ''' </summary>
    Private Shared IXVINOR_Tab As Integer = 0

    ''' <summary>
    ''' ParentFormMode is copied onto the new form. Any exception is logged and not rethrown, so the
    ''' caller gets no sign of failure.
    ''' </summary>
    Public Shared Sub OpenTab(ByVal TableCode As String, ByVal CodeDossier As String, ByVal ParentFormMode As BoFormMode)

        Dim xmldoc As New Xml.XmlDocument
        Dim formuid, formtype As String

        Try
            Dim MoreTab As New clsParamTab(TableCode)

            ' If either check fails, a message is shown and no form is built.
            If MoreTab.Visible = False OrElse SBOTools.UDTExists(MoreTab.Name) = False Then
                SBOapp.MessageBox("La table demandée n'existe pas.", 1, "Ok", "", "")
                Exit Sub
            End If

            formuid = "IXVINOR_Tab" + IXVINOR_Tab.ToString
            ' The uid is unique for each opening, but the form type is the same every time a given
            ' table is opened; a table named "X" always gives "IXVINOR_TabX".
            formtype = "IXVINOR_Tab" + MoreTab.Name
            IXVINOR_Tab += 1

            xmldoc = IXVINOR_SBOClass.SBOTools.LoadAndCleanSRF(AppPath + "frmMoreTab.srf")
            ' Taille du champ dossier
            For Each actionnode As XmlNode In xmldoc.SelectSingleNode("/Application/forms/action/form/datasources/userdatasources/action").ChildNodes
                ' The size of the "Dossier" data source is changed in the XML before
                ' LoadBatchActions, so the form is created with that size.
                Select Case actionnode.Attributes("uid").Value
                    Case "Dossier"
                        actionnode.Attributes("size").Value = SizeOfCodeTU
                End Select
            Next

            'Set the formuid, the formtype and the form title
            xmldoc.SelectSingleNode("/Application/forms/action/form/@uid").Value = formuid
            xmldoc.SelectSingleNode("/Application/forms/action/form/@FormType").Value = formtype
            xmldoc.SelectSingleNode("/Application/forms/action/form/@title").Value = MoreTab.DisplayName

            'màj du scren avec nouvelle MAJ
            SBOapp.LoadBatchActions(xmldoc.InnerXml)


            'Formulaire suivi
            SBOforms.Item(formuid).Items.Item("lDesc").Specific.Caption = MoreTab.DisplayName & " pour le dossier n°"
            ' The form opens in the same mode as the form that opened it.
            SBOforms.Item(formuid).Mode = ParentFormMode
            SBOTools.FormLoadSettings("SD-One", formuid, True, False, "")

            ' These two data sources are the only place where dossier and table are kept;
            ' loadselect and UpdateTab receive only the form uid and read them back, so they must
            ' be set before loadselect.
            SBOforms.Item(formuid).DataSources.UserDataSources.Item("Dossier").ValueEx = CodeDossier
            SBOforms.Item(formuid).DataSources.UserDataSources.Item("Table").ValueEx = TableCode

            loadselect(formuid)

        Catch ex As Exception
            SD_One.LogError("frmMoreTab.OpenTab", ex, "")
        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds the grid from the database. It hides the system columns and replaces the other
    ''' captions with the field descriptions from CUFD. Columns linked to a table, or that have a
    ''' list of valid values, become description combos.
    ''' </summary>
    Private Shared Sub loadselect(ByVal pformuid As String)

        Try

            ' The Freeze(False) after the Try block runs even when an exception is logged, so the
            ' form is never left frozen.
            SBOforms.Item(pformuid).Freeze(True)

            Dim sDossier As String = SBOforms.Item(pformuid).DataSources.UserDataSources.Item("Dossier").ValueEx
            Dim TableCode As String = SBOforms.Item(pformuid).DataSources.UserDataSources.Item("Table").ValueEx

            Dim sSQL As String = Nothing
            Dim oRs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
            Dim oGrid As Grid = CType(SBOforms.Item(pformuid).Items.Item("ZeGrid").Specific, SAPbouiCOM.Grid)

            ' récupération du libellé de la table
            Dim MoreTab As New clsParamTab(TableCode)
            Dim MoreTabPath As String
            ' When the table is not visible, sSQL stays Nothing and the grid is left untouched.
            If MoreTab.Visible Then
                MoreTabPath = "@" + MoreTab.Name
                ' Example: table "X" and dossier "D1" give SELECT * FROM "@X" WHERE
                ' "U_IXVINOR_Dossier" = 'D1', with the dossier first passed through
                ' Objets.StrClean.
                sSQL = "SELECT * FROM """ + MoreTabPath + """ WHERE ""U_IXVINOR_Dossier"" = '" + Objets.StrClean(sDossier, False) + "'"
            End If

            If Not sSQL Is Nothing Then

                oRs.DoQuery(sSQL)
                ' The grid's columns come from this query, so they match the table's columns.
                oGrid.DataTable.ExecuteQuery(sSQL)
                ' Single selection keeps at most one selected row, which is the row that bRemove
                ' deletes.
                oGrid.SelectionMode = SAPbouiCOM.BoMatrixSelect.ms_Single
                SBOforms.Item(pformuid).Settings.MatrixUID = "ZeGrid"
                SBOforms.Item(pformuid).Settings.Enabled = True

                'Ajustement de certaines propriétés aux colonnes
                For i As Integer = 0 To oGrid.Columns.Count - 1
                    Dim colID As String = oGrid.Columns.Item(i).UniqueID
                    Dim dbCol As SAPbouiCOM.GridColumn = oGrid.Columns.Item(i)

                    Select Case colID
                        ' The same four columns are skipped in UpdateTab, which fills them itself.
                        Case "Code", "Name", "U_IXVINOR_Dossier", "ArchiveDate"
                            ' Colonne non visible
                            dbCol.Visible = False

                        Case Else
                            ' Libellé de la colonne FR
                            oRs.DoQuery("SELECT T1.""Descr"", T2.""FldValue"", T2.""Descr"" AS ""FldDesc"", T1.""RTable"" FROM CUFD T1 LEFT JOIN UFD1 T2 ON T1.""TableID"" = T2.""TableID"" AND T1.""FieldID"" = ""T2"".""FieldID"" WHERE T1.""TableID"" = '" & MoreTabPath & "' AND T1.""AliasID"" = '" & colID.Substring(2) & "'")
                            ' With no metadata row, the column keeps its id as its caption.
                            If Not oRs.EoF Then
                                dbCol.TitleObject.Caption = oRs.Fields.Item(0).Value.ToString()
                                ' A non-empty RTable means the field points to another user table.
                                ' The combo is filled from that table's Code and Name, and oRs is
                                ' reused, so the metadata rows are discarded.
                                If oRs.Fields.Item("RTable").Value.ToString() <> "" Then
                                    dbCol.Type = SAPbouiCOM.BoGridColumnType.gct_ComboBox
                                    CType(oGrid.Columns.Item(dbCol.UniqueID), SAPbouiCOM.ComboBoxColumn).DisplayType = SAPbouiCOM.BoComboDisplayType.cdt_Description
                                    ' Remplissage combo si le champ est de type "Table définie"
                                    oRs.DoQuery("SELECT ""Code"", ""Name"" FROM ""@" + oRs.Fields.Item("RTable").Value.ToString() + """")
                                    While Not oRs.EoF
                                        CType(oGrid.Columns.Item(dbCol.UniqueID), SAPbouiCOM.ComboBoxColumn).ValidValues.Add(oRs.Fields.Item(0).Value.ToString(), oRs.Fields.Item(1).Value.ToString())
                                        oRs.MoveNext()
                                    End While
                                    ' The empty pair is added last so that a blank value can be
                                    ' chosen.
                                    CType(oGrid.Columns.Item(dbCol.UniqueID), SAPbouiCOM.ComboBoxColumn).ValidValues.Add("", "")
                                ElseIf oRs.Fields.Item("FldDesc").Value.ToString() <> "" Then
                                    ' Ajout des valeurs possibles si le champ est de type "Liste de valeurs"
                                    dbCol.Type = SAPbouiCOM.BoGridColumnType.gct_ComboBox
                                    CType(oGrid.Columns.Item(dbCol.UniqueID), SAPbouiCOM.ComboBoxColumn).DisplayType = SAPbouiCOM.BoComboDisplayType.cdt_Description
                                    ' oRs is still on the first metadata row, so this loop adds
                                    ' every UFD1 pair: field 1 (FldValue) is the stored value and
                                    ' field 2 (FldDesc) is the shown description.
                                    While Not oRs.EoF
                                        CType(oGrid.Columns.Item(dbCol.UniqueID), SAPbouiCOM.ComboBoxColumn).ValidValues.Add(oRs.Fields.Item(1).Value.ToString(), oRs.Fields.Item(2).Value.ToString())
                                        oRs.MoveNext()
                                    End While
                                End If
                            End If
                    End Select
                Next

            End If

        Catch ex As Exception
            SD_One.LogError("frmMoreTab.loadselect", ex, "")
        End Try

        SBOforms.Item(pformuid).Freeze(False)

    End Sub

    ''' <summary>
    ''' Runs before SAP processes the event; setting pBubbleEvent to False cancels SAP's own
    ''' handling.
    ''' </summary>
    Public Shared Sub beforeItemEvent(ByVal pFormUID As String, ByRef pevent As Object, ByRef pBubbleEvent As Boolean)

        Try

            Select Case pevent.EventType

                Case BoEventTypes.et_CLICK

                    ' A click on a data row replaces the selection with that row, so bRemove
                    ' always acts on the row clicked last.
                    If pevent.ItemUID = "ZeGrid" AndAlso pevent.Row >= 0 Then

                        Dim oGrid As Grid = CType(SBOforms.Item(pFormUID).Items.Item("ZeGrid").Specific, SAPbouiCOM.Grid)
                        oGrid.Rows.SelectedRows.Clear()
                        oGrid.Rows.SelectedRows.Add(pevent.Row)

                        ' Pour ne pas déclencher le tri sur la grid si clic sur le header
                        If pevent.colUID = "RowsHeader" Then
                            pBubbleEvent = False
                        End If

                    ElseIf pevent.ItemUID = "ZeGrid" AndAlso pevent.Row < 0 Then
                        ' Clicks with a negative row, such as on a column header, are cancelled as
                        ' a whole.
                        pBubbleEvent = False

                    End If

                    ' Appui UPDATE (or ADD, the mode of a card not saved yet)
                    If pevent.ItemUID = "1" AndAlso (SBOforms.Item(pFormUID).Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE OrElse SBOforms.Item(pFormUID).Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE) Then
                        pBubbleEvent = False
                        UpdateTab(pFormUID)
                    End If

                Case BoEventTypes.et_FORM_CLOSE
                    ' Détection frame quitter sans annuler
                    ' Le formulaire doit être en modification
                    If SBOforms.Item(pFormUID).Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Then

                        ' Answer 1 ("Oui") saves. If the save fails, pBubbleEvent becomes False
                        ' and the form stays open. "Non" lets it close without saving.
                        If SBOapp.MessageBox("Souhaitez vous sauvegarder les modifications?", 1, "Oui", "Non", "") = 1 Then
                            pBubbleEvent = UpdateTab(pFormUID)
                        End If

                    End If

            End Select

        Catch ex As Exception
            SD_One.LogError("frmMoreTab.beforeItemEvent", ex, "")

        End Try

    End Sub

    ''' <summary>
    ''' Runs after SAP has processed the event. It handles the add and remove buttons and saves the
    ''' form settings on close.
    ''' </summary>
    Public Shared Sub itemEvent(ByVal pFormUID As String, ByRef pevent As ItemEvent)

        Try

            Select Case pevent.EventType

                Case BoEventTypes.et_ITEM_PRESSED

                    Select Case pevent.ItemUID
                        Case "bAdd"

                            ' Adds one empty row and marks the form as changed so "1" saves it.
                            CType(SBOforms.Item(pFormUID).Items.Item("ZeGrid").Specific, SAPbouiCOM.Grid).DataTable.Rows.Add(1)
                            ' Changing the mode is what allows a save: beforeItemEvent only routes
                            ' button "1" to UpdateTab in update or add mode.
                            SBOforms.Item(pFormUID).Mode = BoFormMode.fm_UPDATE_MODE

                        Case "bRemove"

                            Dim oGrid As Grid = CType(SBOforms.Item(pFormUID).Items.Item("ZeGrid").Specific, SAPbouiCOM.Grid)
                            Dim selIdx As Integer
                            Dim oRows As SAPbouiCOM.SelectedRows

                            oRows = oGrid.Rows.SelectedRows
                            If oRows.Count > 0 Then
                                ' The selected position is in grid order, which can differ from
                                ' data table order, so it is converted before the removal. Only
                                ' the first selected row is removed.
                                selIdx = oGrid.GetDataTableRowIndex(oRows.Item(0, BoOrderType.ot_RowOrder))
                                oGrid.DataTable.Rows.Remove(selIdx)
                                SBOforms.Item(pFormUID).Mode = BoFormMode.fm_UPDATE_MODE
                            End If

                    End Select

                Case BoEventTypes.et_FORM_CLOSE
                    ' Saves the settings that OpenTab loaded with FormLoadSettings under the same
                    ' key.
                    SBOTools.FormSaveSettings("SD-One", pFormUID, True, False, "")

            End Select

        Catch ex As Exception
            SD_One.LogError("frmMoreTab.itemEvent", ex, "")
        End Try


    End Sub

    ''' <summary>
    ''' Deletes every row of the dossier, then inserts each grid row under a new Code and sets its
    ''' other columns one UPDATE at a time. Returns True after commit and reload, or False after
    ''' rollback.
    ''' </summary>
    Private Shared Function UpdateTab(ByVal pformUID As String) As Boolean

        Try

            ' The Tab keystroke moves focus off the cell being edited before the grid's data table
            ' is read.
            SBOapp.SendKeys("{TAB}")

            ' The DELETE, inserts and updates all share this transaction, so an exception rolls
            ' them back together and the old rows remain.
            SBOcomp.StartTransaction()

            Dim oRecordset As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
            Dim oGrid As Grid = SBOforms.Item(pformUID).Items.Item("ZeGrid").Specific
            Dim sDossier As String = SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Dossier").ValueEx
            Dim sTable As String = SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Table").ValueEx

            Dim MoreTabPath As String = Nothing
            Dim MoreTab As New clsParamTab(sTable)
            If MoreTab.Visible Then
                MoreTabPath = "@" + MoreTab.Name
            End If

            If Not MoreTabPath Is Nothing Then
                oRecordset.DoQuery("DELETE FROM """ + MoreTabPath + """ WHERE ""U_IXVINOR_Dossier"" = '" + Objets.StrClean(sDossier, False) + "'")

                ' The maximum is taken after the DELETE and Code is treated as an integer.
                ' Example: a maximum of 41 gives NextCode 42 and the Code "00000042".
                oRecordset.DoQuery("SELECT MAX(CAST(""Code"" AS INTEGER)) FROM """ + MoreTabPath + """")
                Dim NextCode As Integer = 0
                If Not oRecordset.EoF Then
                    NextCode = oRecordset.Fields.Item(0).Value + 1
                End If

                For r As Integer = 0 To oGrid.DataTable.Rows.Count - 1

                    ' Each row is inserted with only Code, Name (both the padded number) and
                    ' dossier; every other column is then set by an UPDATE keyed on that Code.
                    oRecordset.DoQuery("INSERT INTO """ + MoreTabPath + """ (""Code"", ""Name"", ""U_IXVINOR_Dossier"") VALUES ('" + NextCode.ToString().PadLeft(8, "0"c) + "', '" + NextCode.ToString().PadLeft(8, "0"c) + "', '" + Objets.StrClean(sDossier, False) + "')")

                    For c As Integer = 0 To oGrid.DataTable.Columns.Count - 1

                        Dim oCol As SAPbouiCOM.DataColumn = oGrid.DataTable.Columns.Item(c)
                        Select Case oCol.Name
                            Case "Code", "Name", "U_IXVINOR_Dossier", "ArchiveDate"
                            Case Else

                                Select Case oCol.Type
                                    Case SAPbouiCOM.BoFieldsType.ft_Date
                                        ' Dates not later than 1900-01-01 are skipped, so the
                                        ' column keeps whatever value the insert gave it.
                                        If oGrid.DataTable.GetValue(oCol.Name, r) > New Date(1900, 1, 1) Then
                                            oRecordset.DoQuery("UPDATE """ + MoreTabPath + """ SET """ + oCol.Name + """ = '" + Objets.Date2SQL(oGrid.DataTable.GetValue(oCol.Name, r), False, False) + "' WHERE ""Code"" = '" + NextCode.ToString().PadLeft(8, "0"c) + "'")
                                        End If

                                    ' Numeric field types go through Objets.ValClean; all other
                                    ' types go through Objets.StrClean.
                                    Case SAPbouiCOM.BoFieldsType.ft_Float, SAPbouiCOM.BoFieldsType.ft_Price, _
                                        SAPbouiCOM.BoFieldsType.ft_Percent, SAPbouiCOM.BoFieldsType.ft_Quantity, _
                                        SAPbouiCOM.BoFieldsType.ft_Measure, SAPbouiCOM.BoFieldsType.ft_Sum, _
                                        SAPbouiCOM.BoFieldsType.ft_Rate
                                        oRecordset.DoQuery("UPDATE """ + MoreTabPath + """ SET """ + oCol.Name + """ = '" + Objets.ValClean(oGrid.DataTable.GetValue(oCol.Name, r), False, True, True) + "' WHERE ""Code"" = '" + NextCode.ToString().PadLeft(8, "0"c) + "'")

                                    Case Else
                                        oRecordset.DoQuery("UPDATE """ + MoreTabPath + """ SET """ + oCol.Name + """ = '" + Objets.StrClean(oGrid.DataTable.GetValue(oCol.Name, r), False) + "' WHERE ""Code"" = '" + NextCode.ToString().PadLeft(8, "0"c) + "'")
                                End Select

                        End Select

                    Next

                    ' Three grid rows starting at 42 get the Codes 00000042, 00000043 and
                    ' 00000044.
                    NextCode += 1

                Next

            End If

            SBOcomp.EndTransaction(BoWfTransOpt.wf_Commit)

            ' OK mode after the commit means a later close does not ask about saving again.
            SBOforms.Item(pformUID).Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE

        Catch ex As Exception
            SBOcomp.EndTransaction(BoWfTransOpt.wf_RollBack)
            SD_One.LogError("frmMoreTab.UpdateTab", ex, "")
            Return False
        End Try

        ' The reload shows the stored rows under their new Codes.
        loadselect(pformUID)
        Return True

    End Function

End Class
