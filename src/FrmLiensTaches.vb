Public Class FrmLiensTaches
    ''' <summary>
    ''' The shared counter gives each opened form its own uid, for example IXVINOR_Lnk0, then
    ''' IXVINOR_Lnk1.
    ''' </summary>
    Private Shared MG2S_TachesLink As Integer = 0
    ''' <summary>
    ''' Creates one new instance of the form: it reads and patches the SRF template, hands it to the
    ''' UI as a batch action, and then fills the combos and grid for the uid it chose. The counter
    ''' advances before anything else, so a failed load still uses up its uid and a retry gets a
    ''' fresh one.
    ''' </summary>
    Public Shared Sub Load()
        Dim MG2S_XMLDOC As System.Xml.XmlDocument = New System.Xml.XmlDocument()
        Dim MG2S_RUid As String
        Dim MG2S_XMLNODES As System.Xml.XmlNodeList
        Dim MG2S_XMLNODE As System.Xml.XmlNode
        Dim sUID As String

        Try
            MG2S_RUid = "IXVINOR_Lnk" & MG2S_TachesLink.ToString()
            MG2S_TachesLink = MG2S_TachesLink + 1

            'Chargement du formulaire
            MG2S_XMLDOC = SBOTools.LoadAndCleanSRF(AppPath & "frmLinkTaches.srf")

            ' Only the user data sources named Tache and TacheSup are resized to SizeOfCodeTU, so
            ' they can hold the task codes that AddTache and AddTachesSup read from them. Every
            ' other data source keeps the size given in the template.
            MG2S_XMLNODES = MG2S_XMLDOC.SelectSingleNode("/Application/forms/action/form/datasources/userdatasources/action").ChildNodes()
            For Each MG2S_XMLNODE In MG2S_XMLNODES
                sUID = MG2S_XMLNODE.Attributes("uid").Value

                'Choix du type de DATASOURCE
                Select Case sUID
                    Case "Tache", "TacheSup"
                        MG2S_XMLNODE.Attributes("size").Value = SizeOfCodeTU
                    Case Else
                End Select

            Next

            ' The template's form uid is replaced before loading, so several instances can be open
            ' at once and each handler finds its own form through SBOforms.Item(uid).
            MG2S_XMLDOC.SelectSingleNode("/Application/forms/action/form/@uid").Value = MG2S_RUid
            SBOapp.LoadBatchActions(MG2S_XMLDOC.InnerXml)

            ' The form must exist before this point, because both calls look it up by uid. The
            ' combos are filled before the grid. LoadSelect then runs SaveOrdre, which writes
            ' nothing unless the grid already has more than three columns and some rows.
            LoadComboInfos(MG2S_RUid)
            LoadSelect(MG2S_RUid, "Ordre")

            ' Freezing stops the form from redrawing while its settings are applied. bDelete
            ' starts disabled because no grid row has been selected yet.
            With SBOforms.Item(MG2S_RUid)
                .Freeze(True)
                .Settings.MatrixUID = "ZeGrid"
                .Settings.Enabled = True
                SBOTools.FormLoadSettings("SD-One", MG2S_RUid, True, False, "")
                .Freeze(False)
                .Items.Item("bDelete").Enabled = False
            End With

        Catch ex As System.Exception
            LogError("frmTaches.Load", ex, "")
        End Try

    End Sub

    ''' <summary>
    ''' Reloads the grid with the tasks linked to the case type in TypeDoss and turns the Service
    ''' and Responsable columns into combo columns.
    ''' </summary>
    Private Shared Sub LoadSelect(ByVal pformuid As String, Optional ByVal pOrderBy As String = "Ordre")
        Dim MG2S_oGrid As SAPbouiCOM.Grid
        ' Each row is one link between a task and the case type. The derived table v numbers the
        ' linked top-level tasks 1, 2, 3 by their U_Ordre, and each row joins v on its parent's
        ' code, or on its own code when it has no parent. Sorting by that number, then by 0 for
        ' the parent and by U_Ordre for subtasks, puts each top-level task directly above its
        ' subtasks. For example, A (Ordre 10), B (Ordre 20) and A's subtask A1 (Ordre 30) list as
        ' A, A1, B. A subtask whose parent is not linked has no match in v and is not shown.
        Dim MG2S_CFL_Sql As String = "SELECT T2.""Code"" as ""Code Tache"",T1.""U_Ordre"" as ""Ordre"", COALESCE(T3.""Code"", T2.""Code"") as ""Tache Supérieure"", T2.""U_Description"" as ""Titre Tache"", T2.""U_Commentaire"" as ""Description"", T2.""U_Partenaire"" as ""Partenaire"", cast(T2.""U_Service"" as varchar) as ""Service"", cast(T2.""U_Responsable"" as varchar) as ""Responsable"" " &
                "FROM ""@IXVINOR_DOSSIERSTYPE""  T0 " &
                "Inner join  ""@IXVINOR_TACHESDOSSIERS""  T1 on T1.""U_TypeDossier""=T0.""Code"" " &
                "Inner Join ""@IXVINOR_TACHE""  T2 on T2.""Code""=T1.""U_IdTache"" " &
                "Left Join ""@IXVINOR_TACHE""  T3 on T3.""Code""=T2.""U_TacheSup"" " &
                "inner join (Select Cast(Row_Number() OVER (ORDER BY T0.""U_Ordre"") as varchar) as ""OrdreSup"",""U_IdTache"" from ""@IXVINOR_TACHESDOSSIERS"" T0 inner Join ""@IXVINOR_TACHE"" T1 on T1.""Code""=""U_IdTache"" where ""U_TypeDossier""={TYPEDOSSIER} and (""U_TacheSup"" is null or ""U_TacheSup""=''))v " &
                "On v.""U_IdTache""=COALESCE(T3.""Code"", T2.""Code"") " &
                "where T0.""Code""={TYPEDOSSIER} " &
                "Order by cast(v.""OrdreSup"" as integer), " &
                " CAse when T3.""Code"" is null then 0 else T1.""U_Ordre"" end "
        Dim rsetFillCombo As SAPbobsCOM.Recordset
        Dim oColumns As SAPbouiCOM.ComboBoxColumn
        Dim oColumn As SAPbouiCOM.GridColumn
        ' SaveOrdre must run before the query replaces the DataTable and before TypeGrille is
        ' overwritten below. Otherwise Ordre values typed in the grid would be lost or written
        ' against the newly selected case type.
        Try
            ' Sauvegarde de l'ordre
            SaveOrdre(pformuid)

            ' TypeDoss is quoted and its single quotes are doubled, so O'X becomes 'O''X'. Both
            ' {TYPEDOSSIER} markers, the one inside v and the one in the outer filter, get the
            ' same value.
            MG2S_CFL_Sql = MG2S_CFL_Sql.Replace("{TYPEDOSSIER}", " '" & Replace(SBOforms.Item(pformuid).DataSources.UserDataSources.Item("TypeDoss").ValueEx, "'", "''") & "' ")

            MG2S_oGrid = SBOforms.Item(pformuid).Items.Item("ZeGrid").Specific
            MG2S_oGrid.DataTable.ExecuteQuery(MG2S_CFL_Sql)
            ' TypeGrille now records the case type of the rows just loaded, and SaveOrdre reads it
            ' on the next save.
            SBOforms.Item(pformuid).DataSources.UserDataSources.Item("TypeGrille").ValueEx = SBOforms.Item(pformuid).DataSources.UserDataSources.Item("TypeDoss").ValueEx

            rsetFillCombo = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            ' Service is cast to text in the query, so it can be shown as a combo keyed by OUDP
            ' Code that displays the matching Name instead of the raw code.
            MG2S_oGrid.Columns.Item("Service").Type = SAPbouiCOM.BoGridColumnType.gct_ComboBox
            oColumns = MG2S_oGrid.Columns.Item("Service")
            oColumns.DisplayType = SAPbouiCOM.BoComboDisplayType.cdt_Description
            rsetFillCombo.DoQuery("Select ""Code"",""Name"" from OUDP")
            While rsetFillCombo.EoF = False
                oColumns.ValidValues.Add(rsetFillCombo.Fields.Item(0).Value, rsetFillCombo.Fields.Item(1).Value)
                rsetFillCombo.MoveNext()
            End While

            MG2S_oGrid.Columns.Item("Responsable").Type = SAPbouiCOM.BoGridColumnType.gct_ComboBox
            oColumns = MG2S_oGrid.Columns.Item("Responsable")
            oColumns.DisplayType = SAPbouiCOM.BoComboDisplayType.cdt_Description
            ' Responsable keys are empID converted to text, which matches the varchar cast in the
            ' grid query. The label is firstName, a space, then lastName in upper case.
            rsetFillCombo.DoQuery("select ""empID"", ""firstName"",""lastName"" from OHEM")
            While rsetFillCombo.EoF = False
                oColumns.ValidValues.Add(rsetFillCombo.Fields.Item(0).Value.ToString(), rsetFillCombo.Fields.Item(1).Value.ToString() & " " & rsetFillCombo.Fields.Item(2).Value.ToString().ToUpper())
                rsetFillCombo.MoveNext()
            End While


            ' Only Ordre stays editable, because it is the one value SaveOrdre writes back.
            For Each oColumn In MG2S_oGrid.Columns
                If oColumn.UniqueID <> "Ordre" Then
                    oColumn.Editable = False
                End If
            Next

            ' bDelete is disabled again after the reload. Only the ZeGrid handler in itemEvent
            ' enables it, once a row is selected.
            SBOforms.Item(pformuid).Settings.Enabled = True
            SBOforms.Item(pformuid).Items.Item("bDelete").Enabled = False

        Catch ex As System.Exception
            LogError("FrmLiensTaches.LoadSelect", ex, "")
        End Try
    End Sub


    Private Shared Sub SaveOrdre(ByVal pformuid As String)
        Dim MG2S_oGrid As SAPbouiCOM.Grid
        Dim rSetFillInfo As SAPbobsCOM.Recordset
        Dim MG2S_i As Integer
        Dim MG2S_Ordre As Integer

        Try
            MG2S_oGrid = SBOforms.Item(pformuid).Items.Item("ZeGrid").Specific
            rSetFillInfo = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            ' The column-count check leaves alone a grid that does not yet carry the task query's
            ' columns. An empty grid writes nothing.
            If MG2S_oGrid.Columns.Count > 3 And MG2S_oGrid.DataTable.Rows.Count > 0 Then
                For MG2S_i = 0 To MG2S_oGrid.DataTable.Rows.Count - 1
                    ' Rows with an empty Code Tache, or with an Ordre that does not parse as an
                    ' integer, are skipped. For example, ' 25 ' is saved as 25, while 'abc' or ''
                    ' leaves the stored value as it was. Formatting with the invariant culture
                    ' keeps culture-specific characters out of the SQL number.
                    If MG2S_oGrid.DataTable.GetValue("Code Tache", MG2S_i).ToString.Length > 0 AndAlso Integer.TryParse(MG2S_oGrid.DataTable.GetValue("Ordre", MG2S_i).ToString.Trim(), MG2S_Ordre) Then
                        ' The update matches the task and the case type the grid rows were loaded
                        ' for (TypeGrille; TypeDoss already holds a newly selected type).
                        rSetFillInfo.DoQuery("Update ""@IXVINOR_TACHESDOSSIERS"" set ""U_Ordre""=" & MG2S_Ordre.ToString(System.Globalization.CultureInfo.InvariantCulture) & " where ""U_IdTache""='" & MG2S_oGrid.DataTable.GetValue("Code Tache", MG2S_i).ToString.Replace("'", "''") & "' and ""U_TypeDossier""='" & SBOforms.Item(pformuid).DataSources.UserDataSources.Item("TypeGrille").ValueEx.Replace("'", "''") & "'")
                    End If
                Next
            End If
        Catch ex As Exception
            LogError("FrmLiensTaches.SaveOrdre", ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Refills the three combos for the case type in TypeDoss: every case type, the top-level tasks
    ''' still free for that type, and the subtasks not yet linked to it.
    ''' </summary>
    Private Shared Sub LoadComboInfos(ByVal pformuid As String)
        Dim sSql As String = "Select * FROM ""@IXVINOR_DOSSIERSTYPE""  T0"
        Dim myCombo As SAPbouiCOM.ComboBox
        Dim rsetCombo As SAPbobsCOM.Recordset
        Dim sVal As String
        Try
            rsetCombo = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            rsetCombo.DoQuery(sSql)
            ' TypeDoss is read before cDossier's valid values are rebuilt and written back
            ' afterwards, so the selected case type survives the refill.
            sVal = SBOforms.Item(pformuid).DataSources.UserDataSources.Item("TypeDoss").ValueEx

            ' Chargement du combo Type de dossier
            SBOforms.Item(pformuid).Items.Item("cDossier").DisplayDesc = True
            myCombo = SBOforms.Item(pformuid).Items.Item("cDossier").Specific
            If myCombo.ValidValues.Count > 0 Then
                ' Removing by index from the last entry down keeps the remaining indices valid.
                ' Counting up would skip an entry after each shift.
                For iVV As Integer = myCombo.ValidValues.Count - 1 To 0 Step -1
                    myCombo.ValidValues.Remove(iVV, SAPbouiCOM.BoSearchKey.psk_Index)
                Next
            End If
            While rsetCombo.EoF = False
                myCombo.ValidValues.Add(rsetCombo.Fields.Item("Code").Value, rsetCombo.Fields.Item("Name").Value)
                rsetCombo.MoveNext()
            End While

            SBOforms.Item(pformuid).DataSources.UserDataSources.Item("TypeDoss").ValueEx = sVal
            ' A top-level task is offered only when neither it nor any of its subtasks is linked
            ' to the type, because the subquery maps each linked task to its parent, or to itself
            ' when it has none. So once subtask A1 of A is linked, A drops out of cTacheSup too.
            sSql = "Select * from ""@IXVINOR_TACHE"" where (""U_TacheSup"" is null or ""U_TacheSup""='') and ""Code"" not in (Select Case when T1.""U_TacheSup"" is null or T1.""U_TacheSup"" ='' then T1.""Code"" else T1.""U_TacheSup"" end  from ""@IXVINOR_TACHE"" T1 inner join ""@IXVINOR_TACHESDOSSIERS"" T2 on T2.""U_IdTache""=T1.""Code"" where T2.""U_TypeDossier""='" & Replace(SBOforms.Item(pformuid).DataSources.UserDataSources.Item("TypeDoss").ValueEx, "'", "''") & "') "

            sVal = SBOforms.Item(pformuid).DataSources.UserDataSources.Item("TacheSup").ValueEx
            rsetCombo.DoQuery(sSql)
            myCombo = SBOforms.Item(pformuid).Items.Item("cTacheSup").Specific
            SBOforms.Item(pformuid).Items.Item("cTacheSup").DisplayDesc = True
            If myCombo.ValidValues.Count > 0 Then
                For iVV As Integer = myCombo.ValidValues.Count - 1 To 0 Step -1
                    myCombo.ValidValues.Remove(iVV, SAPbouiCOM.BoSearchKey.psk_Index)
                Next
            End If
            While rsetCombo.EoF = False
                myCombo.ValidValues.Add(rsetCombo.Fields.Item("Code").Value, rsetCombo.Fields.Item("U_Description").Value)

                ' The previous TacheSup choice is written back only while that task is still among
                ' the offered values.
                If rsetCombo.Fields.Item("Code").Value = sVal Then
                    SBOforms.Item(pformuid).DataSources.UserDataSources.Item("TacheSup").ValueEx = sVal
                End If

                rsetCombo.MoveNext()
            End While

            ' A subtask stays on offer until it is itself linked to the type, whether or not its
            ' parent is linked. AddTache links a missing parent together with the subtask.
            sSql = "Select * from ""@IXVINOR_TACHE"" where ""U_TacheSup"" is not null and COALESCE(""U_TacheSup"",'')<>'' and ""Code"" not in (Select ""U_IdTache"" from ""@IXVINOR_TACHESDOSSIERS"" where ""U_TypeDossier""='" & Replace(SBOforms.Item(pformuid).DataSources.UserDataSources.Item("TypeDoss").ValueEx, "'", "''") & "')"

            sVal = SBOforms.Item(pformuid).DataSources.UserDataSources.Item("Tache").ValueEx
            rsetCombo.DoQuery(sSql)
            myCombo = SBOforms.Item(pformuid).Items.Item("cTache").Specific
            If myCombo.ValidValues.Count > 0 Then
                For iVV As Integer = myCombo.ValidValues.Count - 1 To 0 Step -1
                    myCombo.ValidValues.Remove(iVV, SAPbouiCOM.BoSearchKey.psk_Index)
                Next
            End If
            SBOforms.Item(pformuid).Items.Item("cTache").DisplayDesc = True
            While rsetCombo.EoF = False
                myCombo.ValidValues.Add(rsetCombo.Fields.Item("Code").Value, rsetCombo.Fields.Item("U_Description").Value)

                If rsetCombo.Fields.Item("Code").Value = sVal Then
                    SBOforms.Item(pformuid).DataSources.UserDataSources.Item("Tache").ValueEx = sVal
                End If

                rsetCombo.MoveNext()
            End While

        Catch ex As System.Exception
            LogError("FrmLiensTaches.LoadComboInfos", ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Dispatches UI item events for one form instance. After any change to the links,
    ''' LoadComboInfos runs before LoadSelect, so both read the same TypeDoss. LoadSelect's
    ''' SaveOrdre then stores the typed orders under the type the grid was showing.
    ''' </summary>
    Public Shared Sub itemEvent(ByVal pFormUID As String, ByVal pEvent As SAPbouiCOM.ItemEvent)
        Try
            Select Case pEvent.EventType
                Case SAPbouiCOM.BoEventTypes.et_COMBO_SELECT
                    Select Case pEvent.ItemUID
                        Case "cTacheSup"
                            ' Ajout de la tache
                            AddTachesSup(pFormUID)
                            LoadComboInfos(pFormUID)
                            LoadSelect(pFormUID)
                        Case "cTache"
                            ' Ajout de la tache
                            AddTache(pFormUID)
                            LoadComboInfos(pFormUID)
                            LoadSelect(pFormUID)
                        ' Changing the case type adds nothing. The reload first saves the old
                        ' grid's orders under TypeGrille, then shows the rows of the new type.
                        Case "cDossier"
                            LoadComboInfos(pFormUID)
                            LoadSelect(pFormUID)
                    End Select
                Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                    Select Case pEvent.ItemUID
                        Case "bEnd"
                            ' Orders are saved before closing, because grid edits are otherwise
                            ' written only on the next reload.
                            SaveOrdre(pFormUID)
                            SBOforms.Item(pFormUID).Close()
                        Case "ZeGrid"
                            ' A click that carries no data row (-1) leaves the selection alone. A
                            ' click on a data row replaces the selection with that single row, so
                            ' RemoveTache works on exactly one task.
                            If pEvent.Row <> -1 Then
                                DirectCast(SBOforms.Item(pFormUID).Items.Item("ZeGrid").Specific, SAPbouiCOM.Grid).Rows.SelectedRows.Clear()
                                DirectCast(SBOforms.Item(pFormUID).Items.Item("ZeGrid").Specific, SAPbouiCOM.Grid).Rows.SelectedRows.Add(pEvent.Row)
                            End If

                            If DirectCast(SBOforms.Item(pFormUID).Items.Item("ZeGrid").Specific, SAPbouiCOM.Grid).Rows.SelectedRows.Count > 0 Then
                                SBOforms.Item(pFormUID).Items.Item("bDelete").Enabled = True
                            Else
                                SBOforms.Item(pFormUID).Items.Item("bDelete").Enabled = False
                            End If
                        Case "bDelete"
                            RemoveTache(pFormUID)
                    End Select
            End Select

        Catch ex As System.Exception
            LogError("FrmLiensTaches.itemEvent", ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Links a chosen top-level task and all of its direct subtasks to the current case type. Each
    ''' is appended after the highest U_Ordre already used for that type.
    ''' </summary>
    Private Shared Sub AddTachesSup(ByVal pFormUid As String)
        Dim sTach As String
        Dim rSetTache As SAPbobsCOM.Recordset
        Dim rSetFillInfo As SAPbobsCOM.Recordset
        Try
            sTach = SBOforms.Item(pFormUid).DataSources.UserDataSources.Item("TacheSup").ValueEx
            Dim sTypeDoss = SBOforms.Item(pFormUid).DataSources.UserDataSources.Item("TypeDoss").ValueEx

            ' Nothing is written until both a task and a case type are chosen.
            If sTach.Length = 0 OrElse sTypeDoss.Length = 0 Then Return

            sTach = sTach.Replace("'", "''")
            sTypeDoss = sTypeDoss.Replace("'", "''")

            rSetTache = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            rSetFillInfo = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            ' The parent and its children come back ordered by their own U_Ordre in
            ' @IXVINOR_TACHE, and they are appended in that order.
            rSetTache.DoQuery("Select * from ""@IXVINOR_TACHE"" where ""U_TacheSup""='" & sTach & "' or ""Code""='" & sTach & "' order by ""U_Ordre""")
            While Not rSetTache.EoF

                ' The maximum is read again for every task, so each insert lands 10 after the
                ' previous one. With a current maximum of 30, the first task gets 40, the next 50
                ' and the next 60.
                rSetFillInfo.DoQuery("Select Max(""U_Ordre"") from ""@IXVINOR_TACHESDOSSIERS"" where ""U_TypeDossier""='" & sTypeDoss & "'")
                If rSetFillInfo.EoF Then
                    rSetFillInfo.DoQuery("Insert into ""@IXVINOR_TACHESDOSSIERS"" (""Code"",""Name"",""U_Ordre"", ""U_IdTache"",""U_TypeDossier"") select cast(coalesce(max(cast(""Code"" as integer)+1),'0') as varchar(10)),cast(coalesce(max(cast(""Code"" as integer)+1),'0') as varchar(10)), 10,'" & rSetTache.Fields.Item("U_IdTache").Value.ToString() & "''" & sTypeDoss & "'  from ""@IXVINOR_TACHESDOSSIERS""")
                Else
                    ' Code and Name both get the highest numeric Code in the table plus one,
                    ' computed inside the same INSERT: 17 becomes '18', and an empty table gives
                    ' '0'. The cast needs every existing Code to be numeric. In VB, + binds
                    ' tighter than &, so the maximum plus 10 is added before it is concatenated.
                    rSetFillInfo.DoQuery("Insert into ""@IXVINOR_TACHESDOSSIERS"" (""Code"",""Name"",""U_Ordre"", ""U_IdTache"",""U_TypeDossier"") select cast(coalesce(max(cast(""Code"" as integer)+1),'0') as varchar(10)),cast(coalesce(max(cast(""Code"" as integer)+1),'0') as varchar(10)), " & rSetFillInfo.Fields.Item(0).Value + 10 & ",'" & rSetTache.Fields.Item("Code").Value.ToString() & "','" & sTypeDoss & "' from ""@IXVINOR_TACHESDOSSIERS""")
                End If

                rSetTache.MoveNext()
            End While
        Catch ex As System.Exception
            LogError("FrmLiensTaches.AddTachesSup", ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Links one chosen subtask to the current case type, and also its parent when the parent is
    ''' not linked yet. The grid query only shows subtasks whose parent is linked.
    ''' </summary>
    Private Shared Sub AddTache(ByVal pFormUid As String)

        Dim sTach As String
        Dim sTypeDoss As String
        Dim rSetTache As SAPbobsCOM.Recordset
        Dim rSetFillInfo As SAPbobsCOM.Recordset
        Dim iStart As Integer



        Try
            sTach = SBOforms.Item(pFormUid).DataSources.UserDataSources.Item("Tache").ValueEx
            sTypeDoss = SBOforms.Item(pFormUid).DataSources.UserDataSources.Item("TypeDoss").ValueEx

            If sTach.Length = 0 OrElse sTypeDoss.Length = 0 Then Return

            sTach = sTach.Replace("'", "''")
            sTypeDoss = sTypeDoss.Replace("'", "''")

            rSetTache = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            rSetFillInfo = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            rSetTache.DoQuery("Select * from ""@IXVINOR_TACHE"" where ""Code""='" & sTach & "' ")
            While Not rSetTache.EoF

                rSetFillInfo.DoQuery("Select Max(""U_Ordre"") from ""@IXVINOR_TACHESDOSSIERS"" where ""U_TypeDossier""='" & sTypeDoss & "' ")
                If rSetFillInfo.EoF Then
                    rSetFillInfo.DoQuery("Select 1 from ""@IXVINOR_TACHESDOSSIERS"" where ""U_IdTache""='" & rSetTache.Fields.Item("U_TacheSup").Value.ToString & "' and ""U_TypeDossier""='" & sTypeDoss & "'")
                    If rSetFillInfo.EoF Then
                        rSetFillInfo.DoQuery("Insert into ""@IXVINOR_TACHESDOSSIERS"" (""Code"",""Name"",""U_Ordre"", ""U_IdTache"",""U_TypeDossier"") select cast(coalesce(max(cast(""Code"" as integer)+1),'0') as varchar(10)),cast(coalesce(max(cast(""Code""as integer)+1),'0') as varchar(10)), 10,'" & rSetTache.Fields.Item("U_TacheSup").Value.ToString() & "','" & sTypeDoss & "' from ""@IXVINOR_TACHESDOSSIERS""")
                    End If

                    rSetFillInfo.DoQuery("Insert into ""@IXVINOR_TACHESDOSSIERS"" (""Code"",""Name"",""U_Ordre"", ""U_IdTache"",""U_TypeDossier"") select cast(coalesce(max(cast(""Code"" as integer)+1),'0') as varchar(10)),cast(coalesce(max(cast(""Code"" as integer)+1),'0') as varchar(10)), 20,'" & rSetTache.Fields.Item("Code").Value.ToString() & "''" & sTypeDoss & "' from ""@IXVINOR_TACHESDOSSIERS""")

                Else
                    ' iStart steps by 10 past the type's current maximum. With a maximum of 30 and
                    ' the parent missing, the parent goes in at 40 and the subtask at 50; if the
                    ' parent is already linked, the subtask gets 40.
                    iStart = rSetFillInfo.Fields.Item(0).Value + 10
                    ' Only the parent's link within this case type counts; links of the same
                    ' parent to other types are ignored.
                    rSetFillInfo.DoQuery("Select 1 from ""@IXVINOR_TACHESDOSSIERS"" where ""U_IdTache""='" & rSetTache.Fields.Item("U_TacheSup").Value.ToString & "' and ""U_TypeDossier""='" & sTypeDoss & "'")
                    If rSetFillInfo.EoF Then
                        rSetFillInfo.DoQuery("Insert into ""@IXVINOR_TACHESDOSSIERS"" (""Code"",""Name"",""U_Ordre"", ""U_IdTache"",""U_TypeDossier"") select cast(coalesce(max(cast(""Code"" as integer)+1),'0') as varchar(10)),cast(coalesce(max(cast(""Code"" as integer)+1),'0') as varchar(10)), " & iStart.ToString() & ",'" & rSetTache.Fields.Item("U_TacheSup").Value.ToString() & "','" & sTypeDoss & "' from ""@IXVINOR_TACHESDOSSIERS""")
                        iStart = iStart + 10
                    End If
                    ' Code and Name are generated as in AddTachesSup, from the highest numeric
                    ' Code plus one.
                    rSetFillInfo.DoQuery("Insert into ""@IXVINOR_TACHESDOSSIERS"" (""Code"",""Name"",""U_Ordre"", ""U_IdTache"",""U_TypeDossier"") select cast(coalesce(max(cast(""Code"" as integer)+1),'0') as varchar(10)),cast(coalesce(max(cast(""Code"" as integer)+1),'0') as varchar(10)), " & iStart.ToString() & ",'" & rSetTache.Fields.Item("Code").Value.ToString() & "','" & sTypeDoss & "' from ""@IXVINOR_TACHESDOSSIERS""")

                End If

                rSetTache.MoveNext()
            End While
        Catch ex As System.Exception
            LogError("FrmLiensTaches.AddTache", ex, "")
        End Try

    End Sub

    Private Shared Sub RemoveTache(ByVal pFormUID As String)
        Dim rSetFillInfo As SAPbobsCOM.Recordset
        Dim oGrid As SAPbouiCOM.Grid

        Try

            rSetFillInfo = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oGrid = SBOforms.Item(pFormUID).Items.Item("ZeGrid").Specific

            ' The second button, Non, returns 2 and exits before anything is deleted or reloaded.
            If SBOapp.MessageBox("Confirmer vous la suppression de la tache ainsi que de ces sous-tâches?", , "Oui", "Non") = 2 Then Return

            If oGrid.Rows.SelectedRows.Count > 0 Then
                ' GetDataTableRowIndex maps the selected grid row to its DataTable row, which can
                ' differ from the grid's own row index. Selecting a parent also removes its
                ' subtasks' links for this type, so none are left hidden in the grid.
                rSetFillInfo.DoQuery("Delete from ""@IXVINOR_TACHESDOSSIERS"" " &
                                     "where (""U_IdTache""='" & Replace(CStr(oGrid.DataTable.GetValue("Code Tache", oGrid.GetDataTableRowIndex(oGrid.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder)))), "'", "''") &
                                     "' or ""U_IdTache"" in (Select ""Code"" From ""@IXVINOR_TACHE"" Where ""U_TacheSup""='" & Replace(CStr(oGrid.DataTable.GetValue("Code Tache", oGrid.GetDataTableRowIndex(oGrid.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder)))), "'", "''") &
                                     "') ) and ""U_TypeDossier""='" & Replace(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("TypeDoss").ValueEx, "'", "''") & "'")
            End If

            ' The reload also runs SaveOrdre over the old grid rows. The deleted rows no longer
            ' match any link row, so their updates change nothing.
            LoadComboInfos(pFormUID)
            LoadSelect(pFormUID)

        Catch ex As System.Exception
            LogError("FrmLiensTaches.DeleteTaches", ex, "")
        End Try
    End Sub

End Class
