Imports System.Text.RegularExpressions

''' <summary>The activity, service invoicing, purchase invoicing and quotation validation assistants.</summary>
<Collection("AddOn")>
Public Class AssistantsTests
    ''' <summary>
    ''' The fixture is shared by the whole "AddOn" collection, so every test here drives the same
    ''' add-on and database; each test therefore uses its own case codes, employees and document
    ''' numbers (AS1/4101, AS2/4102, …) so rows left by one test don't match another test's filters
    ''' or counts.
    ''' </summary>
    Private ReadOnly F As AddOnFixture

    Public Sub New(fixture As AddOnFixture)
        F = fixture
    End Sub

    Private Shared Sub Sql(sql As String, ParamArray args() As Object)
        StandIn.Db.Execute(sql, args)
    End Sub

    ''' <summary>
    ''' The guarded INSERT creates row '1' only when the table is empty, because an UPDATE on an
    ''' empty table would change nothing. The column name is spliced into the quoted identifier
    ''' "U_name", and the value is bound. With no WHERE, the UPDATE sets every row.
    ''' </summary>
    Private Shared Sub Param(name As String, value As String)
        Sql("INSERT INTO ""@IXVINOR_PARAMGENERAUX"" (""Code"", ""Name"") SELECT '1', '1' WHERE NOT EXISTS (SELECT 1 FROM ""@IXVINOR_PARAMGENERAUX"")")
        Sql("UPDATE ""@IXVINOR_PARAMGENERAUX"" SET ""U_" & name & """ = ?", value)
    End Sub

    ''' <summary>A case of C0001 with task T+code, whose responsible (an employee of its own) lets the filter show it alone.</summary>
    Private Shared Sub Dossier(code As String, emp As Integer, Optional type As String = "")
        ' The employee's empID is emp and his last name is the case code. Making him the case's
        ' responsible lets a filter on emp show this case alone.
        Sql("INSERT INTO OHEM (empID, firstName, lastName) VALUES (?, 'Resp', ?)", emp, code)
        Sql("INSERT INTO ""@IXVINOR_DOSSIER"" (""Code"", ""Name"", ""U_Libelle"", ""U_CardCode"", ""U_Responsable"", ""U_TypeDossier"") VALUES (?, ?, ?, 'C0001', ?, ?)", code, code, "Dossier " & code, emp, type)
        Sql("INSERT INTO ""@IXVINOR_TACHE"" (""Code"", ""Name"", ""U_Description"") VALUES (?, ?, 'Réglage')", "T" & code, "T" & code)
        ' The task follow-up row is keyed by emp as text. For example, Dossier("AS1", 4101) gives
        ' follow-up 4101 of case AS1 for task TAS1, order 1, so emp must also be unique across
        ' tests.
        Sql("INSERT INTO ""@IXVINOR_SUIVITACHE"" (""Code"", ""Name"", ""U_Dossier"", ""U_Tache"", ""U_Description"", ""U_Commentaires"", ""U_Ordre"") VALUES (?, ?, ?, ?, 'Réglage', 'Sur site', 1)", emp.ToString, emp.ToString, code, "T" & code)
    End Sub

    ''' <summary>Sales order n (DocEntry = DocNum) of the case: 2 SERV-H at 60 (with the task given), 1 DEPL at 40.</summary>
    Private Shared Sub Commande(n As Integer, dossier As String, Optional series As Integer = 0, Optional tache As String = "")
        ' Series uses INSERT … SELECT over NNM1 rows of object '17'. NULLIF turns 0 into NULL, so
        ' COALESCE falls back to MIN(Series): series 0 picks the lowest order series, and
        ' series:=100 keeps 100. The aggregate with no GROUP BY yields exactly one row, so exactly
        ' one order is inserted.
        Sql("INSERT INTO ORDR (DocEntry, DocNum, DocDate, DocDueDate, CardCode, CardName, CntctCode, NumAtCard, Series, U_IXVINOR_Dossier) SELECT ?, ?, CURRENT_DATE, CURRENT_DATE, 'C0001', 'Client Démo SA', 1, 'Réf', " &
            "COALESCE(NULLIF(?, 0), MIN(Series)), ? FROM NNM1 WHERE ObjectCode = '17'", n, n, series, dossier)
        Sql("INSERT INTO RDR1 (DocEntry, LineNum, VisOrder, ItemCode, Quantity, OpenQty, Price, LineTotal, VatGroup, U_IXVINOR_Dossier, U_IXVINOR_TACHEDossier) VALUES " &
            "(?, 0, 0, 'SERV-H', 2, 2, 60, 120, 'C1', ?, ?), (?, 1, 1, 'DEPL', 1, 1, 40, 40, 'C1', ?, '')", n, dossier, tache, n, dossier)
    End Sub

    ''' <summary>An open activity of the case linked to line 0 of order n, billed 60.</summary>
    Private Shared Sub Activite(code As Integer, dossier As String, n As Integer)
        Sql("INSERT INTO OCLG (ClgCode, CardCode, Recontact, BeginTime, ENDTime, AttendUser, Closed, Details, U_IXVINOR_Dossier, U_IXVINOR_LinkedObj, U_IXVINOR_LinkedOrder, " &
            "U_IXVINOR_LinkOrdrL, U_IXVINOR_FactuHT) VALUES (?, 'C0001', CURRENT_DATE, 900, 1200, 1, 'N', 'Intervention', ?, '17', ?, 0, 60)", code, dossier, n.ToString)
    End Sub

    ''' <summary>A cell of a grid as the client shows it.</summary>
    Private Function Cell(form As String, grid As String, col As String, row As Integer) As String
        ' The "show" output is parsed as text. The header line "  grid [Grid] rows=N : a | b"
        ' gives the column names. The row is searched for only after that grid's header, so an
        ' earlier grid's row with the same number is skipped; "*" after the row number is allowed.
        ' An unknown column gives IndexOf −1, and vals(−1) throws.
        Dim o = F.Run("show " & form)
        Dim cols = Regex.Match(o, "  " & grid & " \[Grid\] rows=\d+ : (.*)").Groups(1).Value.TrimEnd.Split({" | "}, StringSplitOptions.None)
        Dim vals = Regex.Match(o.Substring(o.IndexOf("  " & grid & " [")), "\n    " & row & "\*?: (.*)").Groups(1).Value.TrimEnd.Split({" | "}, StringSplitOptions.None)
        Return vals(Array.IndexOf(cols, col))
    End Function

    <Fact>
    Public Sub ActivitiesFromTheMenuAreDuplicatedAndOneIsLinkedToAnOrderLine()
        Dossier("AS1", 4101)
        Commande(4101, "AS1")
        ' The number after IXVINOR_AA in the menu's output identifies this form instance; it
        ' builds the right-click entry "IXVINOR_Add1-{n}-" used below.
        Dim n = Regex.Match(F.Run("menu IXVINOR_AssCreaActivite"), "IXVINOR_AA(\d+)").Groups(1).Value
        F.Run("select IXVINOR_AA cbResp 4101", "press IXVINOR_AA bFiltrer", "click IXVINOR_AA GR_1 Dossier 0", "answer 1", "press IXVINOR_AA BU_S",
              "set IXVINOR_AA GR_2 ""Nombre d'activités"" 2 1", "press IXVINOR_AA BU_S", "rightclick IXVINOR_AA GR_3 Dossier 0", $"menu IXVINOR_Add1-{n}-",
              "press IXVINOR_CBL 1", "answer 1", "press IXVINOR_AA BU_S", "click IXVINOR_AA GR_4 Document 1", "click IXVINOR_AA GR_5 Date 0",
              "press IXVINOR_AA BU_Aff", "press IXVINOR_AA BU_T")
        Assert.Equal(2L, CLng(F.Scalar("SELECT COUNT(*) FROM OCLG WHERE U_IXVINOR_Dossier = 'AS1' AND U_IXVINOR_LinkedTache = 'TAS1'")))
        Assert.Equal(1L, CLng(F.Scalar("SELECT COUNT(*) FROM OCLG WHERE U_IXVINOR_Dossier = 'AS1' AND U_IXVINOR_LinkedOrder = '4101' AND U_IXVINOR_LinkOrdrL = 0 AND U_IXVINOR_FactuHT = 60")))
    End Sub

    <Fact>
    Public Sub ActivitiesFromAnOrderFollowItsOpenServiceLines()
        Dossier("AS2", 4102)
        Commande(4102, "AS2", tache:="TAS2")
        ' The case comes from the order's user fields, shown beside it.
        If Not modSDOne.SBOapp.Menus.Item("6913").Checked Then F.Run("menu 6913")
        ' The client answers "opened <uid> (139)"; that uid addresses the order form in the
        ' commands that follow.
        Dim uid = Regex.Match(F.Run("open 139 4102"), "opened (\S+) \(139\)").Groups(1).Value
        ' The order's menus are built when it is saved.
        F.Run($"set {uid} 16 Activités", $"press {uid} 1", $"menu IXVINOR_GACADoc-{uid}-", "answer 1", "press IXVINOR_AA BU_S")
        ' Two activities for the two units of the line of the task, one for the line without a task.
        Assert.Equal(2L, CLng(F.Scalar("SELECT COUNT(*) FROM OCLG WHERE U_IXVINOR_Dossier = 'AS2' AND U_IXVINOR_LinkedTache = 'TAS2' AND U_IXVINOR_LinkedOrder = '4102' AND U_IXVINOR_LinkOrdrL = 0")))
        Assert.Equal(1L, CLng(F.Scalar("SELECT COUNT(*) FROM OCLG WHERE U_IXVINOR_Dossier = 'AS2' AND U_IXVINOR_LinkOrdrL = 1")))
    End Sub

    <Fact>
    Public Sub HoursAndTotalFollowTheTimesAndThePause()
        Dossier("AS3", 4103, "TPS")
        ' Time parameters for case type TPS enable the effective, travel and break hours.
        Sql("INSERT INTO ""@IXVINOR_PARAMTEMPS"" (""Code"", ""Name"", ""U_TypeDossier"", ""U_Effectif"", ""U_Trajet"", ""U_Pause"") VALUES ('TPS', 'TPS', 'TPS', 'Y', 'Y', 'Y')")
        F.Run("menu IXVINOR_AssCreaActivite", "select IXVINOR_AA cbResp 4103", "press IXVINOR_AA bFiltrer", "click IXVINOR_AA GR_1 Dossier 0", "answer 2", "press IXVINOR_AA BU_S",
              "set IXVINOR_AA GR_3 ""Taux horaire"" 0 60", "set IXVINOR_AA GR_3 ""Date de fin"" 0 20240101", "set IXVINOR_AA GR_3 ""Heure de début"" 0 1020", "set IXVINOR_AA GR_3 ""Heure de fin"" 0 1150")
        ' A Monday, 10:20 to 11:50: 1.5 hours, all effective (less than half the day), at 60 an hour.
        Assert.Equal("1.5", Cell("IXVINOR_AA", "GR_3", "Heures effectives", 0))
        ' 11:50 − 10:20 = 1.5 h, and 1.5 × 60 = 90.
        Assert.Equal("90", Cell("IXVINOR_AA", "GR_3", "Total", 0))
        ' The case type bills the break hours too.
        F.Run("set IXVINOR_AA GR_3 ""Heures de pause"" 0 2")
        ' 2 break hours are added: (1.5 + 2) × 60 = 210.
        Assert.Equal("210", Cell("IXVINOR_AA", "GR_3", "Total", 0))
        ' An end date after the start date is kept.
        F.Run("set IXVINOR_AA GR_3 ""Date de fin"" 0 20240103")
        ' The client shows dates as dd/MM/yyyy, so 20240103 reads 03/01/2024.
        Assert.Equal("03/01/2024", Cell("IXVINOR_AA", "GR_3", "Date de fin", 0))
        ' An activity the server refuses (unknown partner) leaves the form open with its rows.
        Assert.Contains("a échouée", F.Run("set IXVINOR_AA GR_3 Partenaire 0 C9999", "answer 2", "press IXVINOR_AA BU_S"))
        Assert.Contains("IXVINOR_AA", F.Run("forms"))
        ' The form is closed here so later tests that open the same assistant start fresh.
        F.Run("close IXVINOR_AA")
    End Sub

    <Fact>
    Public Sub InvoicingTwoActivitiesMakesADraftClosesTheTemplateLineAndLinksThemOnAdd()
        Dossier("AS4", 4104)
        ' The order is put in series 100, while SerieMod names the template series the assistant
        ' works with.
        Commande(4104, "AS4", series:=100)
        Param("SerieMod", "Modèles")
        Activite(94041, "AS4", 4104)
        Activite(94042, "AS4", 4104)
        F.Run("menu IXVINOR_AssFacturation", "select IXVINOR_AF cbDossier AS4", "press IXVINOR_AF bFiltrer", "answer 1", "press IXVINOR_AF bCreation",
              "check IXVINOR_AF gLineModel ""Clôturer la ligne"" 0", "press IXVINOR_AF bCloture")
        ' Both activities end up on one draft line: quantity 2 (one per activity) and 2 × 60 =
        ' 120, with both activity codes in U_IXVINOR_LinkAct.
        Assert.Equal(1L, CLng(F.Scalar("SELECT COUNT(*) FROM DRF1 WHERE U_IXVINOR_LinkAct LIKE '%94041%' AND U_IXVINOR_LinkAct LIKE '%94042%' AND Quantity = 2 AND LineTotal = 120")))
        Assert.Equal("C", F.Scalar("SELECT LineStatus FROM RDR1 WHERE DocEntry = 4104 AND LineNum = 0"))
        ' The invoice is added from its draft: its activities are closed and point at it.
        F.Run("press 133 1")
        ' The invoice's DocEntry is cast to text to match OCLG.DocEntry; DocType '13' marks the
        ' linked document as an invoice.
        Assert.Equal(2L, CLng(F.Scalar("SELECT COUNT(*) FROM OCLG T0 INNER JOIN OINV T1 ON CAST(T1.DocEntry AS VARCHAR) = T0.DocEntry WHERE ClgCode IN (94041, 94042) AND Closed = 'Y' AND T0.DocType = '13'")))
    End Sub

    <Fact>
    Public Sub InvoicingAnOrderTypedInTheClientLinksItsActivitiesToTheInvoiceOfItsDraft()
        Dossier("AS6", 4110)
        If Not modSDOne.SBOapp.Menus.Item("6913").Checked Then F.Run("menu 6913")
        ' The order is entered through client form 139: customer C0001, case AS6 in the header and
        ' on row 1, and SERV-H, 2 at 60. Saving lets the client assign the numbers, so DocNum is
        ' read back below.
        F.Run("open 139", "set 139 4 C0001", "set -139 U_IXVINOR_Dossier AS6", "set 139 38 1 1 SERV-H", "set 139 38 11 1 2", "set 139 38 14 1 60",
              "set 139 38 U_IXVINOR_Dossier 1 AS6", "press 139 1", "close 139")
        Dim n = CInt(F.Scalar("SELECT DocNum FROM ORDR WHERE U_IXVINOR_Dossier = 'AS6'"))
        Activite(94061, "AS6", n)
        Activite(94062, "AS6", n)
        ' A January 2020 date range excludes the order and activities created today, so the filter
        ' returns nothing.
        Assert.Contains("pas de résultat", F.Run("menu IXVINOR_AssFacturation", "set IXVINOR_AF tDateInf 01/01/2020", "set IXVINOR_AF tDateSup 31/01/2020", "press IXVINOR_AF bFiltrer"))
        ' The dates are cleared with an empty string before filtering on the case alone, then the
        ' draft is added as an invoice.
        F.Run("set IXVINOR_AF tDateInf """"", "set IXVINOR_AF tDateSup """"", "select IXVINOR_AF cbDossier AS6", "press IXVINOR_AF bFiltrer", "press IXVINOR_AF bCreation", "press 133 1")
        ' Besides the header link, each activity must appear in the LinkAct text of a line of its
        ' own invoice; || concatenates the code into the LIKE pattern.
        Assert.Equal(2L, CLng(F.Scalar("SELECT COUNT(*) FROM OCLG T0 INNER JOIN INV1 T1 ON CAST(T1.DocEntry AS VARCHAR) = T0.DocEntry AND T1.U_IXVINOR_LinkAct LIKE '%' || T0.ClgCode || '%' " &
                                         "WHERE ClgCode IN (94061, 94062) AND Closed = 'Y' AND T0.DocType = '13'")))
    End Sub

    <Fact>
    Public Sub QuantityLeftToInvoiceIsTheLineLessWhatItsActivitiesInvoice()
        Dossier("AS5", 4105)
        Commande(4105, "AS5")
        Activite(94051, "AS5", 4105)
        Activite(94052, "AS5", 4105)
        ' Row 3 is the first activity (rows 0-2 are groups); it is set to invoice 0.5.
        F.Run("menu IXVINOR_AssFacturation", "select IXVINOR_AF cbDossier AS5", "press IXVINOR_AF bFiltrer", "set IXVINOR_AF gActivites ""Qté à facturer"" 3 0.5")
        ' Rows 0-2 are the groups (case, document type, document); 2 ordered less 0.5 and 1.
        Assert.Equal("0.5", Cell("IXVINOR_AF", "gActivites", "Qté restante", 4))
        F.Run("set IXVINOR_AF gActivites ""Qté à facturer"" 4 3")
        ' Row 4 is set to 3, over the ordered 2; row 3 then shows 0, not 2 − 0.5 − 3 = −1.5.
        Assert.Equal("0", Cell("IXVINOR_AF", "gActivites", "Qté restante", 3))
        F.Run("close IXVINOR_AF")
    End Sub

    <Fact>
    Public Sub PurchaseInvoiceDraftOfAnOrderWithItsScannedFile()
        ' A fake scan in a temp folder, named by RepScan, is what the assistant lists for
        ' attaching.
        Dim dir = IO.Path.Combine(IO.Path.GetTempPath(), "sdone_scans")
        IO.Directory.CreateDirectory(dir)
        IO.File.WriteAllText(IO.Path.Combine(dir, "scan1.pdf"), "pdf")
        Param("RepScan", dir)
        Sql("INSERT INTO OCRD (CardCode, CardName, CardType) VALUES ('F4106', 'Fournisseur PJ', 'S')")
        ' Purchase order 4106 has one open line of 3 × 100 for supplier F4106, the base the draft
        ' must copy.
        Sql("INSERT INTO OPOR (DocEntry, DocNum, DocDate, DocDueDate, CardCode, CardName) VALUES (4106, 4106, CURRENT_DATE, CURRENT_DATE, 'F4106', 'Fournisseur PJ')")
        Sql("INSERT INTO POR1 (DocEntry, LineNum, VisOrder, ItemCode, Quantity, OpenQty, Price, LineTotal) VALUES (4106, 0, 0, 'MAT-001', 3, 3, 100, 300)")
        ' The menu needs a licence option that the licence server never grants.
        frmAssistantFactAchPJ.Load()
        F.Run("select IXVINOR_FAPJ cTypeDoc 22", "cfl IXVINOR_FAPJ tCardCode F4106", "click IXVINOR_FAPJ ZeDocs DocNum 0", "click IXVINOR_FAPJ ZeScans Fichier 0",
              "press IXVINOR_FAPJ bGenere")
        ' One draft of object '18' for F4106 must be based on order 4106 with quantity 3, and its
        ' attachment must be a file named scan1….
        Assert.Equal(1L, CLng(F.Scalar("SELECT COUNT(*) FROM ODRF T0 INNER JOIN DRF1 T1 ON T1.DocEntry = T0.DocEntry INNER JOIN ATC1 T2 ON T2.AbsEntry = T0.AtcEntry " &
                                         "WHERE T0.ObjType = '18' AND T0.CardCode = 'F4106' AND T1.BaseEntry = 4106 AND T1.Quantity = 3 AND T2.FileName LIKE 'scan1%'")))
        ' The scan leaves the folder once it is attached.
        Assert.False(IO.File.Exists(IO.Path.Combine(dir, "scan1.pdf")))
    End Sub

    ''' <summary>A quotation of one SERV-H line, the last one (DocEntry); returns its DocEntry.</summary>
    Private Shared Function Devis(card As String, total As Integer) As Integer
        ' The next DocEntry is the highest + 1, or 1 on an empty table. DocNum takes the same
        ' value.
        Dim n = CInt(StandIn.Db.Scalar("SELECT COALESCE(MAX(DocEntry), 0) + 1 FROM OQUT"))
        Sql("INSERT INTO OQUT (DocEntry, DocNum, DocDate, DocDueDate, CardCode, CardName, DocTotal, Series) SELECT ?, ?, CURRENT_DATE, CURRENT_DATE, ?, 'Devis', ?, MIN(Series) " &
            "FROM NNM1 WHERE ObjectCode = '23'", n, n, card, total)
        ' A single line whose price and total both equal total, so the line matches the header's
        ' DocTotal.
        Sql("INSERT INTO QUT1 (DocEntry, LineNum, VisOrder, ItemCode, Quantity, OpenQty, Price, LineTotal, VatGroup) VALUES (?, 0, 0, 'SERV-H', 1, 1, ?, ?, 'C1')", n, total, total)
        Return n
    End Function

    ''' <summary>Opens the validation assistant on the open quotation that is fromEnd-th from the last.</summary>
    Private Sub Assistant(fromEnd As Integer)
        F.Run("menu IXVINOR_SD-One_AssCom")
        ' The assistant starts on the first open quotation and "bSuiv" moves forward one. With 5
        ' open quotations and fromEnd = 2, it presses 3 times and lands on the second last.
        For i = 1 To CInt(F.Scalar("SELECT COUNT(*) FROM OQUT WHERE DocStatus = 'O'")) - fromEnd
            F.Run("press IXVINOR_VCom bSuiv")
        Next
        ' Service 1, case type TV and a label are the fields validation needs.
        F.Run("select IXVINOR_VCom cService 1", "select IXVINOR_VCom cTypeDoss TV", "set IXVINOR_VCom tLibelle Chantier")
    End Sub

    Private Shared Sub TypeDossierTV()
        ' The guarded insert lets several tests call this on the shared database without a
        ' duplicate key.
        Sql("INSERT INTO ""@IXVINOR_DOSSIERSTYPE"" (""Code"", ""Name"") SELECT 'TV', 'Type V' WHERE NOT EXISTS (SELECT 1 FROM ""@IXVINOR_DOSSIERSTYPE"" WHERE ""Code"" = 'TV')")
    End Sub

    <Fact>
    Public Sub QuotationsOfAProspectAndOfACustomerBecomeOrdersWithTheirCase()
        TypeDossierTV()
        Sql("INSERT INTO ""@IXVINOR_TACHE"" (""Code"", ""Name"", ""U_Description"") VALUES ('TTV', 'TTV', 'Mise en service')")
        ' Task TTV is attached to case type TV, and expense type FTV is a default at 25; each new
        ' case should receive both.
        Sql("INSERT INTO ""@IXVINOR_TACHESDOSSIERS"" (""Code"", ""Name"", ""U_IdTache"", ""U_TypeDossier"", ""U_Ordre"") VALUES ('4107', '4107', 'TTV', 'TV', 1)")
        Sql("INSERT INTO ""@IXVINOR_FRAISTYPE"" (""Code"", ""Name"", ""U_PrixBase"", ""U_Defaut"") VALUES ('FTV', 'FTV', 25, 'Y')")
        ' CardType 'L' makes L4107 a prospect; AVCRetype 'Y' allows turning it into a customer on
        ' validation.
        Sql("INSERT INTO OCRD (CardCode, CardName, CardType) VALUES ('L4107', 'Prospect V', 'L')")
        Param("AVCBloque", "Y")
        Param("AVCRetype", "Y")
        Devis("L4107", 100)
        Devis("C0001", 100)
        ' Assistant(2) starts on the prospect's quotation, the second last. The two presses of
        ' bValid validate it, then the customer's quotation, which is last.
        Assistant(2)
        F.Run("press IXVINOR_VCom bValid", "press IXVINOR_VCom bValid")
        Assert.Equal("C", F.Scalar("SELECT CardType FROM OCRD WHERE CardCode = 'L4107'"))
        For Each card In {"L4107", "C0001"}
            ' For each card, one order must point to a case of that card and of type TV, with
            ' follow-up task TTV and expense FTV.
            Assert.Equal(1L, CLng(F.Scalar("SELECT COUNT(*) FROM ORDR T0 INNER JOIN ""@IXVINOR_DOSSIER"" T1 ON T1.""Code"" = T0.U_IXVINOR_Dossier " &
                                             "INNER JOIN ""@IXVINOR_SUIVITACHE"" T2 ON T2.U_Dossier = T1.""Code"" AND T2.U_Tache = 'TTV' INNER JOIN ""@IXVINOR_FRAIS"" T3 ON T3.U_Dossier = T1.""Code"" AND T3.U_Type = 'FTV' " &
                                             "WHERE T0.CardCode = ? AND T1.U_CardCode = ? AND T1.U_TypeDossier = 'TV'", card, card)))
        Next
    End Sub

    <Fact>
    Public Sub AProspectIsRefusedWhenItMayNotBeRetyped()
        TypeDossierTV()
        Sql("INSERT INTO OCRD (CardCode, CardName, CardType) VALUES ('L4108', 'Prospect R', 'L')")
        Param("AVCBloque", "Y")
        ' With retyping refused, the prospect's quotation must not become an order.
        Param("AVCRetype", "N")
        Devis("L4108", 100)
        Assistant(1)
        Assert.Contains("n'est pas autorisée", F.Run("press IXVINOR_VCom bValid"))
        Assert.Equal(0L, CLng(F.Scalar("SELECT COUNT(*) FROM ORDR WHERE CardCode = 'L4108'")))
        ' Closing the assistant keeps its form out of later tests.
        F.Run("close IXVINOR_VCom")
    End Sub

    <Fact>
    Public Sub AServiceWithoutNextCaseNumberStopsTheValidation()
        TypeDossierTV()
        ' The user's own service, the only one offered, with its next number left empty.
        Dim nxt = F.Scalar("SELECT U_IXVINOR_Next FROM OUDP WHERE Code = 1")
        Sql("UPDATE OUDP SET U_IXVINOR_Next = '' WHERE Code = 1")
        Try
            Dim n = Devis("C0001", 100)
            Assistant(1)
            Assert.Contains("sans prochain numéro de dossier", F.Run("press IXVINOR_VCom bValid"))
            ' No order line may be based on this quotation (BaseType 23).
            Assert.Equal(0L, CLng(F.Scalar("SELECT COUNT(*) FROM RDR1 WHERE BaseType = 23 AND BaseEntry = ?", n)))
        Finally
            Sql("UPDATE OUDP SET U_IXVINOR_Next = ? WHERE Code = 1", nxt)
            F.Run("close IXVINOR_VCom")
        End Try
    End Sub

    <Fact>
    Public Sub AnOverCreditLimitAsksBeforeValidating()
        TypeDossierTV()
        Sql("INSERT INTO OCRD (CardCode, CardName, CardType, CreditLine) VALUES ('C4109', 'Client limité', 'C', 100)")
        Devis("C4109", 500)
        ' Credit and order limit checks are turned on only for this test and turned off again in
        ' Finally.
        Sql("UPDATE OADM SET OrderLimit = 'Y', CreditLimit = 'Y'")
        Try
            Assistant(1)
            ' 100 of credit, 500 ordered: 400 over; "Non" stops the validation.
            Assert.Matches("C4109 - Client limité"" a dépassé le plafond de crédit de 400", F.Run("answer 2", "press IXVINOR_VCom bValid"))
            Assert.Equal(0L, CLng(F.Scalar("SELECT COUNT(*) FROM ORDR WHERE CardCode = 'C4109'")))
        Finally
            Sql("UPDATE OADM SET OrderLimit = 'N', CreditLimit = 'N'")
            F.Run("close IXVINOR_VCom")
        End Try
    End Sub
End Class
