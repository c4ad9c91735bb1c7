' Opens an item search window over the item master table (OITM) for a field or matrix cell of
' another form, then writes the chosen item's code or name back into that field or cell. The
' shared entry points build an instance and keep it in a shared collection so that its WithEvents
' handler keeps receiving UI events. The constructor reads the caller's text and first checks for
' an exact or single match, opening the window only when there is none. LoadComboInfos fills the
' manufacturer and cascading family filters, limited by the user's department activity. Item
' events from the window then drive row selection, refresh, and one of two write-backs:
' AddToDocument for ordinary fields and matrices, or LoadArticle for an item card in find mode.
' The shared inUpdate flag is raised while this code writes into or clicks on the parent form.
Imports IXVINOR_SBOClass.SBOTools
Imports System.Xml
Imports SAPbobsCOM
Imports SD_One_Tools
Public Class frmRechercheArticle
    ''' <summary>
    ''' UID of this instance's search window. It is empty until the window is created and is reset
    ''' to "" when the window closes, which stops the event handler from matching it afterwards.
    ''' </summary>
    Dim formUID As String
    ''' <summary>
    ''' Set only when the caller is form type 150 in find mode and no exact match was found. It
    ''' makes a selection call LoadArticle instead of AddToDocument.
    ''' </summary>
    Dim FicheArticle As Boolean = False
    Dim ParentformUID As String
    ''' <summary>
    ''' Matrix row to write into. AddToDocument sets it to -1 after the first write, and every later
    ''' write then targets the matrix's last visual row.
    ''' </summary>
    Dim ParentRow As Integer
    Dim ParentItemUid As String
    Dim ParentColUid As String
    ''' <summary>
    ''' Either "Code" or "Name". It chooses which grid column ("Code Article" or "Désignation") is
    ''' copied back and which filter receives the caller's text.
    ''' </summary>
    Dim CFLType As String
    Dim IsMatrix As Boolean
    ''' <summary>
    ''' Assigned in the constructor. Every live instance receives every item event and filters them
    ''' by form UID.
    ''' </summary>
    Dim WithEvents SBO As SAPbouiCOM.Application
    ''' <summary>
    ''' Session-wide counter that is only ever incremented, so window UIDs are never reused.
    ''' </summary>
    Private Shared IXVINOR_CFL As Integer = 0
    ''' <summary>
    ''' Holds every instance ever built, keeping each one and its event handler alive. Nothing in
    ''' this class removes entries.
    ''' </summary>
    Private Shared colForms As New Collection
    ''' <summary>
    ''' True while this class writes into or clicks on the parent form. Every path below that raises
    ''' it also lowers it, including the error paths.
    ''' </summary>
    Public Shared inUpdate As Boolean = False
    Public Shared timeToDo As Integer = 0
    ''' <summary>
    ''' RechercheArticle classique par code article
    ''' </summary>
    ''' <param name="pFormUID">FormUID</param>
    ''' <remarks></remarks>
    Public Shared Sub RechercheArticle(ByVal pFormUID As String)
        ' Reads the search text from item "5" of the caller as a plain edit field. The column
        ' argument 0 and row -1 are not used for a non-matrix field. No BubbleEvent is passed, so
        ' the caller gets no result flag.
        colForms.Add(New frmRechercheArticle(pFormUID, "5", 0, -1, False, "Code"))
    End Sub
    ''' <summary>
    ''' Lancement de la recherche par code article automatique
    ''' </summary>
    ''' <param name="pFormUID">FormUID</param>
    ''' <param name="pItemUid">ItemUID</param>
    ''' <param name="pColUid">ColUID</param>
    ''' <param name="pRowNum">RowNum</param>
    ''' <param name="pIsMatrix">Booleen si oui ou non c'est une matrix</param>
    ''' <param name="pBubbleEvent">BubbleEvent</param>
    ''' <remarks></remarks>
    Public Shared Sub RechercheCode(ByVal pFormUID As String, ByVal pItemUid As String, ByVal pColUid As String, ByVal pRowNum As Integer, ByVal pIsMatrix As Boolean, ByRef pBubbleEvent As Boolean)
        ' pBubbleEvent comes back True when a single match makes the window unnecessary or the
        ' window closes itself, and False when the window stays open for the user. The caller can
        ' use it to let the original event continue or to stop it.
        colForms.Add(New frmRechercheArticle(pFormUID, pItemUid, pColUid, pRowNum, pIsMatrix, "Code", pBubbleEvent))
    End Sub
    ''' <summary>
    ''' Lancement de la recherche par nom article automatique
    ''' </summary>
    ''' <param name="pFormUID">FormUID</param>
    ''' <param name="pItemUid">ItemUID</param>
    ''' <param name="pColUid">ColUID</param>
    ''' <param name="pRowNum">RowNum</param>
    ''' <param name="pIsMatrix">Booleen si oui ou non c'est une matrix</param>
    ''' <param name="pBubbleEvent">BubbleEvent</param>
    ''' <remarks></remarks>
    Public Shared Sub RechercheName(ByVal pFormUID As String, ByVal pItemUid As String, ByVal pColUid As String, ByVal pRowNum As Integer, ByVal pIsMatrix As Boolean, ByRef pBubbleEvent As Boolean)
        ' Same flow as RechercheCode, but the caller's text is matched against ItemName, and a
        ' selection writes back the "Désignation" column.
        colForms.Add(New frmRechercheArticle(pFormUID, pItemUid, pColUid, pRowNum, pIsMatrix, "Name", pBubbleEvent))
    End Sub
    ''' <summary>
    ''' Doubles each single quote so the value stays inside a quoted SQL literal. For example,
    ''' O'Neil becomes O''Neil. Nothing is treated as an empty string.
    ''' </summary>
    Private Shared Function SqlEscape(ByVal value As String) As String
        Return If(value, String.Empty).Replace("'", "''")
    End Function
    ''' <summary>
    ''' pBubbleEvent is optional so RechercheArticle can call without one. In that case the
    ''' assignments below only reach a local default.
    ''' </summary>
    Private Sub New(ByVal pformUID As String, ByVal pItemUid As String, ByVal pColUid As String, ByVal rowNum As Integer, ByVal pIsMatrix As Boolean, ByVal pType As String, Optional ByRef pBubbleEvent As Boolean = False)
        Dim oForm As SAPbouiCOM.Form
        Dim oXmlDoc As New XmlDocument
        Dim oGrid As SAPbouiCOM.Grid
        Dim sCode As String, sName As String

        Dim RSArt As SAPbobsCOM.Recordset
        ' Any exception ends construction with a status bar message. The entry point still adds
        ' the half-built instance to the shared collection.
        Try
            ' Hooking the application here is what makes SBO_ItemEvent fire for this instance.
            SBO = SBOapp
            ParentRow = rowNum
            IsMatrix = pIsMatrix
            ParentItemUid = pItemUid
            ParentformUID = pformUID
            CFLType = pType
            ParentColUid = pColUid
            ' Code searches put the caller's text into sCode, the code filter; Name searches put
            ' it into sName, which holds the name. The other variable stays "", so only one filter
            ' is active.
            If pType = "Code" Then
                sName = ""
                If IsMatrix Then
                    ' In a matrix, the text comes from the cell at the caller's column and row.
                    ' Otherwise it comes from the item itself as an EditText.
                    sCode = CType(CType(CType(SBOforms.Item(pformUID).Items.Item(pItemUid).Specific, SAPbouiCOM.Matrix).Columns.Item(ParentColUid).Cells.Item(rowNum).Specific, SAPbouiCOM.EditText).Value, String)
                Else
                    sCode = CType(CType(SBOforms.Item(pformUID).Items.Item(pItemUid).Specific, SAPbouiCOM.EditText).Value, String)
                End If
            Else
                sCode = ""
                If IsMatrix Then
                    sName = CType(CType(CType(SBOforms.Item(pformUID).Items.Item(pItemUid).Specific, SAPbouiCOM.Matrix).Columns.Item(ParentColUid).Cells.Item(rowNum).Specific, SAPbouiCOM.EditText).Value, String)
                Else
                    sName = CType(CType(SBOforms.Item(pformUID).Items.Item(pItemUid).Specific, SAPbouiCOM.EditText).Value, String)
                End If
            End If
            ' Becomes True only when the exact query returns a row. It is used below to skip the
            ' find-mode check on the item card.
            Dim trouveExact As Boolean = False
            RSArt = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            If sCode <> "" Then
                ' Stars are removed for the exact test. For example, "AB*12" is tried as ItemCode
                ' = 'AB12'.
                RSArt.DoQuery("SELECT 1 FROM OITM WHERE ""ItemCode"" = '" & SqlEscape(sCode.Replace("*", "")) & "'")
                If RSArt.EoF Then
                    ' If nothing matches exactly, stars become SQL wildcards and a trailing % is
                    ' added. "AB*12" becomes LIKE 'AB%12%'. Only the row count of this query is
                    ' used afterwards.
                    RSArt.DoQuery("SELECT 1 FROM OITM WHERE ""ItemCode"" LIKE '" & SqlEscape(sCode.Replace("*", "%")) & "%'")
                Else
                    trouveExact = True
                End If
            Else
                ' Same two-step test on ItemName. An exact name shared by two items gives
                ' RecordCount 2, so the window still opens.
                RSArt.DoQuery("SELECT 1 FROM OITM WHERE ""ItemName"" = '" & SqlEscape(sName.Replace("*", "")) & "'")
                If RSArt.EoF Then
                    RSArt.DoQuery("SELECT 1 FROM OITM WHERE ""ItemName"" LIKE '" & SqlEscape(sName.Replace("*", "%")) & "%'")
                Else
                    trouveExact = True
                End If
            End If
            ' Checked only when there is no exact match. An exact match on the item card leaves
            ' FicheArticle False, so the find button is not clicked below.
            If Not trouveExact AndAlso SBOforms.Item(ParentformUID).TypeEx = "150" Then  'cas de la fiche article on verifie qu'on est en mode recherche
                If SBOforms.Item(ParentformUID).Mode <> SAPbouiCOM.BoFormMode.fm_FIND_MODE Then
                    SBOapp.MessageBox("Impossible d'effectuer une recherche. Vous n'étes pas en mode recherche")
                    ' Leaves without opening a window, and pBubbleEvent keeps whatever value the
                    ' caller passed in.
                    Exit Sub
                Else    'on est en mode recherche donc on passe "FicheArticle à true
                    FicheArticle = True
                End If
            End If
            'Sinon, c'est probablement une ligne de document d'achat
            If Not RSArt.EoF AndAlso RSArt.RecordCount = 1 Then
                If FicheArticle Then
                    ' On the item card, button "1" is clicked to run the find, with inUpdate
                    ' raised around the click.
                    inUpdate = True
                    SBOforms.Item(ParentformUID).Items.Item("1").Click()
                    inUpdate = False
                End If
                pBubbleEvent = True
            Else
                pBubbleEvent = False
                ' The shared counter gives every window its own UID. For example, the third window
                ' opened in the session is "IXVINOR_ArtList3".
                IXVINOR_CFL = IXVINOR_CFL + 1
                ' The shared counter gives every window its own UID, e.g. the third window opened
                ' in the session is "IXVINOR_ArtList3".
                Me.formUID = "IXVINOR_ArtList" & IXVINOR_CFL.ToString
                ' The form definition file is loaded and its uid attribute rewritten before the
                ' batch load, so several search windows can exist at once.
                oXmlDoc = IXVINOR_SBOClass.SBOTools.LoadAndCleanSRF(AppPath & "RechercheArticle.srf")
                oXmlDoc.SelectSingleNode("/Application/forms/action/form/@uid").Value = Me.formUID
                'Chargement de la forme 
                SBO.LoadBatchActions(oXmlDoc.InnerXml)

                'load of the form and intialization of the forms objects 
                oForm = SBOforms.Item(Me.formUID)
                oGrid = oForm.Items.Item("ZeGrid").Specific
                If Not IsMatrix Then
                    ' For a single field, the grid uses automatic single selection. For a matrix,
                    ' the default mode is kept so gSelection_ItemPressed can add several rows.
                    oGrid.SelectionMode = SAPbouiCOM.BoMatrixSelect.ms_Auto
                End If
                ' Combos are filled before the data sources are set and the grid is loaded, so the
                ' family filters hold valid values when loadSelect runs.
                LoadComboInfos(Me.formUID)

                'Recherche des articles 
                oForm.DataSources.UserDataSources.Item("ItemCode").ValueEx = sCode
                oForm.DataSources.UserDataSources.Item("ItemName").ValueEx = sName
                ' Stays disabled until gSelection_ItemPressed sees at least one selected row.
                SBOforms.Item(formUID).Items.Item("bSelect").Enabled = False
                ' If the grid ends with exactly one row whose first cell is non-empty, the window
                ' closes at once with pBubbleEvent True and nothing is written back. Otherwise the
                ' window is shown with its saved settings.
                If loadSelect("Code Article") AndAlso oGrid.DataTable.Rows.Count = 1 AndAlso oGrid.DataTable.GetValue(0, 0).ToString.Length > 0 Then
                    pBubbleEvent = True
                    SBOforms.Item(formUID).Close()
                Else
                    FormLoadSettings("SD-One", formUID, True, False, "")
                End If

            End If
        Catch ex As Exception
            ' The message includes the stack trace, and the long display time keeps it visible.
            SetStatusBarMessage("SD-One : New (frmRechercheArticle): " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Long, True)
        End Try

    End Sub
    ''' <summary>
    ''' Rebuilds the manufacturer combo and the family level 1 to 4 combos. Each lower level is
    ''' filtered by the levels above it and by the user's department activity. It runs when the
    ''' window opens and again on every combo select.
    ''' </summary>
    Private Sub LoadComboInfos(ByVal pformUID As String)
        Dim oCombo As SAPbouiCOM.ComboBox
        Dim growsinfos As SAPbobsCOM.Recordset
        Dim sValue, oSQL As String
        Dim oActivite As String = "ALL"
        Try
            growsinfos = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            oSQL = "SELECT T0.""ItmsGrpCod"", T0.""ItmsGrpNam"" FROM OITB T0 INNER JOIN ""@IXVINOR_ACTIVITE"" T1 ON T0.""U_IXVINOR_Activite"" = T1.""Code"" WHERE T1.""Name"" = (SELECT OUDP.""Name"" FROM OUSR INNER JOIN OUDP ON ""Department"" = ""Code"" WHERE ""USER_CODE"" = '" & SqlEscape(SBOcomp.UserName) & "') OR (SELECT ""U_IXVINOR_AllDossier"" FROM OUSR WHERE ""USER_CODE"" = '" & SqlEscape(SBOcomp.UserName) & "' ) = 'Y'"

            ' No row, or U_IXVINOR_AllDossier = 'Y', leaves oActivite as "ALL". "ALL" switches off
            ' the activity filter in every family query below.
            growsinfos.DoQuery("SELECT OUDP.""Name"", OUSR.""U_IXVINOR_AllDossier"" FROM OUSR INNER JOIN OUDP ON ""Department"" = ""Code"" WHERE ""USER_CODE"" = '" & SqlEscape(SBOcomp.UserName) & "'")
            If Not growsinfos.EoF Then
                If Not growsinfos.Fields.Item(1).Value.ToString = "Y" Then
                    oActivite = growsinfos.Fields.Item(0).Value.ToString
                End If
            End If
            ' With oActivite "X", the filter reads (T1.Name = 'X' OR 'X' = 'ALL'). A department
            ' literally named ALL therefore also lists every family.
            oSQL = "SELECT T0.""ItmsGrpCod"", T0.""ItmsGrpNam"" FROM OITB T0 INNER JOIN ""@IXVINOR_ACTIVITE"" T1 ON T0.""U_IXVINOR_Activite"" = T1.""Code"" WHERE (T1.""Name"" = '" & SqlEscape(oActivite) & "' OR '" & SqlEscape(oActivite) & "' = 'ALL') "
            'Pour v 1.09 - affichage ou non des niveaux de famille suivant parametrage
            Dim nbNiveau As Integer = clsParamGeneraux.NbNiveau
            If nbNiveau < 2 Then
                SBOforms.Item(pformUID).Items.Item("cFam2").Visible = False
                SBOforms.Item(pformUID).Items.Item("13").Visible = False
            End If
            If nbNiveau < 3 Then
                SBOforms.Item(pformUID).Items.Item("cFam3").Visible = False
                SBOforms.Item(pformUID).Items.Item("14").Visible = False
            End If
            If nbNiveau < 4 Then
                SBOforms.Item(pformUID).Items.Item("cFam4").Visible = False
                SBOforms.Item(pformUID).Items.Item("15").Visible = False
            End If

            'DataBound de controle question de verifier la liste des fabricants
            sValue = SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Fabricant").ValueEx
            growsinfos.DoQuery("SELECT OMRC.""FirmCode"", OMRC.""FirmName"" FROM OMRC")
            oCombo = SBOforms.Item(pformUID).Items.Item("cFabricant").Specific
            If oCombo.ValidValues.Count > 0 Then
                ' Entries are removed from the last index down, so the remaining indices stay
                ' valid during the loop.
                For iValue As Integer = oCombo.ValidValues.Count - 1 To 0 Step -1
                    oCombo.ValidValues.Remove(iValue, SAPbouiCOM.BoSearchKey.psk_Index)
                Next
            End If
            ' The empty key is the "no filter" choice, matching an empty data source value.
            oCombo.ValidValues.Add(String.Empty, "Pas de filtre")
            While Not growsinfos.EoF
                oCombo.ValidValues.Add(CStr(growsinfos.Fields.Item(0).Value), CStr(growsinfos.Fields.Item(1).Value))
                If growsinfos.Fields.Item(0).Value.ToString = sValue Then
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Fabricant").ValueEx = sValue
                End If
                growsinfos.MoveNext()
            End While
            'DataBound de controle question de verifier la liste des familles
            sValue = SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Fam1").ValueEx
            growsinfos.DoQuery(oSQL)
            oCombo = SBOforms.Item(pformUID).Items.Item("cFam1").Specific
            If oCombo.ValidValues.Count > 0 Then
                For iValue As Integer = oCombo.ValidValues.Count - 1 To 0 Step -1
                    oCombo.ValidValues.Remove(iValue, SAPbouiCOM.BoSearchKey.psk_Index)
                Next
            End If
            oCombo.ValidValues.Add(String.Empty, "Pas de filtre")
            While Not growsinfos.EoF
                oCombo.ValidValues.Add(CStr(growsinfos.Fields.Item(0).Value), CStr(growsinfos.Fields.Item(1).Value))
                If growsinfos.Fields.Item(0).Value.ToString = sValue Then
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Fam1").ValueEx = sValue
                End If
                growsinfos.MoveNext()
            End While
            If SBOforms.Item(pformUID).Items.Item("cFam2").Visible Then
                ' Level 2 families come from the user table, joined to OITB only to apply the
                ' activity filter and the level 1 choice.
                oSQL = "SELECT T1.""Code"", T1.""U_Famille2"" FROM ""@IXVINOR_FAMILLE2"" T1 INNER JOIN OITB T0 ON T1.""U_Famille1"" = T0.""ItmsGrpCod"" WHERE (T0.""U_IXVINOR_Activite"" = '" & SqlEscape(oActivite) & "' OR '" & SqlEscape(oActivite) & "' = 'ALL') "

                If SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Fam1").ValueEx.Length > 0 Then
                    oSQL &= " AND T0.""ItmsGrpCod"" = '" & SqlEscape(SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Fam1").ValueEx) & "' "
                End If
                ' GROUP BY removes the duplicate rows that the join can produce.
                growsinfos.DoQuery(oSQL & " GROUP BY T1.""Code"", T1.""U_Famille2"" ")
                sValue = SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Fam2").ValueEx
                ' Fam2 is cleared and restored below only if its old code is still in the new
                ' list. Changing family 1 therefore drops a level 2 choice that no longer belongs
                ' to it.
                SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Fam2").ValueEx = String.Empty
                oCombo = SBOforms.Item(pformUID).Items.Item("cFam2").Specific
                If oCombo.ValidValues.Count > 0 Then
                    For iValue As Integer = oCombo.ValidValues.Count - 1 To 0 Step -1
                        oCombo.ValidValues.Remove(iValue, SAPbouiCOM.BoSearchKey.psk_Index)
                    Next
                End If
                ' With zero or one row, the combo stays completely empty, without even the "Pas de
                ' filtre" entry, and Fam2 stays "". For example, a family 1 with a single level 2
                ' child leaves level 2 unfiltered.
                If growsinfos.RecordCount > 1 Then
                    oCombo.ValidValues.Add(String.Empty, "Pas de filtre")
                    While Not growsinfos.EoF
                        oCombo.ValidValues.Add(CStr(growsinfos.Fields.Item(0).Value), CStr(growsinfos.Fields.Item(1).Value))
                        If growsinfos.Fields.Item(0).Value = sValue Then
                            SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Fam2").ValueEx = sValue
                        End If
                        growsinfos.MoveNext()
                    End While
                End If
            End If
            If SBOforms.Item(pformUID).Items.Item("cFam3").Visible Then
                oSQL = "SELECT T2.""Code"", T2.""U_Famille3"" FROM ""@IXVINOR_FAMILLE3"" T2 INNER JOIN ""@IXVINOR_FAMILLE2"" T1 ON T1.""Code"" = T2.""U_Famille2"" INNER JOIN OITB T0 ON T1.""U_Famille1"" = T0.""ItmsGrpCod"" WHERE (T0.""U_IXVINOR_Activite"" = '" & SqlEscape(oActivite) & "' OR '" & SqlEscape(oActivite) & "' = 'ALL') "

                ' The level 3 query uses Fam1 and Fam2 as they stand after the level 2 refresh. A
                ' dropped level 2 choice therefore no longer narrows level 3.
                If SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Fam1").ValueEx.Length > 0 Then
                    oSQL &= " AND  T0.""ItmsGrpCod"" = '" & SqlEscape(SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Fam1").ValueEx) & "' "
                End If
                If SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Fam2").ValueEx.Length > 0 Then
                    oSQL &= " AND T1.""Code"" = '" & SqlEscape(SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Fam2").ValueEx) & "' "
                End If
                sValue = SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Fam3").ValueEx
                ' Fam3 is cleared before its query runs, unlike Fam2. The effect is the same
                ' because the query does not read Fam3.
                SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Fam3").ValueEx = String.Empty
                growsinfos.DoQuery(oSQL & " GROUP BY T2.""Code"", T2.""U_Famille3"" ")
                oCombo = SBOforms.Item(pformUID).Items.Item("cFam3").Specific
                If oCombo.ValidValues.Count > 0 Then
                    For iValue As Integer = oCombo.ValidValues.Count - 1 To 0 Step -1
                        oCombo.ValidValues.Remove(iValue, SAPbouiCOM.BoSearchKey.psk_Index)
                    Next
                End If
                ' Same rule as level 2: with fewer than two level 3 families, the combo is left
                ' empty.
                If growsinfos.RecordCount > 1 Then
                    oCombo.ValidValues.Add(String.Empty, "Pas de filtre")
                    While Not growsinfos.EoF
                        oCombo.ValidValues.Add(CStr(growsinfos.Fields.Item(0).Value), CStr(growsinfos.Fields.Item(1).Value))
                        If growsinfos.Fields.Item(0).Value = sValue Then
                            SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Fam3").ValueEx = sValue
                        End If
                        growsinfos.MoveNext()
                    End While
                End If
            End If
            If SBOforms.Item(pformUID).Items.Item("cFam4").Visible Then
                ' The level 4 query chains through levels 3 and 2 back to OITB, so all three upper
                ' choices and the activity filter can apply.
                oSQL = "SELECT T3.""Code"", T3.""U_Famille4"" FROM ""@IXVINOR_FAMILLE4"" T3 INNER JOIN ""@IXVINOR_FAMILLE3"" T2 ON T2.""Code"" = T3.""U_Famille3"" INNER JOIN ""@IXVINOR_FAMILLE2"" T1 ON T1.""Code"" = T2.""U_Famille2"" INNER JOIN OITB T0 ON T1.""U_Famille1"" = T0.""ItmsGrpCod"" WHERE (T0.""U_IXVINOR_Activite"" = '" & SqlEscape(oActivite) & "' OR '" & SqlEscape(oActivite) & "' = 'ALL') "

                If SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Fam1").ValueEx.Length > 0 Then
                    oSQL &= " AND T0.""ItmsGrpCod"" = '" & SqlEscape(SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Fam1").ValueEx) & "' "
                End If
                If SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Fam2").ValueEx.Length > 0 Then
                    oSQL &= " AND T1.""Code"" = '" & SqlEscape(SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Fam2").ValueEx) & "' "
                End If
                If SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Fam3").ValueEx.Length > 0 Then
                    oSQL &= " AND T2.""Code"" = '" & SqlEscape(SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Fam3").ValueEx) & "' "
                End If
                sValue = SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Fam4").ValueEx
                SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Fam4").ValueEx = String.Empty
                growsinfos.DoQuery(oSQL & " GROUP BY T3.""Code"", T3.""U_Famille4"" ")
                oCombo = SBOforms.Item(pformUID).Items.Item("cFam4").Specific
                If oCombo.ValidValues.Count > 0 Then
                    For iValue As Integer = oCombo.ValidValues.Count - 1 To 0 Step -1
                        oCombo.ValidValues.Remove(iValue, SAPbouiCOM.BoSearchKey.psk_Index)
                    Next
                End If
                ' Same rule as the levels above: with fewer than two level 4 families, the combo
                ' is left empty and Fam4 stays "".
                If growsinfos.RecordCount > 1 Then
                    oCombo.ValidValues.Add(String.Empty, "Pas de filtre")
                    While Not growsinfos.EoF
                        oCombo.ValidValues.Add(CStr(growsinfos.Fields.Item(0).Value), CStr(growsinfos.Fields.Item(1).Value))
                        If growsinfos.Fields.Item(0).Value = sValue Then
                            SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Fam4").ValueEx = sValue
                        End If
                        growsinfos.MoveNext()
                    End While
                End If
            End If

        Catch ex As Exception
            ' Errors are logged, and any combos already rebuilt keep their new contents.
            LogError("frmRechercheArticle.LoadComboInfos", ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Only after-action events are handled. Each instance reacts to its parent's close and to
    ''' events on its own window, and ignores everything else.
    ''' </summary>
    Private Sub SBO_ItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean) Handles SBO.ItemEvent
        Try
            If Not pEvent.BeforeAction Then
                ' When the parent form closes, the search window is closed too. Any error from
                ' that close is swallowed.
                If ParentformUID = pFormUID AndAlso formUID <> "" AndAlso pEvent.EventType = SAPbouiCOM.BoEventTypes.et_FORM_CLOSE Then
                    Try
                        SBOforms.Item(formUID).Close()
                    Catch ex As Exception

                    End Try
                End If
                If formUID = pFormUID Then
                    If pEvent.EventType = SAPbouiCOM.BoEventTypes.et_FORM_CLOSE Then
                        ' Clearing formUID makes this instance ignore all later events, including
                        ' a later close of its parent.
                        formUID = ""
                    End If
                    'Click sur l'entette de la grid
                    If pEvent.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED AndAlso pEvent.ItemUID = "ZeGrid" Then
                        gSelection_ItemPressed(pEvent)
                    End If
                    'ajout sur validation de selection
                    If pEvent.EventType = SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK AndAlso pEvent.ItemUID = "ZeGrid" And pEvent.Row <> -1 Then
                        If Not FicheArticle Then
                            AddToDocument(pEvent.Row)
                        Else
                            LoadArticle(pEvent.Row)
                        End If
                    End If
                    If pEvent.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED AndAlso pEvent.ItemUID = "bActualise" Then
                        loadSelect("Code Article")
                    End If
                    ' Any combo select on the window refreshes the cascading family lists and
                    ' reloads the grid. The form is frozen during the refresh so it redraws once.
                    If pEvent.EventType = SAPbouiCOM.BoEventTypes.et_COMBO_SELECT Then
                        SBOforms.Item(formUID).Freeze(True)
                        LoadComboInfos(pFormUID)
                        loadSelect("Code Article")
                        SBOforms.Item(formUID).Freeze(False)
                    End If
                    'ajout sur le bouton de validation
                    If pEvent.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED AndAlso pEvent.ItemUID = "bSelect" Then
                        ' The current event filter set is saved and replaced by a new empty one
                        ' for the write-back, then restored afterwards.
                        Dim oFilters As SAPbouiCOM.EventFilters = SBOapp.GetFilter
                        SBOapp.SetFilter(New SAPbouiCOM.EventFilters)
                        If Not FicheArticle Then
                            AddToDocument()
                        Else
                            LoadArticle()
                        End If
                        SBOapp.SetFilter(oFilters)
                    End If
                End If
            End If
        Catch ex As Exception
            SetStatusBarMessage("SD-One : ItemEvent(FormType=" & pEvent.FormType.ToString & ", Form=" & pEvent.FormUID & ", Item=" & pEvent.ItemUID & _
                        ", EventType=" & pEvent.EventType.ToString & ", BeforeAction=" & pEvent.BeforeAction.ToString & ") : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Long, True)
        End Try
    End Sub
    ''' <summary>
    ''' A click on a column header (Row -1) reloads the grid with that column name. A click on a row
    ''' adds it to the selection, replacing the previous row for a single field. Clicks in
    ''' "RowsHeader" change nothing but still update the button. bSelect is enabled exactly when at
    ''' least one row is selected.
    ''' </summary>
    Public Sub gSelection_ItemPressed(ByVal pEvent As SAPbouiCOM.ItemEvent)
        Dim oGrid As SAPbouiCOM.Grid
        Try
            oGrid = SBOforms.Item(formUID).Items.Item("ZeGrid").Specific
            If pEvent.ColUID <> "RowsHeader" Then
                If pEvent.Row = -1 Then
                    loadSelect(pEvent.ColUID)
                Else
                    If Not IsMatrix Then
                        oGrid.Rows.SelectedRows.Clear()
                    End If
                    oGrid.Rows.SelectedRows.Add(pEvent.Row)
                End If
            End If
            If oGrid.Rows.SelectedRows.Count > 0 Then
                SBOforms.Item(formUID).Items.Item("bSelect").Enabled = True
            Else
                SBOforms.Item(formUID).Items.Item("bSelect").Enabled = False
            End If
        Catch ex As Exception
            SetStatusBarMessage("SD-One : gSelection_ItemPressed : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Long, True)
        End Try
    End Sub

    ''' <summary>
    ''' Row -1 means every selected grid row is written. Any other value writes that one row from a
    ''' double-click. In a matrix, the first value goes to ParentRow, and each later value goes to
    ''' the cell whose row number equals VisualRowCount at that moment.
    ''' </summary>
    Private Sub AddToDocument(Optional ByVal row As Integer = -1)
        Dim oMatrix As SAPbouiCOM.Matrix, oGrid As SAPbouiCOM.Grid
        Dim oCell As SAPbouiCOM.Cell, oEditText As SAPbouiCOM.EditText
        Try
            If IsMatrix Then
                oMatrix = SBOforms.Item(ParentformUID).Items.Item(ParentItemUid).Specific
            Else
                oEditText = SBOforms.Item(ParentformUID).Items.Item(ParentItemUid).Specific
            End If
            oGrid = SBOforms.Item(formUID).Items.Item("ZeGrid").Specific
            ' inUpdate is raised before the parent form is focused and written. It is lowered on
            ' both the normal path and the error path.
            inUpdate = True
            SBOforms.Item(ParentformUID).Select()
            If row <> -1 Then
                If IsMatrix Then
                    If ParentRow <> -1 Then
                        If CFLType = "Code" Then
                            ' Only this branch writes through String without clicking the cell
                            ' first. The other matrix branches click the cell and then set Value.
                            Dim itemcode As String = oGrid.DataTable.GetValue("Code Article", row).ToString
                            oEditText = CType(oMatrix.Columns.Item(ParentColUid).Cells.Item(ParentRow).Specific, SAPbouiCOM.EditText)
                            oEditText.String = itemcode
                        Else
                            oCell = oMatrix.Columns.Item(ParentColUid).Cells.Item(ParentRow)
                            oCell.Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            oEditText = oMatrix.Columns.Item(ParentColUid).Cells.Item(ParentRow).Specific
                            oEditText.Value = oGrid.DataTable.GetValue("Désignation", row).ToString
                        End If
                        ' After this, any further call on this instance writes to the matrix's
                        ' last visual row instead.
                        ParentRow = -1
                    Else
                        If CFLType = "Code" Then
                            oCell = oMatrix.Columns.Item(ParentColUid).Cells.Item(oMatrix.VisualRowCount)
                            oCell.Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            oEditText = oMatrix.Columns.Item(ParentColUid).Cells.Item(oMatrix.VisualRowCount).Specific
                            oEditText.Value = oGrid.DataTable.GetValue("Code Article", row).ToString
                        Else
                            oCell = oMatrix.Columns.Item(ParentColUid).Cells.Item(oMatrix.VisualRowCount)
                            oCell.Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                            oEditText = oMatrix.Columns.Item(ParentColUid).Cells.Item(oMatrix.VisualRowCount).Specific
                            oEditText.Value = oGrid.DataTable.GetValue("Désignation", row).ToString
                        End If
                    End If
                Else
                    If CFLType = "Code" Then
                        ' For a plain field, the chosen value simply replaces the field's text.
                        oEditText.Value = oGrid.DataTable.GetValue("Code Article", row).ToString
                    Else
                        oEditText.Value = oGrid.DataTable.GetValue("Désignation", row).ToString
                    End If
                End If
            Else
                Dim nRow As Integer
                For i As Integer = 0 To oGrid.Rows.SelectedRows.Count - 1
                    ' Maps the selected visual row to its data table row, so a re-sorted grid
                    ' still copies the right item.
                    nRow = oGrid.GetDataTableRowIndex(oGrid.Rows.SelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_RowOrder))
                    If IsMatrix Then
                        If ParentRow <> -1 Then
                            If CFLType = "Code" Then
                                oCell = oMatrix.Columns.Item(ParentColUid).Cells.Item(ParentRow)
                                oCell.Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                oEditText = oMatrix.Columns.Item(ParentColUid).Cells.Item(ParentRow).Specific
                                oEditText.Value = oGrid.DataTable.GetValue("Code Article", nRow).ToString
                            Else
                                oCell = oMatrix.Columns.Item(ParentColUid).Cells.Item(ParentRow)
                                oCell.Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                oEditText = oMatrix.Columns.Item(ParentColUid).Cells.Item(ParentRow).Specific
                                oEditText.Value = oGrid.DataTable.GetValue("Désignation", nRow).ToString
                            End If
                            ParentRow = -1
                        Else
                            If CFLType = "Code" Then
                                oCell = oMatrix.Columns.Item(ParentColUid).Cells.Item(oMatrix.VisualRowCount)
                                oCell.Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                oEditText = oMatrix.Columns.Item(ParentColUid).Cells.Item(oMatrix.VisualRowCount).Specific
                                oEditText.Value = oGrid.DataTable.GetValue("Code Article", nRow).ToString
                            Else
                                oCell = oMatrix.Columns.Item(ParentColUid).Cells.Item(oMatrix.VisualRowCount)
                                oCell.Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                oEditText = oMatrix.Columns.Item(ParentColUid).Cells.Item(oMatrix.VisualRowCount).Specific
                                oEditText.Value = oGrid.DataTable.GetValue("Désignation", nRow).ToString
                            End If
                        End If
                    Else
                        ' For a plain field, each selected row overwrites the previous value, so
                        ' the last row in row order remains.
                        If CFLType = "Code" Then
                            oEditText.Value = oGrid.DataTable.GetValue("Code Article", nRow).ToString
                        Else
                            oEditText.Value = oGrid.DataTable.GetValue("Désignation", nRow).ToString
                        End If
                    End If
                Next
            End If
            inUpdate = False
        Catch ex As Exception
            inUpdate = False
            SBOapp.SetStatusBarMessage("SD-One AddToDocument : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
        End Try
        ' The window is closed whether or not the write succeeded. The resulting close event
        ' clears formUID.
        SBOforms.Item(formUID).Close()
    End Sub
    ''' <summary>
    ''' Puts the chosen code into item "5" of the item card and clicks button "1" to run the find.
    ''' With row -1, only the first selected row in row order is used. The window is always closed
    ''' afterwards.
    ''' </summary>
    Private Sub LoadArticle(Optional ByVal row As Integer = -1)
        Dim nRow As Integer
        Dim oGrid As SAPbouiCOM.Grid
        Dim oEditText As SAPbouiCOM.EditText
        Try
            inUpdate = True
            oGrid = SBOforms.Item(formUID).Items.Item("ZeGrid").Specific
            oEditText = SBOforms.Item(ParentformUID).Items.Item("5").Specific
            SBOforms.Item(ParentformUID).Select()
            If row <> -1 Then
                oEditText.Value = oGrid.DataTable.GetValue("Code Article", row).ToString


                SBOforms.Item(ParentformUID).Items.Item("1").Click()
            Else
                ' Throws if nothing is selected. The catch below then lowers inUpdate and reports
                ' the error before the window closes.
                nRow = oGrid.GetDataTableRowIndex(oGrid.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder))
                oEditText.Value = oGrid.DataTable.GetValue("Code Article", nRow).ToString


                SBOforms.Item(ParentformUID).Items.Item("1").Click()
            End If
        Catch ex As Exception
            inUpdate = False
            SBOapp.SetStatusBarMessage("SD-One LoadArticle : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
        End Try
        ' Lowered again after the Try, so the flag is cleared on the success path as well.
        inUpdate = False
        SBOforms.Item(formUID).Close()
    End Sub
End Class
