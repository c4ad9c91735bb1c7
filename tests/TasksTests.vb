''' <summary>Task list, tasks per case type, quick time entry, change of activity assignment.</summary>
<Collection("AddOn")>
Public Class TasksTests
    ''' <summary>
    ''' Shared fixture from the AddOn collection: Run plays UI commands and returns their text
    ''' output, and Scalar returns one value from the database.
    ''' </summary>
    Private ReadOnly F As AddOnFixture
    ''' <summary>
    ''' Form type ids that the Run commands use as form names: T is the task list, L links tasks to
    ''' case types and G is the quick time entry.
    ''' </summary>
    Private Const T = "IXVINOR_Taches", L = "IXVINOR_LiensTaches", G = "IXVINOR_TempsRapide"

    Public Sub New(fixture As AddOnFixture)
        F = fixture
    End Sub

    ''' <summary>
    ''' Parameters bind in order to the ? placeholders of the query.
    ''' </summary>
    Private Shared Sub Exec(q As String, ParamArray a() As Object)
        StandIn.Db.Execute(q, a)
    End Sub

    ''' <summary>
    ''' The code also serves as name and description, and an empty parent makes a top-level task.
    ''' </summary>
    Private Shared Sub Task(code As String, parent As String, ordre As Integer)
        Exec("INSERT INTO ""@IXVINOR_TACHE"" (""Code"", ""Name"", ""U_Description"", ""U_TacheSup"", ""U_Ordre"") VALUES (?, ?, ?, ?, ?)", code, code, code, parent, ordre)
    End Sub

    ''' <summary>
    ''' Gives "parent|order|subject|contents" for a task, or Nothing once the row is gone.
    ''' </summary>
    Private Function Tache(code As String) As Object
        Return F.Scalar("SELECT CONCAT(""U_TacheSup"", '|', ""U_Ordre"", '|', ""U_Sujet"", '|', ""U_Contenus"") FROM ""@IXVINOR_TACHE"" WHERE ""Code"" = ?", code)
    End Function

    ''' <summary>The grid row of the form's last "show" whose line holds text.</summary>
    Private Function GridRow(form As String, shown As String) As Integer
        ' (?m) makes ^ match at every line of the show output, so any indented line such as "  3*:
        ' D18B | …" matches, and its 3 is captured as the row.
        Dim m = Text.RegularExpressions.Regex.Match(F.Run("show " & form), "(?m)^\s+(\d+)\*?: [^\r\n]*" & Text.RegularExpressions.Regex.Escape(shown))
        Assert.True(m.Success, shown & " not shown")
        Return CInt(m.Groups(1).Value)
    End Function

    ''' <summary>
    ''' cols is the inside of a CONCAT, usually with '|' literals between columns, applied to the
    ''' case's activity in OCLG.
    ''' </summary>
    Private Function Activity(dossier As String, cols As String) As Object
        Return F.Scalar("SELECT CONCAT(" & cols & ") FROM OCLG WHERE ""U_IXVINOR_Dossier"" = ?", dossier)
    End Function

    ''' <summary>Opens the quick time entry with no other open entry and types one row per case, on the given day (else its default dates).</summary>
    Private Sub TimeRows(day As Date?, ParamArray dossiers() As String)
        ' Closing every open activity keeps earlier tests' entries off the form, so this call's
        ' cases start at row 0.
        Exec("UPDATE OCLG SET ""Closed"" = 'Y' WHERE ""Closed"" = 'N'")
        F.Run("menu IXVINOR_SD-One_SaisieTmp")
        For i = 0 To dossiers.Length - 1
            ' The case code doubles as its case type, so a time parameter keyed by type, such as
            ' D19B, applies to that case alone.
            Exec("INSERT INTO ""@IXVINOR_DOSSIER"" (""Code"", ""Name"", ""U_Libelle"", ""U_CardCode"", ""U_TypeDossier"") VALUES (?, ?, ?, 'C0001', ?)", dossiers(i), dossiers(i), "Dossier " & dossiers(i), dossiers(i))
            ' The form opens with one row, so only the later cases need a new row, added through
            ' menu 1292.
            If i > 0 Then F.Run("menu 1292")
            F.Run($"set {G} ZeGrid Dossier {i} {dossiers(i)}", $"select {G} ZeGrid Salarie {i} 1")
            ' Dates are typed as yyyyMMdd.
            If day.HasValue Then F.Run($"set {G} ZeGrid ""Date début"" {i} {day:yyyyMMdd}")
        Next
    End Sub

    Private Shared Function NextMonday() As Date
        ' DayOfWeek runs from Sunday = 0, so on a Wednesday (8 − 3) Mod 7 = 5 days ahead gives
        ' Monday, and on a Monday the result is today.
        Return Today.AddDays((8 - Today.DayOfWeek) Mod 7)
    End Function

    <Fact>
    Public Sub TaskListCreatesMovesAndDeletesTasks()
        ' S15 is created under A15 with type 1, subject 2 and "Appeler" typed through the contents
        ' text dialog.
        F.Run("menu IXVINOR_ListesTaches",
              $"set {T} tIdTache A15", $"set {T} tLibTache Parent", $"press {T} bAdd",
              $"set {T} tIdTache B15", $"press {T} bAdd",
              $"set {T} tIdTache S15", $"select {T} cTacheSup A15", $"select {T} cbType 1", $"select {T} cbSujet 2",
              $"dblclick {T} tContenus", "set active texte Appeler", "press active texte", $"press {T} bAdd")
        ' Order 10 is the proposal for the first child of a parent with no children yet.
        Assert.Equal("A15|10|2|Appeler", Tache("S15"))

        ' With the filter on A15, cell (0, 1) picks S15 to move and cell (0, 0) picks A15 to
        ' delete, as the asserts below show; "answer 1" is queued for the confirmation the delete
        ' raises.
        F.Run($"select {T} cFiltre A15", $"click {T} ZeGrid 0 1", $"select {T} cTacheSup B15", $"set {T} tOrdre 25", $"press {T} bAdd",
              $"select {T} cFiltre A15", $"click {T} ZeGrid 0 0", "answer 1", $"press {T} bDelete", $"close {T}")
        Assert.Equal("B15|25|2|Appeler", Tache("S15"))
        ' A15 can go because its only child moved to B15.
        Assert.Null(Tache("A15"))
    End Sub

    <Fact>
    Public Sub OrderProposalIsTheHighestSiblingOrderPlusTen()
        ' P16's children have orders 10 and 35, so its proposal is 35 + 10 = 45, while Q16 has no
        ' children and gets 10.
        Task("P16", "", 0) : Task("P16A", "P16", 10) : Task("P16B", "P16", 35) : Task("Q16", "", 0)
        Dim o = F.Run("menu IXVINOR_ListesTaches", $"select {T} cTacheSup P16", $"show {T}", $"select {T} cTacheSup Q16", $"show {T}", $"close {T}")
        ' (?s) lets .* cross lines, so the 45 must come before the 10, as the two shows ran.
        Assert.Matches("(?s)tOrdre [^\r\n]*= 45\b.*tOrdre [^\r\n]*= 10\b", o)
    End Sub

    <Fact>
    Public Sub DeleteIsRefusedWhileTheTaskIsUsed()
        Task("U17", "", 0) : Task("V17", "", 0) : Task("W17", "", 0) : Task("W17A", "W17", 10)
        ' U17 is used through a case type link, V17 is followed directly on case D17, and W17 is
        ' used only through W17A.
        Exec("INSERT INTO ""@IXVINOR_TACHESDOSSIERS"" (""Code"", ""Name"", ""U_IdTache"", ""U_TypeDossier"", ""U_Ordre"") VALUES ('9017', '9017', 'U17', 'T17', 10)")
        ' W17 is free, but its sub-task, which the delete takes with it, is followed on a case.
        Exec("INSERT INTO ""@IXVINOR_SUIVITACHE"" (""Code"", ""Name"", ""U_Dossier"", ""U_Tache"") VALUES ('9017', '9017', 'D17', 'V17'), ('9117', '9117', 'D17', 'W17A')")
        Dim o = F.Run("menu IXVINOR_ListesTaches", $"select {T} cFiltre U17", $"click {T} ZeGrid 0 0", "answer 1", $"press {T} bDelete",
                      $"select {T} cFiltre V17", $"click {T} ZeGrid 0 0", "answer 1", $"press {T} bDelete",
                      $"select {T} cFiltre W17", $"click {T} ZeGrid 0 0", "answer 1", $"press {T} bDelete", $"close {T}")
        ' Each of the three deletes is refused.
        Assert.Equal(3, Text.RegularExpressions.Regex.Matches(o, "Impossible de supprimer la tâche").Count)
        ' All four rows remain, W17A among them.
        Assert.Equal(4, CInt(F.Scalar("SELECT COUNT(*) FROM ""@IXVINOR_TACHE"" WHERE ""Code"" IN ('U17', 'V17', 'W17', 'W17A')")))
    End Sub

    <Fact>
    Public Sub TasksPerCaseTypeAddReorderRemove()
        Exec("INSERT INTO ""@IXVINOR_DOSSIERSTYPE"" (""Code"", ""Name"") VALUES ('T16', 'Type 16'), ('U16', 'Autre type 16')")
        Task("E16", "", 0) : Task("E16A", "E16", 10) : Task("F16", "", 0) : Task("F16A", "F16", 10)
        ' F16 is linked to another case type too: its order there must not follow T16's.
        Exec("INSERT INTO ""@IXVINOR_TACHESDOSSIERS"" (""Code"", ""Name"", ""U_IdTache"", ""U_TypeDossier"", ""U_Ordre"") VALUES ('16', '16', 'F16', 'U16', 50)")
        ' Row 2 of T16's grid has its order set to 5, then the card is reopened and row 0 is
        ' deleted.
        Dim o = F.Run("menu IXVINOR_LiensTaches", $"select {L} cDossier T16", $"select {L} cTacheSup E16", $"select {L} cTache F16A",
              $"set {L} ZeGrid Ordre 2 5", $"press {L} bEnd", "menu IXVINOR_LiensTaches", $"select {L} cDossier T16",
              $"click {L} ZeGrid 0 2", "answer 1", $"press {L} bDelete", $"select {L} cDossier U16", $"close {L}")
        ' No message starting "SD-One (" appears anywhere in the run's output.
        Assert.DoesNotContain("SD-One (", o)
        ' string_agg sorts by type then task, so the expected text has a fixed order: T16 loses
        ' E16, and U16's F16 keeps its 50.
        Assert.Equal("T16:F16:5,T16:F16A:40,U16:F16:50", F.Scalar("SELECT string_agg(CONCAT(""U_TypeDossier"", ':', ""U_IdTache"", ':', ""U_Ordre""), ',' ORDER BY ""U_TypeDossier"", ""U_IdTache"") FROM ""@IXVINOR_TACHESDOSSIERS"" WHERE ""U_TypeDossier"" IN ('T16', 'U16')"))
    End Sub

    <Fact>
    Public Sub TaskCreatedFromTheCaseIsFollowedWithItsStatus()
        Exec("INSERT INTO ""@IXVINOR_DOSSIER"" (""Code"", ""Name"", ""U_Libelle"", ""U_CardCode"") VALUES ('D24', 'D24', 'Dossier 24', 'C0001')")
        Exec("INSERT INTO ""@IXVINOR_TACHESTATUS"" (""Code"", ""Name"") VALUES ('ENC', 'En cours')")
        Task("G24", "", 0)
        Exec("INSERT INTO ""@IXVINOR_SUIVITACHE"" (""Code"", ""Name"", ""U_Dossier"", ""U_Tache"") VALUES ('9024', '9024', 'D24', 'G24')")
        ' Its entry point, as the case card's tasks tab calls it.
        frmCreationTacheDossier.Load("D24", "")
        Const C = "IXVINOR_CreaTacheDos"
        ' OK pressed before the parent task is chosen is refused, and the form keeps what was typed.
        F.Run($"set {C} tIdTache H24", $"set {C} tLibTache Nouvelle", $"press {C} 1",
              $"select {C} cTacheSup G24", $"select {C} cbStatus ENC", $"select {C} cbType 1", $"set {C} tDateDeb 20260105", $"set {C} tDateFin 20260109",
              $"set {C} tDateFinPr 20260109", $"press {C} 1")
        ' "Nouvelle" was typed before the refused OK, so finding it proves the form kept it
        ' through to the saved task.
        Assert.Equal("Nouvelle|G24|ENC", F.Scalar("SELECT CONCAT(T.""U_Description"", '|', T.""U_TacheSup"", '|', S.""U_Status"") FROM ""@IXVINOR_TACHE"" T JOIN ""@IXVINOR_SUIVITACHE"" S ON S.""U_Tache"" = T.""Code"" WHERE T.""Code"" = 'H24'"))
    End Sub

    <Fact>
    Public Sub TasksAddedToTheCaseLeaveItUnfrozenWhenAddingFails()
        Exec("INSERT INTO ""@IXVINOR_DOSSIER"" (""Code"", ""Name"", ""U_Libelle"", ""U_CardCode"") VALUES ('D25', 'D25', 'Dossier 25', 'C0001')")
        Task("K25", "", 0) : Task("K25A", "K25", 10)
        Exec("INSERT INTO ""@IXVINOR_SUIVITACHE"" (""Code"", ""Name"", ""U_Dossier"", ""U_Tache"") VALUES ('9025', '9025', 'D25', 'K25')")
        Const D = "IXVINOR_Dossier", S = "IXVINOR_SelectTaches"
        ' The case card test needs some form open, so menu IXVINOR_DefZUDossier is opened when
        ' none is.
        If modSDOne.SBOapp.Forms.Count = 0 Then F.Run("menu IXVINOR_DefZUDossier")
        ' The sub-task list is opened, then the card's sub-task box unticked: adding fails on the group column.
        F.Run("menu IXVINOR_SD-One_Dossiers", $"set {D} tCodeDos D25", $"press {D} 1", $"press {D} Fold2", $"press {D} 176",
              $"set {D} cSousTache N", $"click {S} ZeGrid RowsHeader 0", $"press {S} bSelect")
        ' Last picks the most recent case card in the add-on's form list.
        Assert.False(modSDOne.SBOforms.Cast(Of SAPbouiCOM.Form).Last(Function(x) x.TypeEx = D).Frozen)
        F.Run($"close {S}", $"close {D}")
    End Sub

    <Fact>
    Public Sub QuickTimeEntrySavesReloadsAndRemovesActivities()
        ' Both rows fall on the same Monday, whose default hours the asserts show as 900 to 1800.
        TimeRows(NextMonday(), "D18A", "D18B")
        F.Run($"set {G} ZeGrid ""Hr fin"" 1 1200", $"set {G} ZeGrid ""Taux horaire"" 0 60", $"press {G} bOk")
        ' D18A keeps the default 900 to 1800 and its rate of 60.
        Assert.Equal("60|900|1800", Activity("D18A", "CAST(""U_IXVINOR_Taux"" AS INT), '|', ""BeginTime"", '|', ""ENDTime"""))
        ' D18B's effective hours are 3, from 900 to its typed end of 1200.
        Assert.Equal("3|1|1200", Activity("D18B", "CAST(""U_IXVINOR_Effectif"" AS INT), '|', ""AttendUser"", '|', ""ENDTime"""))

        ' GridRow looks the row up in the reloaded form instead of assuming D18B is still row 1.
        F.Run($"click {G} ZeGrid Dossier {GridRow(G, "D18B")}", "menu 1293", $"close {G}")
        Assert.Null(Activity("D18B", """ClgCode"""))
        Assert.NotNull(Activity("D18A", """ClgCode"""))
    End Sub

    <Fact>
    Public Sub RemovingARowLeavesTheFormUnfrozen()
        ' The first check removes a row on a fresh, empty form.
        F.Run("menu IXVINOR_SD-One_SaisieTmp", "menu 1293")
        Assert.False(modSDOne.SBOapp.Forms.ActiveForm.Frozen)
        F.Run($"close {G}")
        ' The first row's saved activity can't be updated (its partner is gone), so its removal fails.
        Exec("UPDATE OCLG SET ""Closed"" = 'Y' WHERE ""Closed"" = 'N'")
        ' Activity 9047 carries partner C9047, so the update on removal fails for it.
        Exec("INSERT INTO OCLG (""ClgCode"", ""CardCode"", ""Recontact"", ""endDate"", ""BeginTime"", ""ENDTime"", ""AttendUser"", ""U_IXVINOR_Dossier"") " &
            "VALUES (9047, 'C9047', CURRENT_DATE, CURRENT_DATE, 900, 1000, 1, 'D47'), (9147, 'C0001', CURRENT_DATE, CURRENT_DATE, 1000, 1100, 1, 'D47')")
        F.Run("menu IXVINOR_SD-One_SaisieTmp", $"click {G} ZeGrid Dossier 0", "menu 1293")
        Assert.False(modSDOne.SBOapp.Forms.ActiveForm.Frozen)
        F.Run($"close {G}")
        ' Closing both activities keeps them out of later forms.
        Exec("UPDATE OCLG SET ""Closed"" = 'Y' WHERE ""ClgCode"" IN (9047, 9147)")
    End Sub

    <Fact>
    Public Sub TotalIsTheRateTimesTheHoursTheCaseTypeCounts()
        ' The parameter row applies to D19B only, and D19A has none.
        Exec("INSERT INTO ""@IXVINOR_PARAMTEMPS"" (""Code"", ""Name"", ""U_TypeDossier"", ""U_Effectif"", ""U_Trajet"", ""U_Pause"") VALUES ('9019', '9019', 'D19B', 'Y', 'N', 'Y')")
        TimeRows(NextMonday(), "D19A", "D19B")
        Dim o = F.Run($"set {G} ZeGrid ""Taux horaire"" 0 50", $"set {G} ZeGrid ""Taux horaire"" 1 50", $"show {G}", $"close {G}")
        ' D19A counts all 9 default hours: 50 × 9 = 450, whereas D19B's parameter row leaves 8: 50
        ' × 8 = 400.
        Assert.Matches("D19A[^\r\n]*\| 450 \|", o)
        Assert.Matches("D19B[^\r\n]*\| 400 \|", o)
    End Sub

    <Fact>
    Public Sub HoursAtTheEdgesOfTheDayAreSaved()
        TimeRows(NextMonday(), "D20")
        F.Run($"set {G} ZeGrid ""Hr début"" 0 0", $"set {G} ZeGrid ""Hr fin"" 0 2359", $"press {G} bOk", $"close {G}")
        ' Both edge hours are stored exactly as typed.
        Assert.Equal("0|2359", Activity("D20", """BeginTime"", '|', ""ENDTime"""))
    End Sub

    <Fact>
    Public Sub HoursWithinOneDayOfTheDefaultDatesAreAllEffective()
        TimeRows(Nothing, "D22")
        Dim o = F.Run($"set {G} ZeGrid ""Hr début"" 0 1000", $"set {G} ZeGrid ""Hr fin"" 0 1230", $"show {G}", $"close {G}")
        ' 1000 to 1230 gives 2.5 hours, and the next two columns stay 0.
        Assert.Matches("D22[^\r\n]*\| 1000 \| 1230 \| 2.5 \| 0 \| 0 \|", o)
    End Sub

    <Fact>
    Public Sub StartHourSplitsIntoHoursAndMinutes()
        TimeRows(NextMonday(), "D21")
        ' The span runs from Monday 1359 to Tuesday, and 1359 is read as 13 h 59 min.
        F.Run($"set {G} ZeGrid ""Date fin"" 0 {NextMonday().AddDays(1):yyyyMMdd}", $"set {G} ZeGrid ""Hr début"" 0 1359", $"press {G} bOk", $"close {G}")
        ' Rounding to two places keeps the check free of floating-point noise.
        Assert.Equal(11.02, Math.Round(CDbl(Activity("D21", """U_IXVINOR_Effectif""")), 2))
    End Sub

    <Fact>
    Public Sub ADayWithoutScheduleInTheSpanCountsNoHours()
        ' Saturday's schedule has no end hour.
        Const H = "UPDATE ""@IXVINOR_PARAMHORAIRES"" SET ""U_HeureFin"" = ? WHERE ""Code"" = '06'"
        ' Saturday's end hour is kept so that Finally can restore it for later tests.
        Dim fin = F.Scalar("SELECT ""U_HeureFin"" FROM ""@IXVINOR_PARAMHORAIRES"" WHERE ""Code"" = '06'")
        Exec(H, DBNull.Value)
        Try
            ' Monday + 4 is Friday and Monday + 7 is the following Monday, so the span covers the
            ' Saturday with no end hour.
            TimeRows(NextMonday().AddDays(4), "D52")
            Dim o = F.Run($"set {G} ZeGrid ""Date fin"" 0 {NextMonday().AddDays(7):yyyyMMdd}", $"show {G}", $"close {G}")
            Assert.Matches("D52[^\r\n]*\| 900 \| 1800 \| 16 \| 2 \| 0 \|", o)
        Finally
            Exec(H, fin)
        End Try
    End Sub

    <Fact>
    Public Sub ActivitiesMoveFromTheOrderToItsReserveInvoice()
        Exec("INSERT INTO ORDR (""DocEntry"", ""DocNum"", ""CardCode"") VALUES (923, 923, 'C0001')")
        Exec("INSERT INTO RDR1 (""DocEntry"", ""LineNum"", ""ItemCode"", ""U_IXVINOR_Dossier"") VALUES (923, 0, 'SERV-H', 'D23')")
        ' A second open reserve invoice of the order, and an activity of the order line that belongs to another case.
        Exec("INSERT INTO OINV (""DocEntry"", ""DocNum"", ""CardCode"", ""isIns"") VALUES (924, 824, 'C0001', 'Y'), (925, 825, 'C0001', 'Y')")
        Exec("INSERT INTO INV1 (""DocEntry"", ""LineNum"", ""BaseType"", ""BaseEntry"", ""BaseLine"", ""U_IXVINOR_Dossier"") VALUES (924, 3, 17, 923, 0, 'D23'), (925, 0, 17, 923, 0, 'D23')")
        Exec("INSERT INTO OCLG (""ClgCode"", ""CardCode"", ""Recontact"", ""BeginTime"", ""ENDTime"", ""AttendUser"", ""U_IXVINOR_Dossier"", ""U_IXVINOR_LinkedObj"", ""U_IXVINOR_LinkedOrder"", ""U_IXVINOR_LinkOrdrL"") " &
            "VALUES (9023, 'C0001', CURRENT_DATE, 900, 1000, 1, 'D23', '17', '923', 0), (9123, 'C0001', CURRENT_DATE, 900, 1000, 1, 'D23X', '17', '923', 0)")
        ' 9123 belongs to case D23X and must stay on the order.
        F.Run("menu IXVINOR_ChangAffActDoc")
        F.Run($"click IXVINOR_ChangAffActDoc grCmd 0 {GridRow("IXVINOR_ChangAffActDoc", "923 | 824")}", "press IXVINOR_ChangAffActDoc bAff")
        Assert.Equal("13|824|3|924", F.Scalar("SELECT CONCAT(""U_IXVINOR_LinkedObj"", '|', ""U_IXVINOR_LinkedOrder"", '|', ""U_IXVINOR_LinkOrdrL"", '|', ""DocEntry"") FROM OCLG WHERE ""ClgCode"" = 9023"))
        Assert.Equal("17", F.Scalar("SELECT ""U_IXVINOR_LinkedObj"" FROM OCLG WHERE ""ClgCode"" = 9123"))
    End Sub
End Class
