Imports System.Reflection

''' <summary>The case card (frmDossier): cases, tasks, times, documents, expenses, attachments.</summary>
<Collection("AddOn")>
Public Class DossierTests
    ''' <summary>
    ''' The collection's shared fixture: tests send client commands as strings through its Run,
    ''' which returns what the client showed, and read the database through its Scalar.
    ''' </summary>
    Private ReadOnly F As AddOnFixture
    ''' <summary>
    ''' Form type of the case card; it prefixes the item in every command string and lets Uds pick
    ''' the card among the open forms.
    ''' </summary>
    Private Const D As String = "IXVINOR_Dossier"

    ''' <summary>
    ''' xUnit builds a new instance for each test, so this seeding runs before every test against
    ''' the database the collection shares, and the guard in the loop keeps rows from being inserted
    ''' twice.
    ''' </summary>
    Public Sub New(fixture As AddOnFixture)
        F = fixture
        ' Each statement's first double-quoted name is its table, which the guard below relies on.
        ' The rows are a case type, two task statuses (the second sets the end date), the KM
        ' expense type at a base price of 0.5, and cases TST001 to TST003 of service 1.
        For Each sSql As String In {"INSERT INTO ""@IXVINOR_DOSSIERSTYPE"" (""Code"", ""Name"") VALUES ('CHA', 'Chantier')",
                         "INSERT INTO ""@IXVINOR_TACHESTATUS"" (""Code"", ""Name"", ""U_Retard"", ""U_UpdateDate"") VALUES ('1', 'En cours', 'Y', 'N'), ('2', 'Terminée', 'N', 'Y')",
                         "INSERT INTO ""@IXVINOR_FRAISTYPE"" (""Code"", ""Name"", ""U_Description"", ""U_PrixBase"") VALUES ('KM', 'KM', 'Kilomètres', 0.5)",
                         "INSERT INTO ""@IXVINOR_DOSSIER"" (""Code"", ""Name"", ""U_Libelle"", ""U_CardCode"", ""U_Status"", ""U_Service"", ""U_Responsable"", ""U_Commercial"", ""U_TypeDossier"", ""U_DateDebut"") " &
                         "VALUES ('TST001', 'TST001', 'Essai 1', 'C0001', 'O', 1, 1, 1, 'CHA', '20240101'), ('TST002', 'TST002', 'Essai 2', 'C0001', 'O', 1, 1, 1, 'CHA', '20240101'), " &
                         "('TST003', 'TST003', 'Essai 3', 'C0001', 'O', 1, 1, 1, 'CHA', '20240101')"}
            ' Splitting on the double quote gives the table name as element 1, e.g.
            ' @IXVINOR_DOSSIER for the last statement. The count looks for any of the four seed
            ' codes in that table, and only a count of 0 runs the insert, so a table already
            ' holding CHA, 1, KM or TST001 is left alone.
            If F.Scalar("SELECT COUNT(*) FROM """ & sSql.Split(""""c)(1) & """ WHERE ""Code"" IN ('CHA', '1', 'KM', 'TST001')").ToString = "0" Then StandIn.Db.Execute(sSql)
        Next
    End Sub

    ''' <summary>Opens a new card (its loader thread done), then runs the actions on it.</summary>
    Private Function Carte(ParamArray actions() As String) As String
        ' The card waits for the active form of the client (its main window, here any form) to be free.
        If modSDOne.SBOapp.Forms.Count = 0 Then F.Run("menu IXVINOR_DefZUDossier")
        ' The opening's output is kept so that messages raised while the card loads reach the
        ' caller's assertions.
        Dim sOut As String = F.Run("menu IXVINOR_SD-One_Dossiers")
        ' The card loads on a thread held in frmDossier's private shared field T. Joining it makes
        ' the actions run on a loaded card, and the null-conditional skips the wait when no thread
        ' is stored.
        CType(GetType(frmDossier).GetField("T", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing), Threading.Thread)?.Join()
        ' With no actions, as in Carte(), only the opening output comes back.
        Return sOut & F.Run(actions)
    End Function

    ''' <summary>
    ''' Takes the last form of the card's type in SBOforms, the most recently opened card when
    ''' several are open. It returns the value held in its user data source rather than what an item
    ''' shows.
    ''' </summary>
    Private Function Uds(sName As String) As String
        Return modSDOne.SBOforms.Cast(Of SAPbouiCOM.Form).Last(Function(x) x.TypeEx = D).DataSources.UserDataSources.Item(sName).ValueEx
    End Function

    <Fact>
    Public Sub NouveauDossierNumeroteParLeServiceEtEnregistre()
        ' Service 1's next number is read before the add, because both the expected code and the
        ' advanced counter derive from it.
        Dim sNext As String = F.Scalar("SELECT ""U_IXVINOR_Next"" FROM OUDP WHERE ""Code"" = 1").ToString
        ' Menu 1282 puts the card in add mode. The label, type, client (through its
        ' choose-from-list) and salesperson are filled before button 1 adds the case.
        Carte("menu 1282", "set " & D & " tLibDos Chantier A", "select " & D & " cTypeDoss CHA", "cfl " & D & " tCodeCli C0001", "select " & D & " cComercial 1", "press " & D & " 1")
        ' The new code is the literal Dir followed by the number read above, e.g. a stored 00012
        ' gives Dir00012.
        Assert.Equal("Dir" & sNext, F.Scalar("SELECT ""Code"" FROM ""@IXVINOR_DOSSIER"" WHERE ""U_Libelle"" = 'Chantier A'"))
        ' The counter moves on by one and keeps five digits: 00012 becomes 13, formatted as 00013.
        Assert.Equal((CInt(sNext) + 1).ToString("00000"), F.Scalar("SELECT ""U_IXVINOR_Next"" FROM OUDP WHERE ""Code"" = 1"))
        Assert.Equal(SAPbouiCOM.BoFormMode.fm_OK_MODE, modSDOne.SBOforms.Item(modSDOne.SBOapp.Forms.ActiveForm.UniqueID).Mode)
    End Sub

    <Fact>
    Public Sub SaisieIncompleteRefusee()
        ' The type is chosen but no client, so the add must stop on the mandatory client code and
        ' leave the card in add mode.
        Dim sOut As String = Carte("menu 1282", "select " & D & " cTypeDoss CHA", "press " & D & " 1")
        Assert.Contains("'Code client' est obligatoire", sOut)
        Assert.Equal(SAPbouiCOM.BoFormMode.fm_ADD_MODE, modSDOne.SBOapp.Forms.ActiveForm.Mode)
    End Sub

    <Fact>
    Public Sub RechercheAvecPlusieursDossiersOuvreLaListeDeChoix()
        ' TST* matches the three seeded cases, so the search opens a choice list instead of
        ' loading one case.
        Dim sOut As String = Carte("set " & D & " tCodeDos TST*", "press " & D & " 1")
        Assert.Contains("IXVINOR_SelDossier", sOut)
        ' Double-clicking a row of the list loads that case, here TST002, into the card together
        ' with its label.
        F.Run("dblclick IXVINOR_SelDossier ZeGrid Code 1")
        Assert.Equal("TST002", Uds("CodeDos"))
        Assert.Equal("Essai 2", Uds("Libelle"))
    End Sub

    <Fact>
    Public Sub NavigationSurLesDossiersDuService()
        ' After TST001 is loaded, menu 1288 (next record) moves to TST002, and 1289 (previous
        ' record) below brings TST001 back.
        Carte("set " & D & " tCodeDos TST001", "press " & D & " 1", "menu 1288")
        Assert.Equal("TST002", Uds("CodeDos"))
        F.Run("menu 1289")
        Assert.Equal("TST001", Uds("CodeDos"))
    End Sub

    <Fact>
    Public Sub ClientDonneContactEtAdresseDeLivraison()
        Carte("menu 1282", "cfl " & D & " tCodeCli C0001")
        Assert.Equal("1", Uds("Contact"))
        ' The combo is set to the name of C0001's ship-to row (type S) as stored in CRD1.
        F.Run("select " & D & " cAdresDos " & F.Scalar("SELECT ""Address"" FROM CRD1 WHERE ""CardCode"" = 'C0001' AND ""AdresType"" = 'S'").ToString)
        ' The address field only has to start with that row's street, so only its beginning is
        ' compared.
        Assert.StartsWith(F.Scalar("SELECT ""Street"" FROM CRD1 WHERE ""CardCode"" = 'C0001' AND ""AdresType"" = 'S'").ToString, Uds("Adresse"))
    End Sub

    <Fact>
    Public Sub UnDossierClotureNeRepassePasEnNonAccepte()
        ' Choosing status C on the combo is enough: the assertions read the database right after
        ' it, with no save pressed.
        Carte("set " & D & " tCodeDos TST003", "press " & D & " 1", "select " & D & " cStatDos C")
        Assert.Equal("C", F.Scalar("SELECT ""U_Status"" FROM ""@IXVINOR_DOSSIER"" WHERE ""Code"" = 'TST003'"))
        Assert.Equal(Today, CDate(F.Scalar("SELECT ""U_DateFin"" FROM ""@IXVINOR_DOSSIER"" WHERE ""Code"" = 'TST003'")))
        ' Once the case is closed, its label can no longer be edited.
        Assert.False(modSDOne.SBOapp.Forms.ActiveForm.Items.Item("tLibDos").Enabled)
        ' Going back to W from a closed case is refused with a message naming that status, and
        ' both the card and the database keep C.
        Dim sOut As String = F.Run("select " & D & " cStatDos W")
        Assert.Contains("Non accepté", sOut)
        Assert.Equal("C", Uds("Status"))
        Assert.Equal("C", F.Scalar("SELECT ""U_Status"" FROM ""@IXVINOR_DOSSIER"" WHERE ""Code"" = 'TST003'"))
    End Sub

    <Fact>
    Public Sub AnnulationRefuseeGardeLeStatutEtLaDateDeFin()
        ' TST004, and an invoice 9504 whose line carries that case, are added only when the case
        ' is absent.
        If F.Scalar("SELECT COUNT(*) FROM ""@IXVINOR_DOSSIER"" WHERE ""Code"" = 'TST004'").ToString = "0" Then
            StandIn.Db.Execute("INSERT INTO ""@IXVINOR_DOSSIER"" (""Code"", ""Name"", ""U_Libelle"", ""U_CardCode"", ""U_Status"", ""U_Service"", ""U_Responsable"", ""U_Commercial"", ""U_TypeDossier"", ""U_DateDebut"") " &
                               "VALUES ('TST004', 'TST004', 'Essai 4', 'C0001', 'O', 1, 1, 1, 'CHA', '20240101')")
            StandIn.Db.Execute("INSERT INTO OINV (""DocEntry"", ""DocNum"", ""CardCode"") VALUES (9504, 9504, 'C0001')")
            StandIn.Db.Execute("INSERT INTO INV1 (""DocEntry"", ""LineNum"", ""U_IXVINOR_Dossier"") VALUES (9504, 0, 'TST004')")
        End If
        Carte("set " & D & " tCodeDos TST004", "press " & D & " 1")
        ' A user without the right to cancel gets the stored status back.
        StandIn.Db.Execute("UPDATE OUSR SET ""SUPERUSER"" = 'N' WHERE ""USER_CODE"" = ?", modSDOne.SBOcomp.UserName)
        ' The Finally gives the superuser right back even when the select fails, so the other
        ' tests sharing the database keep it.
        Try
            F.Run("select " & D & " cStatDos A")
        Finally
            StandIn.Db.Execute("UPDATE OUSR SET ""SUPERUSER"" = 'Y' WHERE ""USER_CODE"" = ?", modSDOne.SBOcomp.UserName)
        End Try
        Assert.Equal("O", Uds("Status"))
        ' A case with an invoice cannot be cancelled: open it stays open without an end date, closed it stays closed.
        F.Run("answer 1", "select " & D & " cStatDos A")
        Assert.Equal("", Uds("FinDos"))
        Assert.Equal("O", F.Scalar("SELECT ""U_Status"" FROM ""@IXVINOR_DOSSIER"" WHERE ""Code"" = 'TST004'"))
        ' The case is closed first, then cancelling is tried again with its box answered the same
        ' way.
        F.Run("select " & D & " cStatDos C", "answer 1", "select " & D & " cStatDos A")
        Assert.Equal("C", Uds("Status"))
        Assert.Equal("C", F.Scalar("SELECT ""U_Status"" FROM ""@IXVINOR_DOSSIER"" WHERE ""Code"" = 'TST004'"))
    End Sub

    <Fact>
    Public Sub ChoixDuClientAnnuleGardeLeClient()
        ' A second choose-from-list with no value is a cancelled choice, which must keep the
        ' client code and name already filled.
        Carte("menu 1282", "cfl " & D & " tCodeCli C0001", "cfl " & D & " tCodeCli")
        Assert.Equal("C0001", Uds("CodeCli"))
        Assert.NotEqual("", Uds("NomCli"))
    End Sub

    <Fact>
    Public Sub NouveauDossierRemetLaRetenueAZero()
        ' A stored retention of 0.5 on TST002 shows whether a new card carries the loaded value
        ' over.
        StandIn.Db.Execute("UPDATE ""@IXVINOR_DOSSIER"" SET ""U_Retenue"" = 0.5 WHERE ""Code"" = 'TST002'")
        Carte("set " & D & " tCodeDos TST002", "press " & D & " 1")
        Assert.Equal(0.5, Val(Uds("Retenue")))
        ' A new case opened from the same card must start at zero instead of keeping TST002's 0.5.
        F.Run("menu 1282")
        ' TST002's stored retention goes back to 0 for the tests that share the database.
        StandIn.Db.Execute("UPDATE ""@IXVINOR_DOSSIER"" SET ""U_Retenue"" = 0 WHERE ""Code"" = 'TST002'")
        Assert.Equal(0.0, Val(Uds("Retenue")))
    End Sub

    <Fact>
    Public Sub NouveauDossierApresUnChampAjouteNeLaissePasLaFicheFigee()
        Carte()
        ' A user field with a default value is added to the cases while the card is open.
        Dim oUF As SAPbobsCOM.UserFieldsMD = modSDOne.SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        oUF.TableName = "@IXVINOR_DOSSIER" : oUF.Name = "Visa" : oUF.Description = "Visa" : oUF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha : oUF.EditSize = 10 : oUF.DefaultValue = "X"
        ' Add returns 0 when the DI API creates the field.
        Assert.Equal(0, oUF.Add())
        Try
            F.Run("menu 1282")
            Assert.False(modSDOne.SBOapp.Forms.ActiveForm.Frozen)
        Finally
            ' The object is reloaded by table and by the FieldID the add assigned before Remove,
            ' so the field is gone even when the check fails.
            oUF.GetByKey("@IXVINOR_DOSSIER", oUF.FieldID) : oUF.Remove()
        End Try
    End Sub

    <Fact>
    Public Sub TacheSaisieDatesEtStatutPuisSuppression()
        ' On the tasks tab (Fold2), menu 1292 adds a row, which gets a name, a start date and an
        ' end date earlier than the start.
        Carte("set " & D & " tCodeDos TST002", "press " & D & " 1", "press " & D & " Fold2", "menu 1292",
              "set " & D & " ZeGridSui Tache 1 Réunion", "set " & D & " ZeGridSui ""Date début"" 1 10/01/2024", "set " & D & " ZeGridSui ""Date fin"" 1 05/01/2024")
        ' The earlier end date is not kept: the row holds an empty date, which reads as a value
        ' before 1900.
        Assert.True(CDate(GrilleTaches().DataTable.GetValue("Date fin", 0)) < #1/1/1900#)
        ' Status 2 is the seeded status whose U_UpdateDate is Y; choosing it sets the end date to
        ' today.
        F.Run("select " & D & " ZeGridSui Statut 1 2")
        Assert.Equal(Today, CDate(GrilleTaches().DataTable.GetValue("Date fin", 0)).Date)
        F.Run("press " & D & " 1")
        Assert.Equal("Réunion", F.Scalar("SELECT ""U_ShortDesc"" FROM ""@IXVINOR_SUIVITACHE"" WHERE ""U_Dossier"" = 'TST002'"))
        ' The row is selected and deleted with menu 1293. The count below is taken with no further
        ' save, so the deletion reaches the table at once.
        F.Run("click " & D & " ZeGridSui RowsHeader 1", "menu 1293")
        Assert.Equal("0", F.Scalar("SELECT COUNT(*) FROM ""@IXVINOR_SUIVITACHE"" WHERE ""U_Dossier"" = 'TST002'").ToString)
    End Sub

    <Fact>
    Public Sub GroupeDeTachesChoisiDansLaListe()
        If F.Scalar("SELECT COUNT(*) FROM ""@IXVINOR_TACHE"" WHERE ""Code"" = 'POSE'").ToString = "0" Then StandIn.Db.Execute("INSERT INTO ""@IXVINOR_TACHE"" (""Code"", ""Name"", ""U_Description"") VALUES ('POSE', 'POSE', 'Pose')")
        ' With cSousTache set to N, button 176 opens the list of task groups.
        Carte("set " & D & " tCodeDos TST003", "press " & D & " 1", "press " & D & " Fold2", "set " & D & " cSousTache N", "press " & D & " 176")
        Dim liste As SAPbouiCOM.DataTable = modSDOne.SBOforms.Cast(Of SAPbouiCOM.Form).Last(Function(x) x.TypeEx = "IXVINOR_SelectTaches").Items.Item("ZeGrid").Specific.DataTable
        ' The row is found by its code, so the test does not depend on the list's order.
        Dim r = Enumerable.Range(0, liste.Rows.Count).First(Function(i) CStr(liste.GetValue("Code", i)) = "POSE")
        ' answer 2 is queued for the message box that bSelect raises before the group is added.
        F.Run("click IXVINOR_SelectTaches ZeGrid RowsHeader " & r, "answer 2", "press IXVINOR_SelectTaches bSelect")
        Assert.Equal("1", F.Scalar("SELECT COUNT(*) FROM ""@IXVINOR_SUIVITACHE"" WHERE ""U_Dossier"" = 'TST003' AND ""U_Tache"" = 'POSE'").ToString)
        Assert.Equal("POSE", GrilleTaches().DataTable.GetValue("Groupe de taches", 0))
    End Sub

    ''' <summary>
    ''' Reads the tasks grid of the active form, so it is only right while the card is the active
    ''' form.
    ''' </summary>
    Private Function GrilleTaches() As SAPbouiCOM.Grid
        Return modSDOne.SBOapp.Forms.ActiveForm.Items.Item("ZeGridSui").Specific
    End Function

    <Fact>
    Public Sub ActiviteClientEtRegroupementDesTemps()
        ' On the times tab (Fold4), bActCli opens a new activity for the case's client, and
        ' closing the active form brings the card back.
        Carte("set " & D & " tCodeDos TST001", "press " & D & " 1", "press " & D & " Fold4", "press " & D & " bActCli", "close active")
        Assert.Equal("C0001", F.Scalar("SELECT MAX(""CardCode"") FROM OCLG WHERE ""U_IXVINOR_Dossier"" = 'TST001'"))
        ' The card is found by its type because the active form changed while the activity was
        ' open.
        Dim oForm = modSDOne.SBOforms.Cast(Of SAPbouiCOM.Form).Last(Function(x) x.TypeEx = D)
        Dim oGrid As SAPbouiCOM.Grid = oForm.Items.Item("ZeGridTemp").Specific
        ' Back on the card once the activity's form is closed, its times show the new activity.
        Assert.Equal(F.Scalar("SELECT COUNT(*) FROM OCLG WHERE ""U_IXVINOR_Dossier"" = 'TST001'").ToString, oGrid.DataTable.Rows.Count.ToString)
        ' Choosing CardCode in cTmpG1 groups the times by partner: one collapse level, with
        ' Partenaire as the first column and C0001 in its first row.
        F.Run("select " & oForm.UniqueID & " cTmpG1 CardCode")
        Assert.Equal(1, oGrid.CollapseLevel)
        Assert.Equal("Partenaire", oGrid.DataTable.GetColumnName(0))
        Assert.Equal("C0001", oGrid.DataTable.GetValue(0, 0))
    End Sub

    <Fact>
    Public Sub FraisSaisisEnregistresPuisSupprimes()
        ' On the expenses tab (Fold5), a new row gets type KM and a description before the case is
        ' saved.
        Carte("set " & D & " tCodeDos TST001", "press " & D & " 1", "press " & D & " Fold5", "menu 1292",
              "select " & D & " ZeGridFrai Type 0 KM", "set " & D & " ZeGridFrai Descriptif 0 Trajet", "press " & D & " 1")
        ' The price comes from the seeded KM base price of 0.5.
        Assert.Equal(0.5, CDbl(F.Scalar("SELECT ""U_Prix"" FROM ""@IXVINOR_FRAIS"" WHERE ""U_Dossier"" = 'TST001'")))
        F.Run("click " & D & " ZeGridFrai RowsHeader 0", "menu 1293", "press " & D & " 1")
        Assert.Equal("0", F.Scalar("SELECT COUNT(*) FROM ""@IXVINOR_FRAIS"" WHERE ""U_Dossier"" = 'TST001'").ToString)
    End Sub

    <Fact>
    Public Sub PieceJointeAjouteePuisSupprimeeAvecSonFichier()
        ' A fresh folder for each run keeps this plan.txt apart from any earlier one.
        Dim sDir As String = IO.Path.Combine(IO.Path.GetTempPath, "sdone_pj_" & Guid.NewGuid.ToString("N"))
        IO.Directory.CreateDirectory(sDir) : IO.File.WriteAllText(IO.Path.Combine(sDir, "plan.txt"), "x")
        IXVINOR_ClassLib.Objets.LocalSaveSetting("SD-One", "Config", "RepertoireEtat", sDir)
        Carte("set " & D & " tCodeDos TST001", "press " & D & " 1", "press " & D & " Fold6")
        ' The choice runs on its own thread, started before bAddPJ is pressed, so it can answer
        ' the file dialog the press opens while Run waits. Join makes sure it has finished before
        ' the checks.
        Dim choix As New Threading.Thread(Sub() StandIn.Client.ChooseFile(sDir & "\plan.txt"))
        choix.Start()
        F.Run("press " & D & " bAddPJ")
        choix.Join()
        ' U_FileAccess holds the path of the attachment's stored file, which must exist after the
        ' add.
        Dim sFichier As String = F.Scalar("SELECT ""U_FileAccess"" FROM ""@IXVINOR_DOSSIER_PJ"" WHERE ""U_Dossier"" = 'TST001' AND ""U_FileName"" = 'plan.txt'").ToString
        Assert.True(IO.File.Exists(sFichier))
        Dim oGrid As SAPbouiCOM.Grid = modSDOne.SBOapp.Forms.ActiveForm.Items.Item("ZeGridPJ").Specific
        Dim r = Enumerable.Range(0, oGrid.DataTable.Rows.Count).First(Function(i) CStr(oGrid.DataTable.GetValue("Nom Fichier", i)) = "plan.txt")
        ' Deleting the row removes both the database row and the stored file.
        F.Run("click " & D & " ZeGridPJ RowsHeader " & r, "press " & D & " bDeletePJ")
        Assert.Equal("0", F.Scalar("SELECT COUNT(*) FROM ""@IXVINOR_DOSSIER_PJ"" WHERE ""U_FileName"" = 'plan.txt'").ToString)
        Assert.False(IO.File.Exists(sFichier))
    End Sub

    <Fact>
    Public Sub TableSupplementaireDuDossier()
        ' The administrator creates the user table with its case field and declares it in the settings; the add-on then restarts (its filters take the table's form).
        Dim oTable As SAPbobsCOM.UserTablesMD = modSDOne.SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
        oTable.TableName = "IXVINOR_MT" : oTable.TableDescription = "Mesures" : oTable.Add()
        ' The case link IXVINOR_Dossier and a free Note field, each alphanumeric with 20
        ' characters.
        For Each sChamp In {"IXVINOR_Dossier", "Note"}
            Dim oChamp As SAPbobsCOM.UserFieldsMD = modSDOne.SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oChamp.TableName = "@IXVINOR_MT" : oChamp.Name = sChamp : oChamp.Description = sChamp : oChamp.Type = SAPbobsCOM.BoFieldTypes.db_Alpha : oChamp.EditSize = 20
            Assert.Equal(0, oChamp.Add())
        Next
        ' The row declares IXVINOR_MT as visible, shown as Mesures, under the code MT used in the
        ' menu below.
        StandIn.Db.Execute("INSERT INTO ""@IXVINOR_PARAMTAB"" (""Code"", ""Name"", ""U_Name"", ""U_DisplayName"", ""U_Visible"") VALUES ('MT', 'MT', 'IXVINOR_MT', 'Mesures', 'Y')")
        modSDOne.LoadFilters()
        Carte("set " & D & " tCodeDos TST001", "press " & D & " 1")
        Dim sUid As String = modSDOne.SBOapp.Forms.ActiveForm.UniqueID
        Dim T As String = "IXVINOR_TabIXVINOR_MT"
        ' The menu ID joins the card's UID without its IXVINOR_Dos prefix and the code MT, e.g. a
        ' UID IXVINOR_Dos3 gives IXVINOR_TB-3-MT. The table's form then adds a row, takes a note
        ' and saves.
        F.Run("menu IXVINOR_TB-" & sUid.Replace("IXVINOR_Dos", "") & "-MT", "press " & T & " bAdd", "set " & T & " ZeGrid U_Note 0 relevé", "press " & T & " 1")
        Assert.Equal("relevé", F.Scalar("SELECT ""U_Note"" FROM ""@IXVINOR_MT"" WHERE ""U_IXVINOR_Dossier"" = 'TST001'"))
    End Sub

    <Fact>
    Public Sub DocumentsFiltresSyntheseEtDocumentsDeMarge()
        ' Order 1's lines are moved onto TST002, so the case has one sales document.
        StandIn.Db.Execute("UPDATE RDR1 SET ""U_IXVINOR_Dossier"" = 'TST002' WHERE ""DocEntry"" = 1")
        ' On the documents tab (Fold3), the filters show sales documents that are open and of type
        ' 17.
        Carte("set " & D & " tCodeDos TST002", "press " & D & " 1", "press " & D & " Fold3", "set " & D & " chDocVtes Y", "set " & D & " cOpenDoc Y",
              "set " & D & " cClosedDoc N", "select " & D & " cTypeDoc 17")
        Dim oGrid As SAPbouiCOM.Grid = modSDOne.SBOapp.Forms.ActiveForm.Items.Item("ZeGridDoc").Specific
        Assert.Equal("Commande client", oGrid.DataTable.GetValue("Type", 0))
        ' Showing only closed documents empties the grid, since the order is open.
        F.Run("set " & D & " cOpenDoc N", "set " & D & " cClosedDoc Y")
        Assert.True(oGrid.DataTable.IsEmpty)
        ' The closed-document choice is kept in the local settings under frmDossier.SavedData.
        Assert.Equal("Y", IXVINOR_ClassLib.Objets.LocalGetSetting("SD-One", "frmDossier.SavedData", "DocClosed", ""))
        F.Run("press " & D & " Fold7")
        ' The summary tab (Fold7) shows a non-zero order total equal to the sales total, since the
        ' order is the case's only sale.
        Assert.NotEqual("0", Uds("Commande"))
        Assert.Equal(Uds("Commande"), Uds("TotVentes"))
        ' On the margin tab (Fold9), the choose-from-list picks entry 1. The setting is stored by
        ' DocEntry, while the card shows the DocNum.
        F.Run("press " & D & " Fold9", "cfl " & D & " tDocMgEnt 1")
        Assert.Equal("1", F.Scalar("SELECT ""U_DocEntry"" FROM ""@IXVINOR_MARGES_PARAMS"" WHERE ""U_Dossier"" = 'TST002'").ToString)
        Assert.Equal(F.Scalar("SELECT ""DocNum"" FROM ORDR WHERE ""DocEntry"" = 1").ToString, Uds("DocMgEnt"))
    End Sub

    <Fact>
    Public Sub ZoneUtilisateurDefinieAfficheeEtEnregistree()
        Dim oUF As SAPbobsCOM.UserFieldsMD = modSDOne.SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        oUF.TableName = "@IXVINOR_DOSSIER" : oUF.Name = "Chef" : oUF.Description = "Chef de chantier" : oUF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha : oUF.EditSize = 30
        Assert.Equal(0, oUF.Add())
        ' Ticking the first row's displayed box in the user-field settings and saving marks the
        ' field as shown on the card.
        F.Run("menu IXVINOR_DefZUDossier", "check IXVINOR_DossierZU ZeGrid ""Affichée dans dossier"" 0", "press IXVINOR_DossierZU 1")
        Assert.Equal("Y", F.Scalar("SELECT ""U_IsDisplayed"" FROM ""@IXVINOR_DOSSIERZU"" WHERE ""U_FieldID"" = 'Chef'"))
        ' On Fold8 the field appears as an edit named EDIT followed by the field name; typing a
        ' value and saving writes the column.
        Carte("set " & D & " tCodeDos TST001", "press " & D & " 1", "press " & D & " Fold8", "set " & D & " EDITChef Dupont", "press " & D & " 1")
        Assert.Equal("Dupont", F.Scalar("SELECT ""U_Chef"" FROM ""@IXVINOR_DOSSIER"" WHERE ""Code"" = 'TST001'"))
    End Sub

    <Fact>
    Public Sub PiecesJointesDeMemeNomGardentChacuneSonContenu()
        ' Two files both named devis.txt, with different contents, are attached to TST002 in turn.
        Carte("set " & D & " tCodeDos TST002", "press " & D & " 1", "press " & D & " Fold6")
        For Each sContenu In {"a", "b"}
            ' Each file gets its own folder, since both carry the same name.
            Dim sDir As String = IO.Path.Combine(IO.Path.GetTempPath, "sdone_pj_" & Guid.NewGuid.ToString("N"))
            IO.Directory.CreateDirectory(sDir) : IO.File.WriteAllText(IO.Path.Combine(sDir, "devis.txt"), sContenu)
            Dim choix As New Threading.Thread(Sub() StandIn.Client.ChooseFile(sDir & "\devis.txt"))
            choix.Start()
            F.Run("press " & D & " bAddPJ")
            choix.Join()
        Next
        ' Casting the codes to integers returns the rows in the order they were added, even past
        ' nine.
        Dim lFichiers = StandIn.Db.Query("SELECT ""U_FileAccess"" FROM ""@IXVINOR_DOSSIER_PJ"" WHERE ""U_Dossier"" = 'TST002' AND ""U_FileName"" = 'devis.txt' ORDER BY CAST(""Code"" AS INTEGER)").Rows
        ' Each row's stored file keeps its own content, a then b, so the second attachment did not
        ' overwrite the first.
        Assert.Equal({"a", "b"}, lFichiers.Cast(Of Data.DataRow).Select(Function(r) IO.File.ReadAllText(CStr(r(0)))))
    End Sub
End Class
