' Builds and toggles a document form's right-click menus that lead to the dossiers linked to its
' lines, and routes item searches through a CSV mapping file. InitMenuSaut rebuilds the dossier
' and activity popups for one form from its document lines. EnableMenuSaut then enables or greys
' out those same popups when the context menu opens. Both find the popups by IDs made from a fixed
' prefix plus the form's UniqueID. LoadCFL reads Forms.csv line by line and passes the first entry
' matching the form, item and column to the code or name search of frmRechercheArticle.
Partial Module modSDOne

    ''' <summary>
    ''' Rebuilds the popups for one document form. pParentFormUID must name a form held in SBOforms,
    ''' and docEntry is the key matched against DocEntry in the line-table query.
    ''' </summary>
    Private Sub InitMenuSaut(ByVal pParentFormUID As String, ByVal docEntry As String)

        Try

            Dim oForm As SAPbouiCOM.Form = SBOforms.Item(pParentFormUID)
            Dim oDS As SAPbouiCOM.DBDataSource

            Dim tableName As String
            Dim oRS As SAPbobsCOM.Recordset

            ' Maps the form type to its header data source. Several types share a table: 133 and
            ' 60091 both read OINV, and 65308 and 65300 both read ODPI. Any unlisted type returns
            ' before the existing menus are touched.
            Select Case oForm.TypeEx
                Case "149"
                    oDS = oForm.DataSources.DBDataSources.Item("OQUT")
                Case "139"
                    oDS = oForm.DataSources.DBDataSources.Item("ORDR")
                Case "140"
                    oDS = oForm.DataSources.DBDataSources.Item("ODLN")
                Case "180"
                    oDS = oForm.DataSources.DBDataSources.Item("ORDN")
                Case "133"
                    oDS = oForm.DataSources.DBDataSources.Item("OINV")
                Case "179"
                    oDS = oForm.DataSources.DBDataSources.Item("ORIN")
                Case "60091"
                    oDS = oForm.DataSources.DBDataSources.Item("OINV")
                Case "65308"
                    oDS = oForm.DataSources.DBDataSources.Item("ODPI")
                Case "65300"
                    oDS = oForm.DataSources.DBDataSources.Item("ODPI")
                Case "540000988"
                    oDS = oForm.DataSources.DBDataSources.Item("OPQT")
                Case "142"
                    oDS = oForm.DataSources.DBDataSources.Item("OPOR")
                Case "143"
                    oDS = oForm.DataSources.DBDataSources.Item("OPDN")
                Case "182"
                    oDS = oForm.DataSources.DBDataSources.Item("ORPD")
                Case "141"
                    oDS = oForm.DataSources.DBDataSources.Item("OPCH")
                Case "181"
                    oDS = oForm.DataSources.DBDataSources.Item("ORPC")
                Case "60092"
                    oDS = oForm.DataSources.DBDataSources.Item("OPCH")
                Case "65309"
                    oDS = oForm.DataSources.DBDataSources.Item("ODPO")
                Case "65301"
                    oDS = oForm.DataSources.DBDataSources.Item("ODPO")
                Case "940"
                    oDS = oForm.DataSources.DBDataSources.Item("OWTR")
                Case "721"
                    oDS = oForm.DataSources.DBDataSources.Item("OIGN")
                Case "720"
                    oDS = oForm.DataSources.DBDataSources.Item("OIGE")
                Case "1470000200"
                    oDS = oForm.DataSources.DBDataSources.Item("OPRQ")
                Case Else
                    Exit Sub
            End Select

            ' Old popups are removed before any early exit. A form without authorization, or in
            ' add or find mode, therefore ends with no dossier menu at all rather than a stale one
            ' left from another document.
            SBOTools.UI.Menus.RemoveIfExists(oForm.Menu, "IXVINOR_GOTO_DOS-" + oForm.UniqueID + "-")
            SBOTools.UI.Menus.RemoveIfExists(oForm.Menu, "IXVINOR_GOTO_ACA-" + oForm.UniqueID + "-")

            ' Only a value of "N" from HasAuth stops here; any other value continues.
            If SBOTools.HasAuth("IXVINOR_Dossier") = "N" Then
                Exit Sub
            End If

            If oForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE OrElse oForm.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE Then
                Exit Sub
            End If

            ' The last three characters of the header table name, followed by "1", give the line
            ' table: OINV gives INV, and the query reads INV1.
            tableName = Microsoft.VisualBasic.Right(oDS.TableName, 3)

            oRS = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' Groups by dossier so each linked dossier appears once, however many document lines
            ' carry it. Only codes that exist in @IXVINOR_DOSSIER are listed. Quotes in docEntry
            ' are doubled because the value is pasted into the SQL text.
            oRS.DoQuery("Select T1.""U_IXVINOR_Dossier"" from " & tableName & "1 T1 inner join ""@IXVINOR_DOSSIER"" T2 on T2.""Code""=T1.""U_IXVINOR_Dossier"" where ""DocEntry""='" & Replace(docEntry, "'", "''") & "' group by ""U_IXVINOR_Dossier""")

            If Not oRS.EoF Then
                Dim oMenuItem, oSubMenu As SAPbouiCOM.MenuItem
                Dim cpt As Integer

                ' Each child ID ends with the dossier code, so whatever handles the click can read
                ' the code back out of the menu ID.
                oMenuItem = SBOTools.UI.Menus.Add(oForm.Menu, "IXVINOR_GOTO_DOS-" + oForm.UniqueID + "-", "Dossiers ...", SAPbouiCOM.BoMenuType.mt_POPUP, 0, True, False, "")

                cpt = 0

                While Not oRS.EoF

                    ' cpt sets each child's position, which keeps the entries in the order the
                    ' query returned them.
                    oSubMenu = SBOTools.UI.Menus.Add(oMenuItem.SubMenus, "IXVINOR_GDOS-" + oForm.UniqueID + "-" + oRS.Fields.Item(0).Value.ToString, "Atteindre le dossier '" + oRS.Fields.Item(0).Value.ToString + "'", SAPbouiCOM.BoMenuType.mt_STRING, cpt, True, False, "")
                    oSubMenu.Image = AppPath + "petitLogoO.jpg"

                    cpt = cpt + 1
                    oRS.MoveNext()
                End While
            Else
                ' With no linked dossier, a creation entry is offered instead. Its ID carries the
                ' DocEntry read from the form's data source, not the docEntry parameter.
                Dim oMenuItem, oSubMenu As SAPbouiCOM.MenuItem

                oMenuItem = SBOTools.UI.Menus.Add(oForm.Menu, "IXVINOR_GOTO_DOS-" + oForm.UniqueID + "-", "Dossier ...", SAPbouiCOM.BoMenuType.mt_POPUP, 0, True, False, "")
                oSubMenu = SBOTools.UI.Menus.Add(oMenuItem.SubMenus, "IXVINOR_CREADOS-" + oForm.UniqueID + "-" + oDS.GetValue("DocEntry", 0), "Création d'un dossier ...", SAPbouiCOM.BoMenuType.mt_STRING, 0, True, False, "")
                oSubMenu.Image = AppPath + "petitLogoO.jpg"
            End If

            ' Only form type 139 can get the activity menu, and only after the dossier menu has
            ' been built.
            Select Case oForm.TypeEx
                Case "139"
                    Dim sqlStr As String
                    Dim rsetO As SAPbobsCOM.Recordset

                    rsetO = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                    ' Counts the distinct existing dossiers on lines whose item has InvntItem 'N'.
                    ' The activity popup appears only when this count is at least one.
                    sqlStr = "Select COUNT(DISTINCT T1.""U_IXVINOR_Dossier"") as ""nb"" from " & tableName & "1 T1 inner join ""@IXVINOR_DOSSIER"" T2 on T2.""Code""=T1.""U_IXVINOR_Dossier"" INNER JOIN OITM art ON art.""ItemCode"" = T1.""ItemCode"" AND art.""InvntItem"" = 'N' where T1.""DocEntry""='" & Replace(docEntry, "'", "''") & "'"
                    rsetO.DoQuery(sqlStr)

                    If CInt(rsetO.Fields.Item("nb").Value) > 0 Then
                        Dim oMenuItem, oSubMenu As SAPbouiCOM.MenuItem

                        oMenuItem = SBOTools.UI.Menus.Add(oForm.Menu, "IXVINOR_GOTO_ACA-" & oForm.UniqueID & "-", "Création des activités", SAPbouiCOM.BoMenuType.mt_POPUP, 0, True, False, "")
                        oSubMenu = SBOTools.UI.Menus.Add(oMenuItem.SubMenus, "IXVINOR_GACADoc-" + oForm.UniqueID + "-", "Création des activités", SAPbouiCOM.BoMenuType.mt_STRING, 0, True, False, "")
                        oSubMenu.Image = AppPath + "petitLogoO.jpg"
                    End If
            End Select
        Catch ex As Exception
            ' The error is shown in the status bar, so menus added before the failure stay on the
            ' form.
            SBOTools.SetStatusBarMessage("SD-One : InitMenuSaut : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Handles the context-menu event for the same form types that InitMenuSaut supports.
    ''' </summary>
    Private Sub EnableMenuSaut(ByVal pevent As SAPbouiCOM.ContextMenuInfo)
        Try
            Dim oForm As SAPbouiCOM.Form = SBOforms.Item(pevent.FormUID)

            Select Case oForm.TypeEx
                Case "149", "139", "140", "180", "133", "179", "60091", "65308", "65300", "540000988", "142", "143", "182", "141", "181", "60092", "65309", "65301", "940", "721", "720", "1470000200"
                    If pevent.BeforeAction Then

                        ' On the before-action pass, both popups are enabled only in find or OK
                        ' mode; every other mode greys them out.
                        If oForm.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE OrElse oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                            SBOTools.UI.Menus.Enable(oForm.Menu, "IXVINOR_GOTO_DOS-" + oForm.UniqueID + "-", True)
                            SBOTools.UI.Menus.Enable(oForm.Menu, "IXVINOR_GOTO_ACA-" + oForm.UniqueID + "-", True)
                        Else
                            SBOTools.UI.Menus.Enable(oForm.Menu, "IXVINOR_GOTO_DOS-" + oForm.UniqueID + "-", False)
                            SBOTools.UI.Menus.Enable(oForm.Menu, "IXVINOR_GOTO_ACA-" + oForm.UniqueID + "-", False)
                        End If
                    Else
                        ' On the after-action pass, both popups are disabled again whatever the
                        ' mode.
                        SBOTools.UI.Menus.Enable(oForm.Menu, "IXVINOR_GOTO_DOS-" + oForm.UniqueID + "-", False)
                        SBOTools.UI.Menus.Enable(oForm.Menu, "IXVINOR_GOTO_ACA-" + oForm.UniqueID + "-", False)
                    End If
            End Select
        Catch ex As Exception
            ' The form, item, event type and phase are included in the message so a failure can be
            ' traced to a specific right-click.
            SBOTools.SetStatusBarMessage("SD-One : EnableMenuSaut(Form=" & pevent.FormUID & ", Item=" & pevent.ItemUID & ", EventType=" & pevent.EventType.ToString & ", BeforeAction=" & pevent.BeforeAction.ToString & ") : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Searches for the clicked item or matrix cell. Rows of Forms.csv are ';'-separated: form
    ''' type, item UID, column UID or "-1", then "Code" or another value for a name search.
    ''' </summary>
    Private Sub LoadCFL(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
        Try
            'récupération du typeEx
            Dim sr As New System.IO.StreamReader(Application.StartupPath & "\Forms.csv")

            Dim curLine As String
            curLine = sr.ReadLine

            While Not curLine Is Nothing
                ' Lines starting with "--" are skipped as comments.
                If curLine.StartsWith("--") Then
                Else
                    If curLine.Split(";")(0) = SBOforms.Item(pFormUID).TypeEx Then
                        If curLine.Split(";")(1) = pEvent.ItemUID Then
                            ' An exact column match passes True to the search, while "-1" matches
                            ' any column of that item and passes False. For example,
                            ' "139;38;-1;Name" on item 38 calls RechercheName with False.
                            If curLine.Split(";")(2) = pEvent.ColUID Then

                                If curLine.Split(";")(3) = "Code" Then
                                    frmRechercheArticle.RechercheCode(pFormUID, pEvent.ItemUID, pEvent.ColUID, pEvent.Row, True, pBubbleEvent)
                                Else
                                    frmRechercheArticle.RechercheName(pFormUID, pEvent.ItemUID, pEvent.ColUID, pEvent.Row, True, pBubbleEvent)
                                End If

                                ' The first matching line wins; later lines for the same form and
                                ' item are never read.
                                Exit While
                            ElseIf curLine.Split(";")(2) = "-1" Then
                                If curLine.Split(";")(3) = "Code" Then
                                    frmRechercheArticle.RechercheCode(pFormUID, pEvent.ItemUID, pEvent.ColUID, pEvent.Row, False, pBubbleEvent)
                                Else
                                    frmRechercheArticle.RechercheName(pFormUID, pEvent.ItemUID, pEvent.ColUID, pEvent.Row, False, pBubbleEvent)
                                End If
                                Exit While
                            End If
                        End If
                    End If
                End If

                curLine = sr.ReadLine

            End While

            ' Reached both after a match and when the file runs out without one.
            sr.Close()
        Catch ex As Exception
            ' Failures are logged rather than shown in the status bar. These include a missing
            ' file and a matching line with fewer than four fields.
            LogError("LoadCFL", ex, "")
        End Try
    End Sub

End Module
