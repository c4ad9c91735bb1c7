' Builds a print submenu from the configured Crystal reports and runs those reports on their own
' STA threads. InitSubMenuPrint checks rights and the report folder, loads the shared Crystal
' tools, and stores each reachable report's file and parameter file in shared tables keyed by
' report code. MenuEvents maps a clicked entry back to its code and passes the file names to
' FrmParamEtat_load. That method reads the report's parameters and either prints at once or opens
' a form to ask for them. Print logs on, binds parameter values and previews, and InitRoutes uses
' it in Init mode to open every report in the background. The shared tables and tools are only
' filled by InitSubMenuPrint, so it must run before the other methods.
Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Imports SD_One_Tools
Imports SD_One_Tools.clsSDImpr
Imports System.IO
Imports System.Threading
Imports IXVINOR_SBOClass
Imports IXVINOR_SBOClass.SBOTools
Imports IXVINOR_SBOClass.SBOFormTools
Imports IXVINOR_SBOClass.SBOObjectTools
Imports IXVINOR_CrystalInterface.ICrystalDefinition
Imports SD_One_Tools.clsParamGeneraux

Public Class ClsImpressions
    ''' <summary>
    ''' Report code to report file name, holding only reports whose file existed when the menu was
    ''' built.
    ''' </summary>
    Private Shared ImpressionList As New System.Collections.Hashtable
    ''' <summary>
    ''' Report code to parameter file name, with the same keys as ImpressionList.
    ''' </summary>
    Private Shared ImpressionParams As New System.Collections.Hashtable
    ''' <summary>
    ''' Crystal tools shared by all instances, loaded in InitSubMenuPrint only when at least one
    ''' report is configured.
    ''' </summary>
    Private Shared ImpressionTools As IXVINOR_CrystalInterface.ICrystalDefinition
    ''' <summary>
    ''' Full path of the report that Print opens.
    ''' </summary>
    Public Rpt As String
    ''' <summary>
    ''' Parameter name to value for Print. Names the report lacks are ignored.
    ''' </summary>
    Public Params As New Hashtable
    ''' <summary>
    ''' When True, Print binds the parameters but returns before preview and shows no error.
    ''' </summary>
    Public Init As Boolean = False
    ''' <summary>
    ''' When True, Print also gives a default to each report parameter that is missing from Params.
    ''' </summary>
    Public setAllParams As Boolean = True

    ''' <summary>
    ''' Returns the menu XML for the "Etats" folder and one entry per available report, or an empty
    ''' string when the user lacks the right, the folder is unreachable, no report file exists or an
    ''' error is caught.
    ''' </summary>
    Public Shared Function InitSubMenuPrint() As String
        Try
            If SBOTools.HasAuth("IXVINOR_Impression") = "N" Then Return ""
            Dim ItemSubMenuPrint As String = _
                 "  <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_SD-One_Main"" " & _
                 "String=""Etats"" Type=""2"" UniqueID=""IXVINOR_SD-One_Print""></Menu>"

            Dim CheminRPT As String = clsParamGeneraux.CheminRPT
            ' An empty or missing report folder turns off all printing, not just single reports.
            If CheminRPT = "" OrElse Not System.IO.Directory.Exists(CheminRPT) Then
                SetStatusBarMessage("Le répertoire des états n'est pas accessible. Les impressions sont désactivées.", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                SBOapp.MessageBox("Le répertoire des états n'est pas accessible. Modifier les paramètres généraux puis relancer l'add-on." & vbCrLf & _
                                  CheminRPT)
                Return ""
            End If

            Dim oImpr As Dictionary(Of String, clsSDImpr) = get_SDImpressions(True, True, True)

            Dim ImprBreak As Boolean = False
            ' The Crystal runtime is only needed when reports are configured. Without it the
            ' add-on stops through Fatal.
            If oImpr.Count > 0 Then
                ImpressionTools = IXVINOR_CrystalTools.Tools.getCrystalTools("SD-One")
                If ImpressionTools Is Nothing Then Fatal("Aucun runtime crystal report installé. Contacter votre intégrateur SAP Business One")
            End If

            For Each RPT As clsSDImpr In oImpr.Values
                ' A missing report file is skipped with a status bar warning. The flag makes one
                ' message box appear after the loop instead of one per report.
                If Not System.IO.File.Exists(CheminRPT & "\" & RPT.RptFile) Then
                    StatusBarSetText("L'état """ & CheminRPT & "\" & RPT.RptFile & """ n'est pas accessible. ", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Warning)
                    ImprBreak = True
                    Continue For
                End If
                ' Hashtable.Add rejects a code that is already present, so a second call throws
                ' and the Catch returns an empty menu.
                ImpressionList.Add(RPT.Code, RPT.RptFile)
                ImpressionParams.Add(RPT.Code, RPT.ParamFile)
                ' The menu UID is the prefix plus the code, e.g. code "12" gives
                ' "IXVINOR_SD_PRINT12"; MenuEvents rebuilds it the same way.
                ItemSubMenuPrint += _
                         "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_SD-One_Print"" " & _
                         "String=""" & RPT.MenuName & """ Type=""1"" UniqueID=""IXVINOR_SD_PRINT" & RPT.Code & """></Menu>"
            Next
            If ImprBreak Then SBOapp.MessageBox("Attention, certaines impressions paramétrées sont désactivées car les fichiers états ne sont pas accessibles. Verifier les paramètres généraux puis relancer SD-One")
            ' When every report was skipped, the parent "Etats" folder is dropped too.
            If ImpressionList.Count = 0 Then ItemSubMenuPrint = ""
            Return ItemSubMenuPrint

        Catch ex As Exception
            LogError("ClsImpressions.InitSubMenuPrint", ex, "")
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Opens each configured report once on its own thread with Init set. Print then loads the
    ''' report and binds its parameters, but returns before preview and ignores errors. The threads
    ''' are not joined and run alongside each other.
    ''' </summary>
    Public Shared Sub InitRoutes()
        Try

            Dim CheminRPT As String = clsParamGeneraux.CheminRPT
            If CheminRPT = "" Then Exit Sub
            Dim oImpr As Dictionary(Of String, clsSDImpr) = get_SDImpressions(True, False, False)

            For Each RPT As clsSDImpr In oImpr.Values
                Dim iPrint As New ClsImpressions
                iPrint.Rpt = CheminRPT & "\" & RPT.RptFile
                iPrint.Init = True
                Dim th1 As New Thread(AddressOf iPrint.Print)
                ' The apartment state must be set before Start, because .NET cannot change it once
                ' the thread runs.
                th1.SetApartmentState(ApartmentState.STA)
                th1.Start()
            Next

        Catch ex As Exception
            LogError("ClsImpressions.InitRoutes", ex, "")
        End Try
    End Sub

    Public Shared Sub MenuEvents(ByVal pEvent As SAPbouiCOM.MenuEvent, _
                              ByRef pbubbleEvents As Boolean)
        Try
            ' Reacts only after SAP has handled the menu click.
            If Not pEvent.BeforeAction AndAlso pEvent.MenuUID.StartsWith("IXVINOR_SD_PRINT") Then
                'Impression des états
                'IXVINOR_SD_PRINTNUMEROIMPRESSION
                For Each CleImpr As String In ImpressionList.Keys
                    ' Exact comparison, so code "1" does not fire for "IXVINOR_SD_PRINT12".
                    If pEvent.MenuUID = "IXVINOR_SD_PRINT" & CleImpr Then
                        ' Only file names are passed. FrmParamEtat_load prefixes them with the
                        ' report folder.
                        FrmParamEtat_load(ImpressionList(CleImpr).ToString, ImpressionParams(CleImpr).ToString, pEvent.MenuUID)
                    End If
                Next
            End If

        Catch ex As Exception
            LogError("ClsImpressions.MenuEvents", ex, "")
        End Try
    End Sub

    Public Shared Sub ItemPressed(ByVal pFormUID As String, ByVal ItemUID As String)
        ' Only the IXVINOR_bImpr button opens the report selection form, for the form that holds
        ' it.
        If ItemUID = "IXVINOR_bImpr" Then frmSelectImpression.frmSelectImpression_load(pFormUID)
    End Sub
    ''' <summary>
    ''' Loads the report only to read its parameter names and types, then disposes it. "Societe",
    ''' and "CodeDos" when a case code is given, are left out of the list. Example: a report whose
    ''' parameters are Societe and CodeDos, opened with dossier "D1", leaves the list empty, so it
    ''' prints at once with CodeDos = "D1".
    ''' </summary>
    Public Shared Sub FrmParamEtat_load(ByVal RptFILE As String, _
                                            ByVal ParamFILE As String, _
                                            ByVal MenuUID As String, _
                                            Optional ByVal dossier As String = Nothing)
        Try
            Dim ParamList As New Collection
            Dim ParamType As New Hashtable
            SBOapp.SetStatusBarMessage("Chargement du rapport", SAPbouiCOM.BoMessageTime.bmt_Medium, False)
            Dim CheminRPT As String = clsParamGeneraux.CheminRPT
            ' With no report folder set, nothing happens and no message is shown.
            If CheminRPT <> "" Then
                Dim CR As ICrystalReport = ImpressionTools.loadreport(CheminRPT & "\" & RptFILE)
                SBOapp.SetStatusBarMessage("Rapport chargé", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                For Each Param As String In CR.Params
                    ' "Societe" is never asked for, because Print always sets it to the company
                    ' name.
                    ' From a case card, the case code is not asked either: it goes to CodeDos.
                    If Param <> "Societe" AndAlso Not (dossier IsNot Nothing AndAlso Param = "CodeDos") Then
                        ParamList.Add(Param)
                        ParamType.Add(Param, CR.ParamType(Param))
                    End If
                Next
                CR.Dispose()
                ' With no parameter left to ask for, the report goes straight to Print on a new
                ' STA thread.
                If ParamList.Count = 0 Then
                    Dim iPrint As New ClsImpressions
                    iPrint.Rpt = CheminRPT & "\" & RptFILE
                    If dossier IsNot Nothing Then iPrint.Params.Add("CodeDos", dossier)
                    Dim th1 As New Thread(AddressOf iPrint.Print)
                    th1.SetApartmentState(ApartmentState.STA)
                    th1.Start()
                Else
                    If dossier Is Nothing Then
                        'Impression autonome
                        If SBOapp.Menus.Exists(MenuUID) Then
                            frmAskForParams.frmAskForParams_load(SBOapp.Menus.Item(MenuUID).String, RptFILE, ParamFILE, ParamList, ParamType, "")
                        Else
                            frmAskForParams.frmAskForParams_load(MenuUID, RptFILE, ParamFILE, ParamList, ParamType, "")
                        End If
                    Else
                        'Impression depuis dossier
                        frmAskForParams.frmAskForParams_load(MenuUID, RptFILE, ParamFILE, ParamList, ParamType, dossier)
                    End If
                End If
            End If

        Catch ex As Exception
            LogError("ClsImpressions.FrmParamEtat_load", ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Loads Rpt, sets the database logon, fills the parameters, forces "Societe" to the company
    ''' name and previews. The Finally block disposes the report on every path, including the early
    ''' Exit Sub in Init mode.
    ''' </summary>
    Sub Print()
        Dim TrustedLogon As Boolean
        Dim CReport As ICrystalReport = Nothing
        Try
            CReport = ImpressionTools.loadreport(Rpt)

            CReport.ReplaceConType = ICrystalReport.en_ReplaceConType.ConnectionProperties
            ' TrustedLogon only records that the company connection uses trusted login.
            If SBOcomp.UseTrusted Then TrustedLogon = True

            ' A trusted connection logs on without credentials. Otherwise the SQL login is used,
            ' with the HANA mode on a HANA version and the SQL Server mode elsewhere.
            If TrustedLogon Then
                CReport.setTrustedLogon(SBOcomp.Server, SBOcomp.CompanyDB, True)
            Else
                If IsB1HVersion Then
                    CReport.setLogon(SBOcomp.Server, SBOcomp.CompanyDB, SQLLogin, SQLPassword, IXVINOR_CrystalInterface.ICrystalDefinition.ICrystalReport.en_ModeCnx.SAPB1HANA)
                Else
                    CReport.setLogon(SBOcomp.Server, SBOcomp.CompanyDB, SQLLogin, SQLPassword, IXVINOR_CrystalInterface.ICrystalDefinition.ICrystalReport.en_ModeCnx.SQLB1)
                End If
            End If

            For Each Param As String In CReport.Params
                If Params.ContainsKey(Param) Then
                    Select Case CReport.ParamType(Param)
                        Case ICrystalReport.en_ParamType.PT_STRING
                            CReport.ParamValue(Param) = Params(Param).ToString
                        Case ICrystalReport.en_ParamType.PT_NUMERIC
                            ' The comma becomes a period because Val reads only a period as the
                            ' decimal mark, so "12,5" gives 12.5 rather than 12.
                            CReport.ParamValue(Param) = Val(Params(Param).ToString.Replace(",", "."))
                        Case ICrystalReport.en_ParamType.PT_DATE
                            ' A date value is passed as stored, with no conversion.
                            CReport.ParamValue(Param) = Params(Param)
                    End Select
                Else
                    ' A parameter missing from Params gets Nothing when it is optional. Otherwise
                    ' it gets "", 0 or 1 January 1950 by type, and other types stay unset.
                    If setAllParams Then
                        If CReport.IsOptionalParam(Param) Then
                            CReport.ParamValue(Param) = Nothing
                        Else
                            Select Case CReport.ParamType(Param)
                                Case ICrystalReport.en_ParamType.PT_STRING
                                    CReport.ParamValue(Param) = ""
                                Case ICrystalReport.en_ParamType.PT_NUMERIC
                                    CReport.ParamValue(Param) = 0
                                Case ICrystalReport.en_ParamType.PT_DATE
                                    CReport.ParamValue(Param) = #1/1/1950#
                            End Select
                        End If
                    End If
                End If

                ' Runs after the binding above, so the company name replaces any "Societe" value
                ' given in Params.
                If Param = "Societe" Then CReport.ParamValue(Param) = SBOcomp.CompanyName
            Next
            ' Exit Sub inside Try still runs Finally, so the report opened for initialization is
            ' disposed.
            If Init Then Exit Sub
            CReport.Preview(1)

        Catch ex As Exception
            ' Errors reach the user only for prints they asked for. Init runs fail silently.
            If Not Init Then MsgBox(ex.Message, MsgBoxStyle.Exclamation)
        Finally
            If CReport IsNot Nothing Then CReport.Dispose()
        End Try
    End Sub

End Class
