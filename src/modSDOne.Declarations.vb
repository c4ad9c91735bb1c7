' Holds the add-on's shared connection objects and builds the SQL scripts it installs in the
' company database. Most script properties pick a HANA or MSSQL variant by SBOTools.IsB1HVersion,
' taking the text from embedded resources or from files in the executable's folder. Some of them
' also fill placeholders from clsParamGeneraux settings. The table routines run their scripts
' through ADOcnSBO, so SBOcomp, SBOTools and ADOcnSBO must be set before any of this code runs.
' SaveColPreference separately writes a grid's current column layout back as the user's form
' preferences.
Option Explicit On
Imports IXVINOR_ClassLib.ClassGeneric
Imports IXVINOR_ClassLib.Objets
Imports IXVINOR_SBOClass
Imports SAPbouiCOM
Imports SAPbobsCOM
Imports System.Data.SqlClient
Imports System.IO
Imports System.Linq
Imports IXVINOR_ClassLib
Imports SD_One_Tools

Module modSDOne
    ''' <summary>
    ''' DI company used here for the preferences service, the user signature and the version
    ''' thresholds that choose scripts and tables.
    ''' </summary>
    Public SBOcomp As SAPbobsCOM.Company
    Public WithEvents SBOapp As SAPbouiCOM.Application
    Public SBOforms As SAPbouiCOM.Forms
    ''' <summary>
    ''' Its IsB1HVersion flag selects the HANA or MSSQL branch in nearly every property below.
    ''' </summary>
    Public SBOTools As IXVINOR_SBOClass.SBOTools

    'Connexion SQL native
    Public ADOcnSBO As ADODB.Connection

    ''' <summary>
    ''' After a confirmation prompt, copies each column of grid ItemUid on form pformUID (unique ID,
    ''' width, visibility, editability) into the current user's column preferences for that form
    ''' type and saves them. Existing entries for ItemUid are reused in order, and more are appended
    ''' when there are too few.
    ''' </summary>
    Public Sub SaveColPreference(pformUID As String, ItemUid As String)
        Dim oFormPrefService As SAPbobsCOM.FormPreferencesService
        Dim oColsPrefs As SAPbobsCOM.ColumnsPreferences
        Dim oColsPrefsParams As SAPbobsCOM.ColumnsPreferencesParams
        ' The item is fetched and cast to Grid before the prompt, so a wrong form, item or item
        ' type fails even if the user would decline.
        Dim oGrid As SAPbouiCOM.Grid = SBOforms.Item(pformUID).Items.Item(ItemUid).Specific

        ' MessageBox returns the 1-based index of the pressed button, so only Non (2) cancels the
        ' update.
        If SBOapp.MessageBox("Mise à jour de " & ItemUid & " ?", 1, "Oui", "Non", "") <> 2 Then
            oFormPrefService = SBOcomp.GetCompanyService().GetBusinessService(SAPbobsCOM.ServiceTypes.FormPreferencesService)
            oColsPrefsParams = oFormPrefService.GetDataInterface(SAPbobsCOM.FormPreferencesServiceDataInterfaces.fpsdiColumnsPreferencesParams)
            ' Preferences are keyed by form type and user signature, so they apply to every open
            ' instance of this form type for this user.
            oColsPrefsParams.FormID = SBOforms.Item(pformUID).TypeEx
            oColsPrefsParams.User = SBOcomp.UserSignature
            oColsPrefs = oFormPrefService.GetColumnsPreferences(oColsPrefsParams)

            Dim iCol As Integer
            Dim iPref As Integer = 0

            For iCol = 0 To oGrid.Columns.Count - 1
                ' Each grid column takes the next preference entry for ItemUid, scanning from just
                ' after the last entry written. When the scan passes the last entry, a new entry
                ' is appended and used instead.
                Do While iPref < oColsPrefs.Count AndAlso oColsPrefs.Item(iPref).ItemNumber <> ItemUid
                    iPref += 1
                Loop
                ' Example: a grid of 3 columns with entries for ItemUid only at positions 4 and 7.
                ' Columns 0 and 1 overwrite entries 4 and 7, the scan from 8 finds nothing, and
                ' column 2 gets a new entry appended at the end.
                If Not (iPref < oColsPrefs.Count) Then
                    oColsPrefs.Add()
                    iPref = oColsPrefs.Count - 1
                End If

                oColsPrefs.Item(iPref).Column = oGrid.Columns.Item(iCol).UniqueID
                oColsPrefs.Item(iPref).ItemNumber = ItemUid
                ' ItemNumber and FormID are set on reused entries too, so an appended entry is
                ' fully keyed before saving.
                oColsPrefs.Item(iPref).FormID = SBOforms.Item(pformUID).TypeEx
                oColsPrefs.Item(iPref).Width = oGrid.Columns.Item(iCol).Width
                If oGrid.Columns.Item(iCol).Visible Then
                    oColsPrefs.Item(iPref).VisibleInForm = SAPbobsCOM.BoYesNoEnum.tYES
                Else
                    oColsPrefs.Item(iPref).VisibleInForm = SAPbobsCOM.BoYesNoEnum.tNO
                End If
                oColsPrefs.Item(iPref).User = SBOcomp.UserSignature
                If oGrid.Columns.Item(iCol).Editable Then
                    oColsPrefs.Item(iPref).EditableInForm = SAPbobsCOM.BoYesNoEnum.tYES
                Else
                    oColsPrefs.Item(iPref).EditableInForm = SAPbobsCOM.BoYesNoEnum.tNO
                End If
                ' Moving past the entry just written stops the next column from matching it again.
                iPref += 1
            Next

            ' Writes the collection as XML to test.xml in the user's temp folder before the
            ' update, replacing any earlier copy.
            oColsPrefs.ToXMLFile(Path.Combine(Path.GetTempPath(), "test.xml"))
            ' Saves the whole collection, including entries for other items that were read and
            ' left unchanged.
            oFormPrefService.UpdateColumnsPreferences(oColsPrefsParams, oColsPrefs)
        End If
    End Sub

#Region "Ajout MSSQL/SAPHANA"

    ''' <summary>
    ''' On MSSQL the script is read at each access from IXVINOR_SDOne_ValConso.sql beside the
    ''' executable, so that file must be deployed with the add-on.
    ''' </summary>
    Private ReadOnly Property strCreateFunctionValConso As String
        Get
            Dim lstrRet As String
            If SBOTools.IsB1HVersion Then
                lstrRet = My.Resources.resSQL_HANA.CreateFuncValConso
            Else
                Dim srFichier As New StreamReader(System.Windows.Forms.Application.StartupPath & "\IXVINOR_SDOne_ValConso.sql")
                Dim lstrSQL As String = srFichier.ReadToEnd
                srFichier.Close()
                lstrRet = lstrSQL
            End If
            Return lstrRet
        End Get
    End Property

    Private ReadOnly Property strCreateFunctionFretsForVentilation As String
        Get
            Dim lstrRet As String
            If SBOTools.IsB1HVersion Then
                lstrRet = My.Resources.resSQL_HANA.CreateFuncFretsForVentilation
            Else
                lstrRet = My.Resources.resSQL_MSSQL.CreateFuncFretsForVentilation
            End If
            Return lstrRet
        End Get
    End Property

    ''' <summary>
    ''' Always returns the MSSQL resource, whatever IsB1HVersion says.
    ''' </summary>
    Private ReadOnly Property strCreateTableSDOne_VentilationFret_Params As String
        Get
            Return My.Resources.resSQL_MSSQL.CreateTableSDOne_VentilationFret_Params
        End Get
    End Property

    Private ReadOnly Property strCreateProcedureOPT1_SD1_spTransactionNotification As String
        Get
            Dim lstrRet As String
            If SBOTools.IsB1HVersion Then
                lstrRet = My.Resources.resSQL_HANA.CreateProcOPT1_SD1_spTransactionNotification
            Else
                lstrRet = My.Resources.resSQL_MSSQL.CreateProcOPT1_SD1_spTransactionNotification
            End If
            Return lstrRet
        End Get
    End Property

    Private ReadOnly Property strCreateProcedureOPT1_SD1_spInitVentilationFret As String
        Get
            Dim lstrRet As String
            If SBOTools.IsB1HVersion Then
                lstrRet = My.Resources.resSQL_HANA.CreateProcOPT1_SD1_spInitVentilationFret
            Else
                lstrRet = My.Resources.resSQL_MSSQL.CreateProcOPT1_SD1_spInitVentilationFret
            End If
            Return lstrRet
        End Get
    End Property

    Private ReadOnly Property strCreateProcPrepareVentilation As String
        Get
            Dim lstrRet As String
            If SBOTools.IsB1HVersion Then
                lstrRet = My.Resources.resSQL_HANA.CreateProcOPT1_SD1_spPrepareVentilationFret
            Else
                lstrRet = My.Resources.resSQL_MSSQL.CreateProcOPT1_SD1_spPrepareVentilationFret
            End If
            Return lstrRet
        End Get
    End Property

    ''' <summary>
    ''' Only MSSQL gets a script, read from IXVINOR_VentileFrets.sql; on HANA the property returns
    ''' an empty string.
    ''' </summary>
    Private ReadOnly Property strCreateFunctionVentileFrets As String
        Get
            Dim lstrRet As String
            If Not SBOTools.IsB1HVersion Then
                Dim srFichier As New StreamReader(System.Windows.Forms.Application.StartupPath & "\IXVINOR_VentileFrets.sql")
                Dim lstrSQL As String = srFichier.ReadToEnd
                srFichier.Close()
                lstrRet = lstrSQL
            Else
                lstrRet = String.Empty
            End If
            Return lstrRet
        End Get
    End Property

    ''' <summary>
    ''' Picks a query file by database type and company version, testing the thresholds from highest
    ''' down so the first match wins. It then fills the T0.$[SPECREGR] placeholder. Example: with
    ''' SpecRegrZU set, the placeholder becomes T0."U_" plus the cleaned name; when it is empty, an
    ''' empty NVARCHAR(100) literal keeps the column in the result.
    ''' </summary>
    Private ReadOnly Property strCreateFunctionGetDossiersDoc As String
        Get
            Dim lstrRet As String
            Dim srFichier As StreamReader = Nothing
            If SBOTools.IsB1HVersion Then
                If SBOcomp.Version >= "1000000" Then
                    srFichier = New StreamReader(System.Windows.Forms.Application.StartupPath & "\IXVINOR_ListeDoc_Dossier_HANA10.txt")
                ElseIf SBOcomp.Version >= "930000" Then
                    srFichier = New StreamReader(System.Windows.Forms.Application.StartupPath & "\IXVINOR_ListeDoc_Dossier_HANA9_3.txt")
                ElseIf SBOcomp.Version >= "881000" Then
                    srFichier = New StreamReader(System.Windows.Forms.Application.StartupPath & "\IXVINOR_ListeDoc_Dossier_HANA.txt")
                End If
            ElseIf SBOcomp.Version >= "1000000" Then
                srFichier = New StreamReader(System.Windows.Forms.Application.StartupPath & "\IXVINOR_ListeDoc_Dossier10.txt")
            ElseIf SBOcomp.Version >= "930000" Then
                srFichier = New StreamReader(System.Windows.Forms.Application.StartupPath & "\IXVINOR_ListeDoc_Dossier9_3.txt")
            ElseIf SBOcomp.Version >= "881000" Then
                srFichier = New StreamReader(System.Windows.Forms.Application.StartupPath & "\IXVINOR_ListeDoc_Dossier8_81.txt")
            Else
                srFichier = New StreamReader(System.Windows.Forms.Application.StartupPath & "\IXVINOR_ListeDoc_Dossier.txt")
            End If
            Dim lstrSQL As String = srFichier.ReadToEnd
            srFichier.Close()
            Dim lstrZU As String = clsParamGeneraux.SpecRegrZU
            If lstrZU <> "" Then
                lstrRet = lstrSQL.Replace("T0.$[SPECREGR]", "T0.""U_" & Objets.StrClean(lstrZU, False) & """")
            Else
                lstrRet = lstrSQL.Replace("T0.$[SPECREGR]", "CAST('' AS NVARCHAR(100))")
            End If
            Return lstrRet
        End Get
    End Property

    Private ReadOnly Property strCreateTableSDONEMarge As String
        Get
            Dim lstrRet As String
            If SBOTools.IsB1HVersion Then
                lstrRet = My.Resources.resSQL_HANA.CreateTableSDONEMarge
            Else
                lstrRet = My.Resources.resSQL_MSSQL.CreateTableSDONEMarge
            End If
            Return lstrRet
        End Get
    End Property

    ''' <summary>
    ''' Loads the margin procedure, for HANA from resources and for MSSQL from
    ''' IXVINOR_SDONE_MARGE.sql. When both SpecRegrZU and SpecRegrSQL are set, it replaces the --SQL
    ''' DESC AREA-- marker with an update on #TMP_MARGE. That update swaps each SpecificRegr value
    ''' for the description the SpecRegrSQL query returns, joined on its Value column.
    ''' </summary>
    Private ReadOnly Property strCreateProcedureSDONEMarge As String
        Get
            Dim lstrRet As String = ""
            If SBOTools.IsB1HVersion Then
                lstrRet = My.Resources.resSQL_HANA.CreateProcSDONEMarge
            Else
                Dim srFichier As New StreamReader(System.Windows.Forms.Application.StartupPath & "\IXVINOR_SDONE_MARGE.sql")
                lstrRet = srFichier.ReadToEnd
                srFichier.Close()
            End If
            Dim lstrSpecSQL As String = clsParamGeneraux.SpecRegrSQL
            ' If either setting is empty, the marker stays in place as an SQL line comment and the
            ' procedure runs without that step.
            If clsParamGeneraux.SpecRegrZU <> "" AndAlso lstrSpecSQL <> "" Then
                If SBOTools.IsB1HVersion Then
                    ' The HANA form quotes column names and ends with a semicolon; the MSSQL form
                    ' names #TMP_MARGE as the update target and leaves names unquoted.
                    lstrRet = lstrRet.Replace("--SQL DESC AREA--", "Update T0 Set ""SpecificRegr""=V.""description"" " & vbCrLf & "From #TMP_MARGE  T0 inner join (" & lstrSpecSQL & ") V on T0.""SpecificRegr""=V.""Value""; ")
                Else
                    lstrRet = lstrRet.Replace("--SQL DESC AREA--", "Update #TMP_MARGE Set SpecificRegr=V.description " & vbCrLf & "From #TMP_MARGE  T0 inner join (" & lstrSpecSQL & ") V on T0.SpecificRegr=V.Value ")
                End If
            End If
            Return lstrRet
        End Get
    End Property

    Private ReadOnly Property strCreateProcedureIXVINOR_SD1_spPrepareListeDocDossier As String
        Get
            Dim lstrRet As String
            If SBOTools.IsB1HVersion Then
                lstrRet = My.Resources.resSQL_HANA.CreateProcIXVINOR_SD1_spPrepareListeDocDossier
            Else
                lstrRet = My.Resources.resSQL_MSSQL.CreateProcIXVINOR_SD1_spPrepareListeDocDossier
            End If
            Return lstrRet
        End Get
    End Property

    ''' <summary>
    ''' Builds the view over each document type's header and line tables. Every table listed must
    ''' have ObjType, DocEntry and U_IXVINOR_Dossier columns.
    ''' </summary>
    Private ReadOnly Property strCreateViewSaisiesDossiers As String
        Get
            ' Each three-letter suffix X stands for header table OX and line table X1. Suffixes
            ' inside version checks are added only when the company version reaches that
            ' threshold.
            Dim colTables As New Collection
            colTables.Add("QUT")
            colTables.Add("RDR")
            colTables.Add("DLN")
            colTables.Add("INV")
            colTables.Add("RIN")
            colTables.Add("RDN")
            colTables.Add("DPO")
            If SBOcomp.Version >= "881000" Then
                colTables.Add("PQT")
            End If
            colTables.Add("POR")
            colTables.Add("PDN")
            colTables.Add("PCH")
            colTables.Add("RPC")
            colTables.Add("RPD")
            colTables.Add("DPI")
            colTables.Add("IGN")
            colTables.Add("IGE")
            colTables.Add("WTR")
            If SBOcomp.Version >= "930000" Then
                colTables.Add("PRQ")
            End If
            If SBOcomp.Version >= "930000" Then
                colTables.Add("PRR")
            End If
            If SBOcomp.Version >= "930000" Then
                colTables.Add("RRR")
            End If

            Dim lstrTag As String = "{{TableName}}"
            ' Every generated SELECT ends in UNION ALL, so all the table selects chain together,
            ' and the final OCLG select closes the union without one. Example: suffix RDR adds a
            ' SELECT from ORDR and one from RDR1, each followed by UNION ALL.
            Dim lstrSelect As String = "SELECT ""ObjType"", ""DocEntry"", ""U_IXVINOR_Dossier"" FROM " & lstrTag & " UNION ALL " & vbCrLf
            Dim lstrRet As String = "CREATE VIEW ""IXVINOR_Saisie_Dossiers"" AS " & vbCrLf
            For Each lstrTable As String In colTables
                lstrRet &= lstrSelect.Replace(lstrTag, "O" & lstrTable)
                lstrRet &= lstrSelect.Replace(lstrTag, lstrTable & "1")
            Next
            lstrRet &= lstrSelect.Replace(lstrTag, "ORCT")
            lstrRet &= lstrSelect.Replace(lstrTag, "OVPM")
            ' OCLG rows get the literal ObjType '33' and put ClgCode in the DocEntry position, so
            ' they match the three-column shape of the other selects.
            lstrRet &= "SELECT '33', ""ClgCode"",  ""U_IXVINOR_Dossier"" FROM OCLG"
            Return lstrRet
        End Get
    End Property

    ''' <summary>
    ''' On MSSQL the script comes from IXVINOR_SDOne_ReqTimeLine.sql beside the executable; on HANA
    ''' it comes from resources.
    ''' </summary>
    Private ReadOnly Property strCreateFunctionTimeLine As String
        Get
            Dim lstrRet As String
            If SBOTools.IsB1HVersion Then
                lstrRet = My.Resources.resSQL_HANA.CreateFuncReqTimeLine
            Else
                Dim srFichier As New StreamReader(System.Windows.Forms.Application.StartupPath & "\IXVINOR_SDOne_ReqTimeLine.sql")
                Dim lstrSQL As String = srFichier.ReadToEnd
                srFichier.Close()
                lstrRet = lstrSQL
            End If
            Return lstrRet
        End Get
    End Property

    Private ReadOnly Property strCreateFunctionAssValidationCmd_MsgRestrictions As String
        Get
            Dim lstrRet As String
            If SBOTools.IsB1HVersion Then
                lstrRet = My.Resources.resSQL_HANA.CreateFuncAssValidationCmd_MsgRestrictions
            Else
                lstrRet = My.Resources.resSQL_MSSQL.CreateFuncAssValidationCmd_MsgRestrictions
            End If
            Return lstrRet
        End Get
    End Property

#Region "TMP Tables"
    ''' <summary>
    ''' Uses the HANA resource scripts whatever the database type. The index script is run one line
    ''' at a time, so each of its lines must hold one complete statement.
    ''' </summary>
    Private Sub CreateTableIXVINOR_SD1_ListeDocs()
        'Table listant les Documents
        ADOcnSBO.Execute(My.Resources.resSQL_HANA.CreateTableIXVINOR_SD1_ListeDocs, Options:=ADODB.ExecuteOptionEnum.adOptionUnspecified)

        Dim srIndexes As New StringReader(My.Resources.resSQL_HANA.CreateIndexIXVINOR_SD1_ListeDocs)
        Dim lstrCommande As String
        lstrCommande = srIndexes.ReadLine
        ' ReadLine returns Nothing only at the end of the text, so blank lines are also passed to
        ' Execute.
        While lstrCommande IsNot Nothing
            ADOcnSBO.Execute(lstrCommande, Options:=ADODB.ExecuteOptionEnum.adOptionUnspecified)
            lstrCommande = srIndexes.ReadLine
        End While
    End Sub
#End Region

#Region "Frets"
    ''' <summary>
    ''' Creates the freight table and then its primary key from the HANA resources on either
    ''' database; the key script needs the table to exist first. The ObjType index is added only
    ''' when IsB1HVersion is False.
    ''' </summary>
    Private Sub CreateTableSDOne_VentilationFret()

        ADOcnSBO.Execute(My.Resources.resSQL_HANA.CreateTableSDOne_VentilationFret, Options:=ADODB.ExecuteOptionEnum.adOptionUnspecified)

        ADOcnSBO.Execute(My.Resources.resSQL_HANA.CreateTableSDOne_VentilationFret_PK, Options:=ADODB.ExecuteOptionEnum.adOptionUnspecified)

        If SBOTools.IsB1HVersion = False Then
            ADOcnSBO.Execute(My.Resources.resSQL_MSSQL.CreateIndexSDOne_VentilationFret_ObjType, Options:=ADODB.ExecuteOptionEnum.adOptionUnspecified)
        End If
    End Sub
#End Region

#End Region

End Module
