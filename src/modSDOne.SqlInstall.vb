' Creates or refreshes the add-on's SQL objects (functions, tables, procedures and views) in the
' company database through ADOcnSBO, and also holds field-size loading and UDF/UDT maintenance
' helpers. SQLInstall first regenerates the post-update client procedure, then walks a fixed list
' of objects; for each one it drops the object when ForceInstall is set and it exists, then
' creates it only if it is absent. Where the code checks SBOTools.IsB1HVersion, it picks HANA or
' SQL Server scripts or syntax. LoadFieldSize stores current column lengths in module-level
' fields. ResizeUDF and RemoveUDT return whether they acted and pass any failure to Fatal.
Imports SD_One.modTools
Imports IXVINOR_ClassLib
Imports IXVINOR_SBOClass
Imports SD_One_Tools
Imports SD_One_Tools.clsParamGeneraux
Imports System.Windows.Forms

Partial Module modSDOne

#Region "Installation Scripts SQL"
    ''' <summary>
    ''' Each block keeps the same order: an optional drop, then an existence check, then creation.
    ''' Because the drop comes first, a forced reinstall makes the following check false and
    ''' rebuilds the object from its current script. Without ForceInstall, an object that already
    ''' exists is left as it is, even if its script has changed.
    ''' </summary>
    Public Sub SQLInstall(Optional ByVal ForceInstall As Boolean = False)

        Dim strObjetCode As String

        ' Runs before every other object and ignores ForceInstall, because this procedure is
        ' rebuilt on every call.
        SQLInstall_spPostUpdateClient()

        ' The creation script is taken from the HANA or SQL Server resource set, depending on the
        ' platform of the connected company.
        strObjetCode = "IXVINOR_SD1_vwAssAchPJ" 'Fonction calculant les montants total prépa d'achat et PJ
        If ForceInstall Then
            If FunctionExists(ADOcnSBO, SBOcomp.CompanyDB, strObjetCode, SBOcomp.DbServerType) Then
                DropFunction(ADOcnSBO, SBOcomp.CompanyDB, strObjetCode, SBOcomp.DbServerType)
            End If
        End If
        If Not FunctionExists(ADOcnSBO, SBOcomp.CompanyDB, strObjetCode, SBOcomp.DbServerType) Then
            If SBOTools.IsB1HVersion Then
                ADOcnSBO.Execute(My.Resources.resSQL_HANA.CreateFuncAssAchPJ)
            Else
                ADOcnSBO.Execute(My.Resources.resSQL_MSSQL.CreateFuncAssAchPJ)
            End If
        End If

        'Function ValConso
        strObjetCode = "IXVINOR_SDOne_ValConso"
        If ForceInstall Then
            If FunctionExists(ADOcnSBO, SBOcomp.CompanyDB, strObjetCode, SBOcomp.DbServerType) Then
                DropFunction(ADOcnSBO, SBOcomp.CompanyDB, strObjetCode, SBOcomp.DbServerType)
            End If
        End If
        If Not FunctionExists(ADOcnSBO, SBOcomp.CompanyDB, strObjetCode, SBOcomp.DbServerType) Then
            ADOcnSBO.Execute(strCreateFunctionValConso)
        End If

        'Function fnSD1_FretsForVentilation
        strObjetCode = "IXVINOR_fnSD1_FretsForVentilation"
        If ForceInstall Then
            If FunctionExists(ADOcnSBO, SBOcomp.CompanyDB, strObjetCode, SBOcomp.DbServerType) Then
                DropFunction(ADOcnSBO, SBOcomp.CompanyDB, strObjetCode, SBOcomp.DbServerType)
            End If
        End If
        If Not FunctionExists(ADOcnSBO, SBOcomp.CompanyDB, strObjetCode, SBOcomp.DbServerType) Then
            ADOcnSBO.Execute(strCreateFunctionFretsForVentilation)
        End If


        'Table SDOne_VentilationFret
        strObjetCode = "SDOne_VentilationFret"
        If ForceInstall Then
            If TableExists(ADOcnSBO, SBOcomp.CompanyDB, strObjetCode, SBOcomp.DbServerType) Then
                ' A forced reinstall drops the table and discards its existing rows. The object is
                ' then recreated by CreateTableSDOne_VentilationFret.
                ADOcnSBO.Execute("DROP TABLE ""SDOne_VentilationFret""")
            End If
        End If
        If Not TableExists(ADOcnSBO, SBOcomp.CompanyDB, strObjetCode, SBOcomp.DbServerType) Then
            CreateTableSDOne_VentilationFret()
        End If


        'Procedure sp_PrepareVentilationFret
        strObjetCode = "OPT1_SD1_spPrepareVentilationFret"
        If ForceInstall Then
            If ProcedureExists(ADOcnSBO, SBOcomp.CompanyDB, strObjetCode, SBOcomp.DbServerType) Then
                DropProcedure(ADOcnSBO, SBOcomp.CompanyDB, strObjetCode, SBOcomp.DbServerType)
            End If
        End If
        If Not ProcedureExists(ADOcnSBO, SBOcomp.CompanyDB, strObjetCode, SBOcomp.DbServerType) Then
            ADOcnSBO.Execute(strCreateProcPrepareVentilation)
        End If

        'Table SDOne_VentilationFret_Params
        strObjetCode = "SDOne_VentilationFret_Params"
        If ForceInstall Then
            If TableExists(ADOcnSBO, SBOcomp.CompanyDB, strObjetCode, SBOcomp.DbServerType) Then
                ADOcnSBO.Execute("DROP TABLE ""SDOne_VentilationFret_Params""")
            End If
        End If
        If Not TableExists(ADOcnSBO, SBOcomp.CompanyDB, strObjetCode, SBOcomp.DbServerType) Then
            ADOcnSBO.Execute(strCreateTableSDOne_VentilationFret_Params)
        End If

        'Procedure sp_InitVentilationFret
        strObjetCode = "OPT1_SD1_spInitVentilationFret"
        ' From here on, the blocks use And instead of nested Ifs. And does not short-circuit, so
        ' the existence query runs even when ForceInstall is False, but the result is the same as
        ' in the nested form.
        If ForceInstall And ProcedureExists(ADOcnSBO, SBOcomp.CompanyDB, strObjetCode, SBOcomp.DbServerType) Then
            DropProcedure(ADOcnSBO, SBOcomp.CompanyDB, strObjetCode, SBOcomp.DbServerType)
        End If
        If Not ProcedureExists(ADOcnSBO, SBOcomp.CompanyDB, strObjetCode, SBOcomp.DbServerType) Then
            ADOcnSBO.Execute(strCreateProcedureOPT1_SD1_spInitVentilationFret)
            ' The init procedure runs once, right after it is created, using CALL on HANA and EXEC
            ' on SQL Server. It is not rerun when the procedure already exists, so only a forced
            ' reinstall or a missing procedure runs it again.
            If SBOTools.IsB1HVersion Then
                ADOcnSBO.Execute("CALL ""OPT1_SD1_spInitVentilationFret""")
            Else
                ADOcnSBO.Execute("EXEC ""OPT1_SD1_spInitVentilationFret""")
            End If
        End If


        'Procedure sp_TransactionNotification
        strObjetCode = "OPT1_SD1_spTransactionNotification"
        If ForceInstall And ProcedureExists(ADOcnSBO, SBOcomp.CompanyDB, strObjetCode, SBOcomp.DbServerType) Then
            DropProcedure(ADOcnSBO, SBOcomp.CompanyDB, strObjetCode, SBOcomp.DbServerType)
        End If
        If Not ProcedureExists(ADOcnSBO, SBOcomp.CompanyDB, strObjetCode, SBOcomp.DbServerType) Then
            ADOcnSBO.Execute(strCreateProcedureOPT1_SD1_spTransactionNotification)
            ' Creating the procedure does not hook it into the database's transaction
            ' notification, so the user is asked to check that the call is present. The message
            ' appears only when the procedure has just been created.
            SBOapp.MessageBox("Veuillez vous assurer de l'appel de la procédure ""OPT1_SD1_spTransactionNotification"" dans la transaction notification de la base")
        End If


        'Function IXVINOR_GetDossiersDoc
        strObjetCode = "IXVINOR_GetDossiersDoc"
        If ForceInstall Then
            If FunctionExists(ADOcnSBO, SBOcomp.CompanyDB, strObjetCode, SBOcomp.DbServerType) Then
                DropFunction(ADOcnSBO, SBOcomp.CompanyDB, strObjetCode, SBOcomp.DbServerType)
            End If
        End If
        If Not FunctionExists(ADOcnSBO, SBOcomp.CompanyDB, strObjetCode, SBOcomp.DbServerType) Then
            ADOcnSBO.Execute(strCreateFunctionGetDossiersDoc)
        End If

        'Vue IXVINOR_ListeTaches_Dossiers
        strObjetCode = "IXVINOR_ListeTaches_Dossiers"
        If ForceInstall Then
            If ViewExists(ADOcnSBO, SBOcomp.CompanyDB, strObjetCode, SBOcomp.DbServerType) Then
                DropView(ADOcnSBO, SBOcomp.CompanyDB, strObjetCode, SBOcomp.DbServerType)
            End If
        End If
        If Not ViewExists(ADOcnSBO, SBOcomp.CompanyDB, strObjetCode, SBOcomp.DbServerType) Then
            ADOcnSBO.Execute(My.Resources.resSQL_HANA.CreateViewListeTachesDossiers)
        End If

        'Table SDONE_Marge
        strObjetCode = "SDONE_Marge"
        ' A forced reinstall drops this table and its rows before the existence check recreates
        ' it.
        If ForceInstall And TableExists(ADOcnSBO, SBOcomp.CompanyDB, strObjetCode, SBOcomp.DbServerType) Then
            ADOcnSBO.Execute("DROP TABLE ""SDONE_Marge""")
        End If
        If Not TableExists(ADOcnSBO, SBOcomp.CompanyDB, strObjetCode, SBOcomp.DbServerType) Then
            ADOcnSBO.Execute(strCreateTableSDONEMarge)
        End If

        'Table IXVINOR_SD1_ListeDocs
        strObjetCode = "IXVINOR_SD1_ListeDocs"
        If ForceInstall And TableExists(ADOcnSBO, SBOcomp.CompanyDB, strObjetCode, SBOcomp.DbServerType) Then
            ADOcnSBO.Execute("DROP TABLE ""IXVINOR_SD1_ListeDocs""")
        End If
        If Not TableExists(ADOcnSBO, SBOcomp.CompanyDB, strObjetCode, SBOcomp.DbServerType) Then
            CreateTableIXVINOR_SD1_ListeDocs()
        End If

        'Procedure IXVINOR_SD1_spPrepareListeDocDossier
        strObjetCode = "IXVINOR_SD1_spPrepareListeDocDossier"
        If ForceInstall And ProcedureExists(ADOcnSBO, SBOcomp.CompanyDB, strObjetCode, SBOcomp.DbServerType) Then
            ADOcnSBO.Execute("DROP PROCEDURE ""IXVINOR_SD1_spPrepareListeDocDossier""")
        End If
        If Not ProcedureExists(ADOcnSBO, SBOcomp.CompanyDB, strObjetCode, SBOcomp.DbServerType) Then
            ADOcnSBO.Execute(strCreateProcedureIXVINOR_SD1_spPrepareListeDocDossier)
        End If

        ' The temporary margin table is handled only on HANA. It is processed before the
        ' IXVINOR_SDOne_Marge procedure block.
        If SBOTools.IsB1HVersion Then

            'Table Temporaire Marge (seulement pour HANA)
            strObjetCode = "IXVINOR_TMP_MARGE"
            If ForceInstall And TableExists(ADOcnSBO, SBOcomp.CompanyDB, strObjetCode, SBOcomp.DbServerType) Then
                ADOcnSBO.Execute("DROP TABLE ""IXVINOR_TMP_MARGE""")
            End If
            If Not TableExists(ADOcnSBO, SBOcomp.CompanyDB, strObjetCode, SBOcomp.DbServerType) Then
                ADOcnSBO.Execute(My.Resources.resSQL_HANA.CreateTempTableIXVINOR_TMP_MARGE)
            End If

        End If

        'Procedure IXVINOR_SDOne_Marge
        strObjetCode = "IXVINOR_SDOne_Marge"
        If ForceInstall And ProcedureExists(ADOcnSBO, SBOcomp.CompanyDB, strObjetCode, SBOcomp.DbServerType) Then
            DropProcedure(ADOcnSBO, SBOcomp.CompanyDB, strObjetCode, SBOcomp.DbServerType)
        End If
        If Not ProcedureExists(ADOcnSBO, SBOcomp.CompanyDB, strObjetCode, SBOcomp.DbServerType) Then
            ADOcnSBO.Execute(strCreateProcedureSDONEMarge)
        End If

        'Vue IXVINOR_ListeDoc_Dossier
        strObjetCode = "IXVINOR_ListeDoc_Dossier"
        If ForceInstall And ViewExists(ADOcnSBO, SBOcomp.CompanyDB, strObjetCode, SBOcomp.DbServerType) Then
            DropView(ADOcnSBO, SBOcomp.CompanyDB, strObjetCode, SBOcomp.DbServerType)
        End If
        If Not ViewExists(ADOcnSBO, SBOcomp.CompanyDB, strObjetCode, SBOcomp.DbServerType) Then
            ADOcnSBO.Execute(My.Resources.resSQL_HANA.CreateViewListeDocDossier)
        End If

        'Vue IXVINOR_Saisie_Dossiers
        strObjetCode = "IXVINOR_Saisie_Dossiers"
        If ForceInstall And ViewExists(ADOcnSBO, SBOcomp.CompanyDB, strObjetCode, SBOcomp.DbServerType) Then
            DropView(ADOcnSBO, SBOcomp.CompanyDB, strObjetCode, SBOcomp.DbServerType)
        End If
        If Not ViewExists(ADOcnSBO, SBOcomp.CompanyDB, strObjetCode, SBOcomp.DbServerType) Then
            ADOcnSBO.Execute(strCreateViewSaisiesDossiers)
        End If

        'Function IXVINOR_SDOne_ReqTimeLine
        strObjetCode = "IXVINOR_SDOne_ReqTimeLine"
        If ForceInstall And FunctionExists(ADOcnSBO, SBOcomp.CompanyDB, strObjetCode, SBOcomp.DbServerType) Then
            DropFunction(ADOcnSBO, SBOcomp.CompanyDB, strObjetCode, SBOcomp.DbServerType)
        End If
        If Not FunctionExists(ADOcnSBO, SBOcomp.CompanyDB, strObjetCode, SBOcomp.DbServerType) Then
            ADOcnSBO.Execute(strCreateFunctionTimeLine)
        End If

        'Function fn_SD1_AssValidationCmd_MsgRestrictions (RESTRICTION SUR LES DEMANDES DE REMBOURSEMENT LORS D'UNE VALIDATION DE COMMANDE)
        strObjetCode = "OPT1_fn_SD1_AssValidationCmd_MsgRestrictions"
        If ForceInstall And FunctionExists(ADOcnSBO, SBOcomp.CompanyDB, strObjetCode, SBOcomp.DbServerType) Then
            DropFunction(ADOcnSBO, SBOcomp.CompanyDB, strObjetCode, SBOcomp.DbServerType)
        End If
        If Not FunctionExists(ADOcnSBO, SBOcomp.CompanyDB, strObjetCode, SBOcomp.DbServerType) Then

            ADOcnSBO.Execute(strCreateFunctionAssValidationCmd_MsgRestrictions)
        End If
    End Sub

    ''' <summary>
    ''' Builds the post-update procedure for business partners, and on each call either replaces it
    ''' (HANA: drop then create) or redefines it (SQL Server: ALTER or CREATE). ASSVC_RECODZU is
    ''' read as a comma-separated list of "table.column" entries. Each valid entry adds an UPDATE
    ''' that swaps the prospect code for the new CardCode in that column.
    ''' </summary>
    Private Sub SQLInstall_spPostUpdateClient()
        Dim strCode As String = "IXVINOR_SD1_SP_PostUpdateClient"
        Dim strQuery As String = ""

        If SBOTools.IsB1HVersion Then
            If SBOTools.SQL_ObjectExist(strCode, IXVINOR_SBOClass.SBOTools.Sql_Object_Type.SqlSProcedure) Then
                DropProcedure(ADOcnSBO, SBOcomp.CompanyDB, strCode, SBOcomp.DbServerType)
            End If
            strQuery = My.Resources.resSQL_HANA.CreateProcPostUpdateClient
            ' With no entries, the $[UPDForZUs] placeholder in the HANA script is removed so the
            ' script has no extra updates.
            If ASSVC_RECODZU = "" Then
                strQuery = strQuery.Replace("$[UPDForZUs]", "")
            Else
                Dim lstCMD() As String = ASSVC_RECODZU.Split(",")
                Dim strUpdStruct = ""
                For Each strCmd In lstCMD
                    ' An entry is kept only if it is non-blank and splits on "." into exactly two
                    ' non-blank parts. For example, " ORDR.CardCode " is kept, while "ORDR",
                    ' "A.B.C" and "ORDR." are silently skipped.
                    If Not strCmd.Trim = "" AndAlso strCmd.Split(".").Length = 2 AndAlso Not strCmd.Split(".")(0).Trim = "" AndAlso Not strCmd.Split(".")(1).Trim = "" Then
                        ' The HANA form refers to procedure variables with a colon prefix
                        ' (:CodeProspect). The generated lines are inserted in place of the
                        ' placeholder.
                        strUpdStruct &= vbTab & vbTab & "    UPDATE " & strCmd.Split(".")(0).Trim & " " &
                            "SET " & strCmd.Split(".")(1).Trim & " = :list_of_cols_val_tab_del " &
                            "WHERE " & strCmd.Split(".")(1).Trim & " = :CodeProspect " & vbNewLine
                    End If
                Next
                strQuery = strQuery.Replace("$[UPDForZUs]", strUpdStruct)
            End If
            ADOcnSBO.Execute(strQuery)
        Else
            ' On SQL Server, the procedure is never dropped: ALTER redefines it when it exists,
            ' and CREATE is used otherwise.
            If SBOTools.SQL_ObjectExist(strCode, IXVINOR_SBOClass.SBOTools.Sql_Object_Type.SqlSProcedure) Then
                strQuery = "ALTER "
            Else
                strQuery = "CREATE "
            End If
            ' The generated body acts only when @object_type is '2'. It reads CardType and the
            ' prospect code (null becomes '') for the affected CardCode. For type 'L' on add or
            ' update, it copies CardCode into U_IXVINOR_SD1_PRPCODE. For type 'C' on add or update
            ' with a non-empty prospect code, it opens a block. Chr(39) closes the literal so that
            ' the test reads <>''.
            strQuery &= "PROCEDURE " & strCode & "(@object_type  nvarchar(20), @transaction_type nvarchar(1),@list_of_cols_val_tab_del nvarchar(255)) AS " & vbNewLine &
                "BEGIN " & vbNewLine &
                " ---  ************** Cette procédure est autogénérée par SD-One ***************** " & vbNewLine &
                " ---  Les modifications seronts écrasées à chaque redémarrage de l'add-on en manager " & vbNewLine &
                "    DECLARE @TypePart as nchar(1) " & vbNewLine &
                "    DECLARE @CodeProspect as nvarchar(15) " & vbNewLine &
                "    IF @object_type = '2'" & vbNewLine &
                "    BEGIN" & vbNewLine &
                vbTab & "    SELECT @TypePart = CardType , @CodeProspect = isnull(U_IXVINOR_SD1_PRPCODE,'') from OCRD where CardCode = @list_of_cols_val_tab_del " & vbNewLine &
                vbTab & "    If @TypePart = 'L' and @transaction_type in ('A','U')  " & vbNewLine &
                vbTab & "    " & vbTab & "UPDATE OCRD SET U_IXVINOR_SD1_PRPCODE= CardCode where CardCode = @list_of_cols_val_tab_del " & vbNewLine &
                vbTab & "    IF @TypePart = 'C' and @CodeProspect <>'" & Chr(39) & " and @transaction_type in ('A','U') " & vbNewLine &
                vbTab & "    begin  " & vbNewLine
            ' These lines go inside the type-'C' block. For example, the entry "ORDR.CardCode"
            ' produces "UPDATE ORDR SET CardCode= @list_of_cols_val_tab_del where CardCode =
            ' @CodeProspect". This moves rows still carrying the prospect code over to the new
            ' customer code.
            If Not ASSVC_RECODZU = "" Then
                Dim lstCMD() As String = ASSVC_RECODZU.Split(",")
                For Each strCmd In lstCMD
                    If Not strCmd.Trim = "" AndAlso strCmd.Split(".").Length = 2 AndAlso Not strCmd.Split(".")(0).Trim = "" AndAlso Not strCmd.Split(".")(1).Trim = "" Then
                        strQuery &= vbTab & vbTab & "    UPDATE " & strCmd.Split(".")(0).Trim & " " &
                            "SET " & strCmd.Split(".")(1).Trim & "= @list_of_cols_val_tab_del where " & strCmd.Split(".")(1).Trim & " = @CodeProspect " & vbNewLine
                    End If
                Next
            End If
            ' Clearing U_IXVINOR_SD1_PRPCODE comes last in the block. The custom updates above use
            ' @CodeProspect, which was read before this step. The closing lines end the 'C' block,
            ' the object-type block and the procedure.
            strQuery &= vbTab & vbTab & "    UPDATE OCRD SET U_IXVINOR_SD1_PRPCODE= null where CardCode = @list_of_cols_val_tab_del " & vbNewLine &
                vbTab & "    end " & vbNewLine &
                "    END" & vbNewLine &
                "END "
            ADOcnSBO.Execute(strQuery)
        End If
        strQuery = Nothing
    End Sub
#End Region

#Region "FieldSize functions"
    ''' <summary>
    ''' Each size is read from the database schema at the time of the call, so the fields reflect
    ''' the current column definitions, including any enlarged ones.
    ''' </summary>
    Private Sub LoadFieldSize()
        SizeOfCodeTU = ColumnSize(ADOcnSBO, SBOcomp.CompanyDB, "@IXVINOR_DOSSIER", "Code", SBOcomp.DbServerType)
        SizeOfCardCode = ColumnSize(ADOcnSBO, SBOcomp.CompanyDB, "OCRD", "CardCode", SBOcomp.DbServerType)
        SizeOfProject = ColumnSize(ADOcnSBO, SBOcomp.CompanyDB, "OPRJ", "PrjCode", SBOcomp.DbServerType)
        SizeOfAdresse = ColumnSize(ADOcnSBO, SBOcomp.CompanyDB, "CRD1", "Address", SBOcomp.DbServerType)
        SizeOfContacts = ColumnSize(ADOcnSBO, SBOcomp.CompanyDB, "OCPR", "Name", SBOcomp.DbServerType)
    End Sub
#End Region

#Region "Maintenance functions"
    ''' <summary>
    ''' Only grows a field; it never shrinks one. For example, with a current size of 20 and pSize
    ''' 50, it calls SBOTools.ResizeUDF and returns True. With a current size of 50 and pSize 30, it
    ''' returns False and changes nothing. A non-zero result from the resize is reported through
    ''' Fatal with the company's last error text.
    ''' </summary>
    Private Function ResizeUDF(ByVal pTableName As String, ByVal pUDFName As String, ByVal pSize As Integer) As Boolean
        If SBOTools.GetUDFSize(pTableName, pUDFName) < pSize Then
            If SBOTools.ResizeUDF(pTableName, pUDFName, pSize) <> 0 Then
                Fatal("Impossible de modifier la taille du champ '" & pUDFName & "' pour la table '" & pTableName & "' : " & SBOcomp.GetLastErrorDescription)
            End If
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns False without any call when the table does not exist. Otherwise it removes the
    ''' table, and a non-zero result is reported through Fatal with the company's last error text.
    ''' </summary>
    Private Function RemoveUDT(ByVal pTableName As String) As Boolean
        If SBOTools.UDTExists(pTableName) Then
            If SBOTools.RemoveUDT(pTableName) <> 0 Then
                Fatal("Impossible de supprimer la table '" & pTableName & "' : " & SBOcomp.GetLastErrorDescription)
            End If
            Return True
        Else
            Return False
        End If
    End Function

#End Region

End Module
