' Switches the dossier form between its new-dossier (add) and search (find) states and fills
' customer fields from the company database. setNewMode and setFindMode follow the same path: they
' ask before discarding edits, freeze the form, show or hide the code fields, call
' ClearDataSources, then reload the tracking, time and expense grids. ClearDataSources resets most
' user data sources, then calls LoadInfosClients and LoadStaticInfos. InfosAdresse builds the
' multi-line address text from the ship-to address chosen for the customer in CodeCli. Each method
' catches its exceptions and passes them to LogError rather than raising them.
Imports System.Windows.Forms
Imports SAPbobsCOM
Imports SAPbouiCOM
Imports SD_One_Tools
Imports IXVINOR_SBOClass.SBOTools.UI.ComboBox
Imports IXVINOR_SBOClass.SBOTools
Imports IXVINOR_ClassLib

Partial Public Class frmDossier

    '#################################################################################################################################
    '************************************************** Chargement Informations ***************************************************
    '#################################################################################################################################

    Public Sub LoadInfosClients(ByVal pcardCode As String)
        ' Ship-to addresses (AdresType 'S') of the card fill the cAdresDos combo, and the card's
        ' sales employee goes into Commerc.
        Try
            Dim trs As SAPbobsCOM.Recordset
            trs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            ' Single quotes are doubled so the code can sit inside the SQL literal, e.g. O'Hara
            ' becomes O''Hara.
            LoadValidValuesByXML(FormUid, "cAdresDos", "select ""Address"" from CRD1 where ""AdresType""='S' and ""CardCode""='" & Replace(pcardCode, "'", "''") & "'", False)

            ' SlpCode -1 is excluded, so a card with no sales employee returns no row and Commerc
            ' keeps its current value.
            trs.DoQuery("select ""SlpCode"" from OCRD where ""CardCode""='" & Replace(pcardCode, "'", "''") & "' and ""SlpCode""<>-1")
            If Not trs.EoF Then
                SboUserDataSources.Item("Commerc").Value = trs.Fields.Item(0).Value.ToString()
            End If
        Catch ex As Exception
            LogError("frmDossier.LoadInfosClients", ex, "")
        End Try
    End Sub
    '#################################################################################################################################
    '*********************************************************** Etat du dossier **************************************************
    '#################################################################################################################################

    Public Sub setNewMode()
        Try
            Dim lSBOUserDtSrc As UserDataSources
            lSBOUserDtSrc = SboUserDataSources

            Dim lBob As SBObob = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoBridge), SBObob)

            ' Only update mode prompts; any answer other than the first button (Oui, returned as
            ' 1) leaves before anything changes.
            If SboForm.Mode = BoFormMode.fm_UPDATE_MODE Then
                If SBOapp.MessageBox("Attention, les données modifié ne seront pas enregistrées. Continuer ?", 1, "Oui", "Non", "") <> 1 Then Exit Sub
            End If

            SboForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE

            SboFormItems.Item("Fold1").Click(BoCellClickType.ct_Regular)
            ' Every Freeze(True) needs the matching Freeze(False) below; the Catch also unfreezes
            ' so an error does not leave the form frozen.
            SboForm.Freeze(True)

            SboForm.ActiveItem = "tLibDos"

            SboFormItems.Item("bNewAct").Enabled = True
            SboFormItems.Item("bActCli").Enabled = True
            ' The manual-code checkbox is shown and enabled only when HasAuth returns "F"; for any
            ' other result it is hidden.
            If IXVINOR_SBOClass.SBOTools.HasAuth("IXVINOR_DossierMan") = "F" Then
                SboFormItems.Item("cManDoss").Enabled = True
                SboFormItems.Item("cManDoss").Visible = True
            Else
                SboFormItems.Item("cManDoss").Enabled = False
                SboFormItems.Item("cManDoss").Visible = False
            End If

            ' Clearing runs before the defaults below are written, so the start date, sub-task
            ' flag and field defaults are not wiped.
            ClearDataSources()

            SboFormItems.Item("tNewDos").Visible = True
            SboFormItems.Item("tCodeDos").Visible = False

            ' DefaultManual only ever ticks the box; when it is False the box keeps whatever state
            ' the clear left it in.
            If DefaultManual = True Then
                SboFormItems.Item("cManDoss").Specific.Checked = True
            End If

            lSBOUserDtSrc.Item("SousTache").ValueEx = "Y"

            ' The start date defaults to today as an eight-digit year-month-day string.
            lSBOUserDtSrc.Item("DebDos").ValueEx = Format(Now, "yyyyMMdd")

            LoadSuivi("")
            LoadTemps("Date début")

            LoadFrais()

            LoadCodeDossier()

            ' User-field defaults: the loop reads keys 0 to Count-1, so the dictionary must be
            ' keyed consecutively from 0. Item IDs are cut to 10 characters, e.g. field Priority
            ' gives "EDITPriority", truncated to "EDITPriori". Types D and B are formatted by
            ' SBObob into display strings and written to the edit control; N, M and A are written
            ' raw to the U_ data source; any other type gets no default.
            Dim ZuList As Dictionary(Of Integer, clsDossier.ZuDossier)

            ZuList = clsDossier.GetListOfZuDossier()

            For i = 0 To ZuList.Count - 1
                Dim fieldString As String
                fieldString = ZuList(i).Name
                If ZuList(i).Dflt <> "" Then
                    Select Case ZuList(i).TypeID
                        Case "D"
                            ' SBObob format calls return a recordset whose first field holds the
                            ' formatted string.
                            SboFormItems.Item(Left("EDIT" + fieldString, 10)).Specific.String = lBob.Format_DateToString(CDate(ZuList(i).Dflt)).Fields.Item(0).Value 'Date to SBOString
                            Continue For
                        Case "B" : SboFormItems.Item(Left("EDIT" + fieldString, 10)).Specific.String = lBob.Format_MoneyToString(CDbl(ZuList(i).Dflt), SAPbobsCOM.BoMoneyPrecisionTypes.mpt_Sum).Fields.Item(0).Value ' Montant to SBOString
                            Continue For
                        Case "N", "M", "A" : lSBOUserDtSrc.Item(Left("U_" + fieldString, 10)).Value = ZuList(i).Dflt 'Quantité et Alpha
                    End Select
                End If
            Next i


            SboForm.Freeze(False)
        Catch ex As Exception
            SboForm.Freeze(False)
            LogError("frmDossier.SetNewMode", ex, "")
        End Try

    End Sub

    '#################################################################################################################################

    Public Sub setFindMode()
        Try
            ' AndAlso binds tighter than OrElse, so this prompts in update mode with a dossier
            ' code, or in add mode once a new code has been typed.
            If SboForm.Mode = BoFormMode.fm_UPDATE_MODE AndAlso CType(SboFormItems.Item("tCodeDos").Specific, EditText).Value.ToString.Length > 0 OrElse (CType(SboFormItems.Item("tNewDos").Specific, EditText).Value.ToString.Length > 0 AndAlso SboForm.Mode = BoFormMode.fm_ADD_MODE) Then
                If SBOapp.MessageBox("Attention, les données modifié ne seront pas enregistrées. Continuer ?", 1, "Oui", "Non", "") <> 1 Then Exit Sub
            End If

            ' The existing-code field is shown for searching and the new-code field hidden, the
            ' reverse of setNewMode.
            SboFormItems.Item("tCodeDos").Visible = True
            SboFormItems.Item("tNewDos").Visible = False

            SboForm.Freeze(True)

            SboFormItems.Item("bNewAct").Enabled = False
            SboFormItems.Item("bActCli").Enabled = False
            SboFormItems.Item("cManDoss").Enabled = False
            SboFormItems.Item("cManDoss").Visible = False

            ClearDataSources()
            SboUserDataSources.Item("SousTache").ValueEx = "Y"

            LoadSuivi("")
            LoadTemps("Date début")

            LoadFrais()

            ' Unlike setNewMode, the mode changes to find only after the fields are cleared and
            ' the grids reloaded.
            SboForm.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE

            SboForm.ActiveItem = "tCodeDos"

            SboForm.Freeze(False)

        Catch ex As Exception
            SboForm.Freeze(False)
            LogError("frmDossier.SetFindMode", ex, "")
        End Try
    End Sub

    '#################################################################################################################################

    Private Sub ClearDataSources()
        Try
            SboFormItems.Item("lCreate").Specific.Caption = ""
            SboFormItems.Item("lUpdate").Specific.Caption = ""

            Dim lSBOUserDtSrc As UserDataSources
            lSBOUserDtSrc = SboUserDataSources

            Dim oSBOUserDtSrc As UserDataSource

            ' Listed sources and any whose UID starts with "Val" keep their values.
            For Each oSBOUserDtSrc In lSBOUserDtSrc
                Select Case oSBOUserDtSrc.UID
                    Case "UserCode", "Retard", "SousTaches", "DocAchat", "DocVentes", "DocStock", "TypeDoc", "DebDoc", "FinDoc",
                    "DocOpen", "DocClosed", "DetailDoc", "TmpG1", "TmpG2", "TmpG3", "TypeDoc"
                        Continue For
                End Select
                If oSBOUserDtSrc.UID.StartsWith("Val") Then Continue For
                ' Numeric types are reset to 0 and all other types to an empty string.
                Select Case oSBOUserDtSrc.DataType
                    Case SAPbouiCOM.BoDataType.dt_SHORT_NUMBER, SAPbouiCOM.BoDataType.dt_LONG_NUMBER, SAPbouiCOM.BoDataType.dt_RATE, SAPbouiCOM.BoDataType.dt_SUM,
                    SAPbouiCOM.BoDataType.dt_PRICE, SAPbouiCOM.BoDataType.dt_QUANTITY, SAPbouiCOM.BoDataType.dt_PERCENT, SAPbouiCOM.BoDataType.dt_MEASURE
                        ' A numeric value that is already zero is left as is.
                        If oSBOUserDtSrc.Value.StartsWith("0") AndAlso Val(oSBOUserDtSrc.ValueEx) = 0 Then Continue For
                        oSBOUserDtSrc.Value = 0
                    Case Else
                        ' Sources already empty are skipped so no needless write is made.
                        If oSBOUserDtSrc.ValueEx = "" Then Continue For
                        oSBOUserDtSrc.ValueEx = ""
                End Select
            Next
            ' With no customer code, the customer-dependent combo and sales employee are refreshed
            ' before static information is reloaded.
            LoadInfosClients("")
            LoadStaticInfos()
        Catch ex As Exception
            LogError("frmDossier.ClearDataSources", ex, "")
        End Try
    End Sub

    '#################################################################################################################################

    Public Sub InfosAdresse()
        Try
            Dim oRsAdresse As Recordset

            oRsAdresse = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), Recordset)

            ' Runs only once a ship-to address is selected.
            If SboUserDataSources.Item("CodeAdr").ValueEx.Length > 0 Then
                ' The customer code is quoted by doubling single quotes, while the address name
                ' goes through Objets.StrClean.
                oRsAdresse.DoQuery("select * from CRD1 where ""AdresType""='S' and ""CardCode""='" & Replace(SboUserDataSources.Item("CodeCli").ValueEx, "'", "''") & "' and ""Address""='" & Objets.StrClean(SboUserDataSources.Item("CodeAdr").ValueEx, False) & "'")
                If Not oRsAdresse.EoF Then
                    ' Lines are split with Chr(13): street, block, county, then zip and city
                    ' joined by a space, e.g. 75001 and Paris give "75001 Paris". When no row
                    ' matches, Adresse keeps its old text.
                    SboUserDataSources.Item("Adresse").ValueEx = oRsAdresse.Fields.Item("Street").Value.ToString & Chr(13) & oRsAdresse.Fields.Item("Block").Value.ToString & Chr(13) & oRsAdresse.Fields.Item("County").Value.ToString & Chr(13) & oRsAdresse.Fields.Item("ZipCode").Value.ToString & " " & oRsAdresse.Fields.Item("City").Value.ToString
                End If
            End If

        Catch ex As Exception
            LogError("frmDossier.InfoAdresse", ex, "")
        End Try
    End Sub

End Class
