' Starts the add-on and builds its menu tree in the host client. Main shows a splash, connects the
' UI and DI APIs and stores the shared application, company and ADO objects in module fields. It
' then fills the document-type lists and their SQL filter strings, runs the manager-only installs,
' loads authorisations and checks the license. Only with a valid license does it call InitMenu,
' which turns per-user authorisation checks into one XML batch of menu entries. CloseMenu and the
' two quit routines tear the add-on down, and Main finally hands control to the message loop of
' frmStart.
Partial Module modSDOne

    '----------------------------------------------
    '----------------------------------------------

    Public Sub InitMenu()
        Dim oXML As String

        ' The root folder is removed before the authorisation check. A user with no access is
        ' therefore left with no menus, and a second call does not add the same UniqueIDs again.
        If SBOapp.Menus.Exists("IXVINOR_SD-One_Main") Then
            SBOapp.Menus.RemoveEx("IXVINOR_SD-One_Main")
        End If

        ' This entry hangs under the existing menu 2304 rather than under the root folder, so
        ' removing the root does not remove it; it is removed separately here.
        If SBOapp.Menus.Exists("IXVINOR_SD-One_FacAchPJ1") Then SBOapp.Menus.RemoveEx("IXVINOR_SD-One_FacAchPJ1")

        ' HasAuth returns a string code. Only the exact value "N" denies access; every other value
        ' lets the entry be built.
        If SBOTools.HasAuth("IXVINOR_SD-One") = "N" Then
            Exit Sub
        End If


        ' The batch is a single XML string. Each entry names its parent through FatherUID, and
        ' every folder is appended before the entries that point to it.
        oXML = "<Application>"
        oXML += "<Menus><action type=""add"">"
        oXML += "  <Menu Checked=""0"" Enabled=""1"" FatherUID=""43520"" Image="""
        ' AppPath is set in Main with a trailing backslash, so the image path is the startup
        ' folder plus the file name.
        oXML += AppPath + "folder.bmp"
        oXML += """ String=""Suivi des dossiers"" Type=""2"" UniqueID=""IXVINOR_SD-One_Main""></Menu>"
        If SBOTools.HasAuth("IXVINOR_Dossier") <> "N" Then
            oXML += "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_SD-One_Main"" String=""Dossier"" Type=""1"" UniqueID=""IXVINOR_SD-One_Dossiers""></Menu>"
        End If
        If SBOTools.HasAuth("IXVINOR_SD-One_Outils") <> "N" Then
            oXML += "  <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_SD-One_Main"" String=""Outils"" Type=""2"" UniqueID=""IXVINOR_SD-One_Outils""></Menu>"
        End If
        ' Both the authorisation and a license option are required. The option test upper-cases
        ' the whole options string before searching it for OPTION_PJ_ACH.
        If SBOTools.HasAuth("IXVINOR_AssAchPJ") <> "N" AndAlso LicenseLib.Options.ToUpper().Contains(OPTION_PJ_ACH) Then
            oXML += "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_SD-One_Outils"" String=""Facturation d'achat avec pièces jointes"" Type=""1"" UniqueID=""IXVINOR_SD-One_FacAchPJ""></Menu>"
            ' Position="7" places this second copy of the entry at a fixed slot inside menu 2304.
            oXML += "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""2304"" String=""Facturation d'achat avec pièces jointes"" Type=""1"" Position=""7"" UniqueID=""IXVINOR_SD-One_FacAchPJ1""></Menu>"
        End If
        If SBOTools.HasAuth("IXVINOR_SaisieTemps") <> "N" Then
            oXML += "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_SD-One_Outils"" String=""Saisie rapide des temps"" Type=""1"" UniqueID=""IXVINOR_SD-One_SaisieTmp""></Menu>"
        End If
        If SBOTools.HasAuth("IXVINOR_AssValidCom") <> "N" Then
            oXML += "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_SD-One_Outils"" String=""Assistant de validation de commande"" Type=""1"" UniqueID=""IXVINOR_SD-One_AssCom""></Menu>"
        End If
        If SBOTools.HasAuth("IXVINOR_AssCreaActivite") <> "N" Then
            oXML += "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_SD-One_Outils"" String=""Assistant de création d'activités"" Type=""1"" UniqueID=""IXVINOR_AssCreaActivite""></Menu>"
        End If
        If SBOTools.HasAuth("IXVINOR_AssFacturation") <> "N" Then
            oXML += "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_SD-One_Outils"" String=""Assistant de facturation de prestations"" Type=""1"" UniqueID=""IXVINOR_AssFacturation""></Menu>"
        End If

        If SBOTools.HasAuth("IXVINOR_ChangAffActDoc") <> "N" Then
            oXML += "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_SD-One_Outils"" String=""Changement d'affectation pour les activités"" Type=""1"" UniqueID=""IXVINOR_ChangAffActDoc""></Menu>"
        End If

        If SBOTools.HasAuth("IXVINOR_MajLigne") <> "N" Then
            oXML += "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_SD-One_Outils"" String=""Mise à jour des dossiers dans les lignes de documents"" Type=""1"" UniqueID=""IXVINOR_MAJLines""></Menu>"
        End If

        If SBOTools.HasAuth("IXVINOR_SD-One_Param") <> "N" Then
            oXML += "  <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_SD-One_Main"" String=""Paramètres"" Type=""2"" UniqueID=""IXVINOR_SD-One_Parameter""></Menu>"
        End If

        If SBOTools.HasAuth("IXVINOR_ParamGen") <> "N" Then
            oXML += "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_SD-One_Parameter"" String=""Paramètres généraux"" Type=""1"" UniqueID=""IXVINOR_ParamGen""></Menu>"
        End If

        ' These four parameter folders share one authorisation and are added together. The UDT
        ' entries below use the same test through bParamFolders.
        If SBOTools.HasAuth("IXVINOR_SD-One_Param") <> "N" Then
            oXML += "  <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_SD-One_Parameter"" String=""Dossier"" Type=""2"" UniqueID=""IXVINOR_SD-One_ParamDossiers""></Menu>"
        End If
        If SBOTools.HasAuth("IXVINOR_SD-One_Param") <> "N" Then
            oXML += "  <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_SD-One_Parameter"" String=""Tâche"" Type=""2"" UniqueID=""IXVINOR_SD-One_ParamTaches""></Menu>"
        End If
        If SBOTools.HasAuth("IXVINOR_SD-One_Param") <> "N" Then
            oXML += "  <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_SD-One_Parameter"" String=""Temps"" Type=""2"" UniqueID=""IXVINOR_SD-One_ParamTemps""></Menu>"
        End If
        If SBOTools.HasAuth("IXVINOR_SD-One_Param") <> "N" Then
            oXML += "  <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_SD-One_Parameter"" String=""Frais"" Type=""2"" UniqueID=""IXVINOR_SD-One_ParamFrais""></Menu>"
        End If

        If SBOTools.HasAuth("IXVINOR_TacheList") <> "N" Then
            oXML += "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_SD-One_ParamTaches"" String=""Tâches"" Type=""1"" UniqueID=""IXVINOR_ListesTaches""></Menu>"

        End If

        If SBOTools.HasAuth("IXVINOR_LnkTache") <> "N" Then
            oXML += "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_SD-One_ParamTaches"" String=""Affectation des tâches par type de dossier"" Type=""1"" UniqueID=""IXVINOR_LiensTaches""></Menu>"
        End If

        ' Entries for existing menus get "UDT" plus that menu's UID as their UniqueID, and are
        ' added only when that menu exists and the parameter folders they hang under were added.
        Dim bParamFolders As Boolean = SBOTools.HasAuth("IXVINOR_SD-One_Param") <> "N"
        If bParamFolders AndAlso SBOapp.Menus.Exists("3590") Then
            oXML += "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_SD-One_ParamTemps"" String=""Salariés"" Type=""1"" UniqueID=""UDT3590""></Menu>"
        End If
        ' Scans the entries of existing menu 51200 and picks them by upper-cased caption prefix. A
        ' match gets its own UID prefixed with "UDT" as its UniqueID, for example a matched UID of
        ' "51201" becomes "UDT51201".
        For Each oUDTMenu As SAPbouiCOM.MenuItem In SBOapp.Menus.Item("51200").SubMenus
            If oUDTMenu.String.ToUpper.StartsWith("IXVINOR_PARAMHORAIRE") Then
                If bParamFolders AndAlso SBOTools.HasAuthOnUDT("IXVINOR_PARAMHORAIRES") <> "N" Then
                    oXML += "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_SD-One_ParamTemps"" String=""Horaires"" Type=""1"" UniqueID=""UDT" & oUDTMenu.UID & """></Menu>"
                End If
            End If
            If oUDTMenu.String.ToUpper.StartsWith("IXVINOR_PARAMTEMPS") Then
                If bParamFolders AndAlso SBOTools.HasAuthOnUDT("IXVINOR_PARAMTEMPS") <> "N" Then
                    oXML += "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_SD-One_ParamTemps"" String=""Valorisation des temps"" Type=""1"" UniqueID=""UDT" & oUDTMenu.UID & """></Menu>"
                End If
            End If
            If oUDTMenu.String.ToUpper.StartsWith("IXVINOR_DOSSIERSTYPE") Then
                If bParamFolders AndAlso SBOTools.HasAuthOnUDT("IXVINOR_DOSSIERSTYPE") <> "N" Then
                    oXML += "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_SD-One_ParamDossiers"" String=""Type de dossier"" Type=""1"" UniqueID=""UDT" & oUDTMenu.UID & """></Menu>"
                End If
            End If
            If oUDTMenu.String.ToUpper.StartsWith("IXVINOR_FRAISTYPE") Then
                If bParamFolders AndAlso SBOTools.HasAuthOnUDT("IXVINOR_FRAISTYPE") <> "N" Then
                    oXML += "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_SD-One_ParamFrais"" String=""Type de frais"" Type=""1"" UniqueID=""UDT" & oUDTMenu.UID & """></Menu>"
                End If
            End If
            If oUDTMenu.String.ToUpper.StartsWith("IXVINOR_TACHESTATUS") Then
                If bParamFolders AndAlso SBOTools.HasAuthOnUDT("IXVINOR_TACHESTATUS") <> "N" Then
                    oXML += "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_SD-One_ParamTaches"" String=""Statut de tâche"" Type=""1"" UniqueID=""UDT" & oUDTMenu.UID & """></Menu>"
                End If
            End If
            If oUDTMenu.String.ToUpper.StartsWith("IXVINOR_DOSSIERSTATUS") Then
                If bParamFolders AndAlso SBOTools.HasAuthOnUDT("IXVINOR_DOSSIERSTATUS") <> "N" Then
                    oXML += "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_SD-One_ParamDossiers"" String=""Statut supplémentaires de dossier"" Type=""1"" UniqueID=""UDT" & oUDTMenu.UID & """></Menu>"
                End If
            End If
        Next

        ' This entry is added under the time-parameter folder on its own authorisation, without
        ' the bParamFolders test.
        If SBOTools.HasAuth("IXVINOR_OptSaisie") <> "N" Then
            oXML += "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_SD-One_ParamTemps"" String=""Options des ZUs Activités"" Type=""1"" UniqueID=""IXVINOR_OptSaisie""></Menu>"
        End If
        If bParamFolders AndAlso SBOapp.Menus.Exists("8457") Then
            oXML += "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_SD-One_ParamDossiers"" String=""Projets"" Type=""1"" UniqueID=""UDT8457""></Menu>"
        End If
        If SBOTools.HasAuth("IXVINOR_NumDossier") <> "N" Then
            oXML += "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_SD-One_ParamDossiers"" String=""Numérotation des dossiers"" Type=""1"" UniqueID=""IXVINOR_Numerotation""></Menu>"
        End If
        If SBOTools.HasAuth("IXVINOR_ParamZU") <> "N" Then
            oXML &= "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_SD-One_ParamDossiers"" String=""Définition des ZU dossier"" Type=""1"" UniqueID=""IXVINOR_DefZUDossier""></Menu>"
        End If

        ' InitSubMenuPrint returns an XML fragment that is appended to the batch. When it throws,
        ' the user is offered the report runtime installer from the application folder. Accepting
        ' starts the installer and ends the process, so InitMenu never loads its batch. Declining
        ' skips only the print entries.
        Try
            oXML += ClsImpressions.InitSubMenuPrint()
        Catch ex As Exception
            If SBOapp.MessageBox("Le runtime Crystal Report ne semble pas installé. Le module d'impression ne peut pas fonctionner. Voulez-vous installer le runtime CrystalReport?", 1, "Oui", "Non") = 1 Then
                Process.Start(My.Application.Info.DirectoryPath & "\CrystalRuntime2008.exe")
                SBOapp.MessageBox("SD-One va s'arreter. Relancer ce dernier aprés l'installation du runtime Crystal Report")
                End
            End If
        End Try
        ' The two reinstall entries are built only for the user named MANAGER in any letter case
        ' who also has the tools authorisation.
        If SBOcomp.UserName.ToUpper = "MANAGER" AndAlso SBOTools.HasAuth("IXVINOR_SD-One_Outils") <> "N" Then
            oXML += "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_SD-One_Outils"" String=""Ré-installer les procédures SQL"" Type=""1"" UniqueID=""IXVINOR_SD1-SQL-Install""></Menu>"
            oXML += "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_SD-One_Outils"" String=""Ré-installer les FMS"" Type=""1"" UniqueID=""IXVINOR_SD1-FMS-Install""></Menu>"
        End If
        oXML &= "</action></Menus>"
        oXML &= "</Application>"

        ' The whole tree is sent in one call, after every conditional entry has been appended.
        SBOapp.LoadBatchActions(oXML)
    End Sub

    ''' <summary>
    ''' Removes only the root folder. The entry placed under menu 2304 is removed only at the start
    ''' of InitMenu.
    ''' </summary>
    Public Sub CloseMenu()
        SBOapp.Menus.RemoveEx("IXVINOR_SD-One_Main")
    End Sub

    ''' <summary>
    ''' Logs the closing event, then ends the process at once.
    ''' </summary>
    Public Sub DoQuit()
        SBOTools.AddLog("SD-One : Fermeture", SD_One_Tools.clsSDOne.SD1log_Type.Add_On_Fermeture)
        End
    End Sub

    ''' <summary>
    ''' Ends the process without logging, and the message argument is not read.
    ''' </summary>
    Public Sub DoUrgentQuit(pStr As String)
        End
    End Sub

    ''' <summary>
    ''' Start-up runs in a fixed order. The splash appears first, then the connection. Module
    ''' globals are copied from SBOTools before anything that uses SBOapp or SBOcomp. Installs,
    ''' authorisations and the license follow, then menus and filters. Any exception in this
    ''' sequence is caught at the end, shown, and the process ends.
    ''' </summary>
    Public Sub Main()
        Try
            Dim resSBolog As Boolean
            Dim sSplashHeader As String = "Initialisation de SD-One..." & vbCrLf
            fSplash = New IXVINOR_Waiter.clsWaiter
            fSplash.ShowForAddOn(sSplashHeader & "Préparation de la connexion...")

            ' 91 passes of DoEvents plus a 10 ms sleep, about 0.9 s, give the splash form time to
            ' paint before the blocking connection call.
            For i As Integer = 0 To 90
                System.Windows.Forms.Application.DoEvents()
                Threading.Thread.Sleep(10)
            Next

            AppPath = System.Windows.Forms.Application.StartupPath & "\"

            fSplash.SetMessage(sSplashHeader & "Connexion UI API && DI API en cours...")
            ' Argument 0 is the executable path, so a second argument is the connection string
            ' passed by the client. Without one, the fixed string below is used.
            If System.Environment.GetCommandLineArgs().Length > 1 Then
                resSBolog = SBOTools.Connect(System.Environment.GetCommandLineArgs.GetValue(1).ToString, False, False)
            Else
                resSBolog = SBOTools.Connect("0030002C0030002C00530041005000420044005F00440061007400650076002C0050004C006F006D0056004900490056", False, False)
            End If

            ' On failure the message shows the DI API last error with server, trusted-login flag
            ' and both user names, and the process ends.
            If resSBolog = False Then
                MsgBox("Erreur à la connexion : " & SBOTools.SBOcomp.GetLastErrorDescription() & vbCrLf & "(serveur=" & SBOTools.SBOcomp.Server & ", authwin=" & SBOTools.SBOcomp.UseTrusted.ToString & ", login=" & SBOTools.SBOcomp.DbUserName & ", login sbo=" & SBOTools.SBOcomp.UserName & ")", MsgBoxStyle.Critical)
                End
            End If

            '--------------------------
            With ListOfSalesDocType
                ' Keys are document-type codes, some with suffixes such as "14-" or "203-F". The
                ' values are the French labels for each type.
                .Add("17", "Commande client")
                .Add("23", "Offre client")
                .Add("15", "Bon de livraison")
                .Add("234000031", "Demande de retour")
                .Add("16", "Retour client")
                .Add("13", "Facture client")
                .Add("14-", "Avoir client")
                .Add("203-F", "Facture d'acompte")
                .Add("203-D", "Demande d'acompte")
                .Add("203-RE", "Acompte réglés")
                .Add("14-Acp", "Avoir sur acompte client")
                .Add("24", "Encaissement d'avance")
            End With

            With ListOfPurchasesDocType
                .Add("1470000113", "Demande d'achat")
                .Add("540000006", "Appel d'offre")
                .Add("22", "Commande fournisseur")
                .Add("20", "Entrée de marchandises")
                .Add("20DC", "Entrée cloturées manuellement")
                .Add("234000032", "Demande de retour marchandises")
                .Add("21", "Retour de marchandises")
                .Add("21D", "Retour de marchandises direct")
                .Add("18", "Facture fournisseur")
                .Add("19-", "Avoir fournisseur")
                .Add("204-F", "Facture d'acompte")
                .Add("204-D", "Demande d'acompte")
                .Add("204-RE", "Acompte réglés")
                .Add("19-Acp", "Avoir sur acompte fournisseur")
                .Add("46", "Décaissement d'avance")
            End With

            With ListOfStockDocType
                .Add("67", "Transfert")
                .Add("59", "Entrée de marchandises")
                .Add("60", "Sortie de marchandises")
            End With
            ' Each filter string is built as a comma-separated list of quoted keys. The stock
            ' list, for example, becomes '67','59','60'. The comma is added only when the string
            ' is already non-empty, which relies on these filters starting out empty.
            For Each k As String In ListOfSalesDocType.Keys
                If SQLFiltre_SalesDocs <> "" Then
                    SQLFiltre_SalesDocs &= ","
                End If
                SQLFiltre_SalesDocs &= "'" & k & "'"
            Next
            For Each k As String In ListOfPurchasesDocType.Keys
                If SQLFiltre_PurDocs <> "" Then
                    SQLFiltre_PurDocs &= ","
                End If
                SQLFiltre_PurDocs &= "'" & k & "'"
            Next
            For Each k As String In ListOfStockDocType.Keys
                If SQLFiltre_StockDocs <> "" Then
                    SQLFiltre_StockDocs &= ","
                End If
                SQLFiltre_StockDocs &= "'" & k & "'"
            Next
            '--------------------------

            SBOTools.SaveSettings("")

            ' SBOapp, SBOcomp and SBOforms are set only here. InitMenu and CloseMenu use SBOapp,
            ' so they work only after this point.
            SBOapp = SBOTools.SBOapp
            SBOcomp = SBOTools.SBOcomp
            SBOforms = SBOTools.SBOforms

            ' LoadExtension may leave UpdateZU_Tools as Nothing. The filter step further down
            ' tests for that before use.
            UpdateZU_Tools = SBOTools.LoadExtension("OPT1_EXT_UpdateDocLines", "clsUpdateLinesDocs", AppName)

            fSplash.SetMessage(sSplashHeader & "Connexion ADO en cours...")
            ' The same ADO connection, company and forms objects are handed to the shared fields
            ' of clsSDOne, so both code paths use one connection.
            ADOcnSBO = SBOTools.GetADOcnx
            SD_One_Tools.clsSDOne.ADOcnSBO = ADOcnSBO
            SD_One_Tools.clsSDOne.sbocomp = SBOcomp
            SD_One_Tools.clsSDOne.SBOforms = SBOforms

            fSplash.SetMessage(sSplashHeader & "Initialisation (Base)...")
            ' Install checks run only for the user "manager", compared in lower case.
            If SBOcomp.UserName.ToLower = "manager" Then CheckInstall()

            LoadFieldSize()

            fSplash.SetMessage(sSplashHeader & "Installation SQL")
            ' If the SQL procedure install fails, the user may retry it with the procedures
            ' reinstalled in their original version. Declining rethrows, and the outer handler
            ' then ends the process.
            Try
                If SBOcomp.UserName.ToLower = "manager" Then SQLInstall(False)
            Catch ex As Exception
                If SBOapp.MessageBox("Echec à l'initialisation des procédures SQL : " & ex.Message & vbCrLf & "Souhaitez vous réinstaller les procédures SQL dans leur version d'origine ? ", 1, "Oui", "Non") = 1 Then
                    SQLInstall(True)
                Else
                    Throw
                End If
            End Try

            fSplash.SetMessage(sSplashHeader & "Chargement des authorisations")
            LoadAuthorisations()
            fSplash.SetMessage(sSplashHeader & "Initialisation (Options)...")
            If SBOcomp.UserName.ToLower = "manager" Then
                CheckSpecificInstall()
            End If
            fSplash.SetMessage(sSplashHeader & "Vérification de la licence...")
            ' Menus are built only when the license read from the XML file is valid. Otherwise the
            ' license form is shown and no add-on menus are created.
            If LicenseLib.CheckLicense(LicenseLib.en_StorageType.XMLFile) = LicenseLib.enLicenseStatut.Valide Then
                InitMenu()
            Else
                LicenseLib.ShowFrmLicense()
            End If

            frmStart.TimerWatchDog.Enabled = True
            fSplash.SetMessage(sSplashHeader & "Chargement des filtre d'évènenements...")
            ApplyFilterOnApplication()
            ' A failed filter load for the extension is passed to Fatal with its error description
            ' and source.
            If UpdateZU_Tools IsNot Nothing AndAlso Not UpdateZU_Tools.LoadFilter() Then
                Fatal("Impossible de charger le filtre d'évenement pour l'outils de mise à jour des ZU : " & UpdateZU_Tools.LastErrorDesc & " (Source : " & UpdateZU_Tools.LasrErrorSource & ")")
            End If

            PrepareStatement_PrepareListDocDossier()

            fSplash.SetMessage("SD-One initialisé.")
            ' The splash closes only after every step has succeeded. An exception jumps straight
            ' to the handler below.
            fSplash.CloseForAddOn()

            SBOTools.StatusBarSetText("SD-One initialisé", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Success)
            ' This setting applies to the DI API company object from here on.
            SBOcomp.XmlExportType = SAPbobsCOM.BoXmlExportTypes.xet_ExportImportMode
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical)
            End
        End Try
        ' Reached only when start-up did not end the process. Application.Run blocks on frmStart's
        ' message loop for the life of the add-on.
        System.Windows.Forms.Application.Run(frmStart)
    End Sub
End Module
