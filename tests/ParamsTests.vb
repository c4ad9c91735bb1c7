''' <summary>Settings, numbering, activity fields, case codes of lines, item search,
''' activity of a purchase order, activity durations, printing.</summary>
<Collection("AddOn")>
Public Class ParamsTests
    ''' <summary>
    ''' The collection's shared fixture, used for client commands and database reads.
    ''' </summary>
    Private ReadOnly F As AddOnFixture
    ''' <summary>
    ''' Form types of the general settings form and of the department numbering form.
    ''' </summary>
    Private Const PG = "IXVINOR_ParamGen", NUM = "IXVINOR_NumDossiers"
    ''' <summary>The report folder of the print tests: the standard pack, installed once.</summary>
    Private Shared ReadOnly Rpt As String = IO.Path.Combine(IO.Path.GetTempPath, "sdone_rpt_" & Guid.NewGuid.ToString("N"))

    Public Sub New(fixture As AddOnFixture)
        F = fixture
    End Sub

    ''' <summary>
    ''' Runs a statement whose ? placeholders take the given values in order.
    ''' </summary>
    Private Shared Sub Exec(q As String, ParamArray a() As Object)
        StandIn.Db.Execute(q, a)
    End Sub

    ''' <summary>
    ''' Makes sure the single settings row with code 1 exists, then sets the column U_ plus name on
    ''' it; only the value goes in as a parameter, the name is part of the SQL.
    ''' </summary>
    Private Shared Sub Setting(name As String, value As String)
        Exec("INSERT INTO ""@IXVINOR_PARAMGENERAUX"" (""Code"", ""Name"") SELECT '1', '1' WHERE NOT EXISTS (SELECT 1 FROM ""@IXVINOR_PARAMGENERAUX"")")
        Exec("UPDATE ""@IXVINOR_PARAMGENERAUX"" SET ""U_" & name & """ = ?", value)
    End Sub

    ''' <summary>Points the settings at the print tests' folder with two reports of the order form (139);
    ''' the first time, installs the standard pack there and restarts filters and menus as SD-One would.</summary>
    Private Shared Sub Reports()
        ' The settings point at the folder on every call, not only the first.
        Setting("CheminRpt", Rpt)
        ' Read before the folder is created, so it stays true for the rest of this first call.
        Dim first = Not IO.Directory.Exists(Rpt)
        If first Then
            IO.Directory.CreateDirectory(Rpt)
            ' The standard pack is copied into the new folder, and ImportStandardRpt must report
            ' success.
            Assert.True(frmParamGeneraux.ImportStandardRpt())
        End If
        For Each n In {"Cmd1", "Cmd2"}
            ' Both report files are rewritten on every call.
            IO.File.WriteAllText(IO.Path.Combine(Rpt, n & ".rpt"), "Commande " & n & vbLf & "Societe;STRING;N" & vbLf)
            ' The insert is skipped when the code exists, so repeated calls leave one row per
            ' report, attached to form type 139 and not shown as a menu.
            Exec("INSERT INTO ""@IXVINOR_SD_IMPR"" (""Code"", ""Name"", ""U_RptFile"", ""U_MenuName"", ""U_FormType"", ""U_IsMenu"") SELECT ?, ?, ?, ?, '139', 'N' WHERE NOT EXISTS (SELECT 1 FROM ""@IXVINOR_SD_IMPR"" WHERE ""Code"" = ?)", n, n, n & ".rpt", "Commande " & n, n)
        Next
        ' Only the first call reloads filters and menus, which makes the menus of the installed
        ' pack available.
        If first Then modSDOne.LoadFilters() : modSDOne.InitMenu()
    End Sub

    ''' <summary>Runs the actions and returns what the client showed until the print thread's report.</summary>
    Private Function Printed(ParamArray actions() As String) As String
        ' The client's writer is replaced by a synchronized one because the print thread writes
        ' from another thread.
        Dim old = StandIn.Client.Output, sw As New IO.StringWriter
        StandIn.Client.Output = IO.TextWriter.Synchronized(sw)
        Try
            F.Run(actions)
            ' The wait polls every 100 ms for the [etat] line of the printed report and gives up
            ' after 20 seconds. It returns whatever was captured, so the assertions report the
            ' miss.
            Dim limit = Now.AddSeconds(20)
            While Not sw.ToString.Contains("[etat]") AndAlso Now < limit
                Threading.Thread.Sleep(100)
            End While
            Return sw.ToString
        Finally
            ' The old writer is put back even when a command throws.
            StandIn.Client.Output = old
        End Try
    End Function

    ''' <summary>Opens the prompt of the standard menu report: its UID, and a function typing a value into the field of a label.</summary>
    Private Function Prompt() As (Uid As String, Typed As Func(Of String, String, String))
        Reports()
        ' show active dumps the prompt form, and both its UID and the items of its labels are read
        ' from that dump.
        Dim shown = F.Run("menu IXVINOR_SD_PRINT1", "show active")
        ' Takes the UID that follows opened in the output.
        Dim fp = Text.RegularExpressions.Regex.Match(shown, "opened (IXVINOR_FP\d+)").Groups(1).Value
        ' Typed finds the static text whose value equals the label and uses its Select0 number as
        ' the item. For example, a line StaticSelect01 [StaticText] = Client gives set <uid>
        ' Select01 "C0001".
        Return (fp, Function(label, v) $"set {fp} {Text.RegularExpressions.Regex.Match(shown, "Static(Select0\d+) \[StaticText\] = " & label).Groups(1).Value} ""{v}""")
    End Function

    ''' <summary>Answers the WinForms file dialog of the settings with a path; returns once the bubble is gone.</summary>


    Private Function Impr(rptFile As String, col As String) As String
        ' Reads one column of a report file's print row; the column name is part of the SQL and
        ' the file name is a parameter.
        Return CStr(F.Scalar("SELECT ""U_" & col & """ FROM ""@IXVINOR_SD_IMPR"" WHERE ""U_RptFile"" = ?", rptFile))
    End Function

    <Fact>
    Public Sub SettingsReportsExtraTablesAndSqlReinstall()
        ' A fresh report folder and a source folder beside it, both named from a new GUID.
        Dim dir = IO.Path.Combine(IO.Path.GetTempPath, "sdone_j11_" & Guid.NewGuid.ToString("N")), src = dir & "_src"
        IO.Directory.CreateDirectory(dir) : IO.Directory.CreateDirectory(src)
        For Each n In {"Ventes.rpt", "Ventes.txt", "Form.rpt"}
            IO.File.WriteAllText(IO.Path.Combine(src, n), "x")
        Next
        IXVINOR_ClassLib.Objets.LocalSaveSetting("SD-One", "Config", "RepertoireEtat", src)
        ' Saving a new report path, with advanced search on two levels, imports the standard
        ' reports into it, as the message and ListeDossiers.rpt show.
        Dim o = F.Run("menu " & PG, $"set {PG} tCheminRpt {dir}", $"set {PG} cRechAv Y", $"set {PG} tNbNiv 2", $"press {PG} 1")
        Assert.Contains("importés", o)
        Assert.Equal(dir & "|Y|2", F.Scalar("SELECT CONCAT(""U_CheminRpt"", '|', ""U_RechAv"", '|', ""U_NbNiveau"") FROM ""@IXVINOR_PARAMGENERAUX"""))
        Assert.True(IO.File.Exists(IO.Path.Combine(dir, "ListeDossiers.rpt")))

        F.Run($"press {PG} Fold2", $"press {PG} bAddMenu")
        ' The file dialog of bAddMenu is answered with Ventes.rpt, which becomes a menu report.
        F.ChooseFile(src & "\Ventes.rpt")
        Assert.Equal("Y", Impr("Ventes.rpt", "IsMenu"))
        ' Ventes has no name yet: the next add stops on it and leaves every print row as it was.
        Dim count = F.Scalar("SELECT COUNT(*) FROM ""@IXVINOR_SD_IMPR""").ToString
        F.Run($"press {PG} bAddMenu")
        F.ChooseFile(src & "\Form.rpt")
        ' After the refused add, the row count and the Ventes menu flag are unchanged.
        Assert.Equal(count & "|Y", F.Scalar("SELECT COUNT(*) FROM ""@IXVINOR_SD_IMPR""").ToString & "|" & Impr("Ventes.rpt", "IsMenu"))
        ' Once Ventes has a name, bParam attaches Ventes.txt as its parameter file.
        F.Run($"set {PG} ZeGridMenu ""Nom Menu"" 1 Ventes", $"click {PG} ZeGridMenu RowsHeader 1", $"press {PG} bParam")
        F.ChooseFile(src & "\Ventes.txt")
        Assert.Equal("Ventes|Ventes.txt", Impr("Ventes.rpt", "MenuName") & "|" & Impr("Ventes.rpt", "ParamFile"))
        ' The imported standard report already carries its own parameter file.
        Assert.Equal("ListeDossiers.txt", Impr("ListeDossiers.rpt", "ParamFile"))

        ' bAddDoss adds Form.rpt as a form report, and its row is found by its model file name.
        F.Run($"press {PG} bAddDoss")
        F.ChooseFile(src & "\Form.rpt")
        Dim dt = modSDOne.SBOforms.Cast(Of SAPbouiCOM.Form).Last(Function(x) x.TypeEx = PG).Items.Item("ZeGridDos").Specific.DataTable
        Dim row = Enumerable.Range(0, dt.Rows.Count).First(Function(i) CStr(dt.GetValue("Fichier Modèle", i)) = "Form.rpt")
        F.Run($"set {PG} ZeGridDos ""Nom Impression"" {row} Bon", $"set {PG} ZeGridDos ""Type Formulaire"" {row} 140", $"press {PG} 1")
        Assert.Equal("140", Impr("Form.rpt", "FormType"))
        ' Deleting the row removes the print row and the copy of Form.rpt in the report folder.
        F.Run($"click {PG} ZeGridDos RowsHeader {row}", $"press {PG} bDelDos")
        Assert.Equal("0", F.Scalar("SELECT COUNT(*) FROM ""@IXVINOR_SD_IMPR"" WHERE ""U_RptFile"" = 'Form.rpt'").ToString)
        Assert.False(IO.File.Exists(IO.Path.Combine(dir, "Form.rpt")))

        ' On Fold4 an extra table IXVINOR_XT is declared with the menu name Extra.
        F.Run($"press {PG} Fold4", $"press {PG} bAddTab", $"set {PG} ZeTbSup Table 0 IXVINOR_XT", $"set {PG} ZeTbSup ""Menu affiché"" 0 Extra", $"press {PG} 1")
        Assert.Equal("Extra", F.Scalar("SELECT ""U_DisplayName"" FROM ""@IXVINOR_PARAMTAB"" WHERE ""U_Name"" = 'IXVINOR_XT'"))
        ' On Fold1, bInitSQL, with its confirmation answered, reinstalls the SQL procedures.
        Assert.Contains("Procédures SQL ré-installées", F.Run($"press {PG} Fold1", "answer 1", $"press {PG} bInitSQL"))
        F.Run("close " & PG)
    End Sub

    ''' <summary>Types the Technique department's next number and counter width on the numbering form and saves.</summary>
    Private Function Numbering(nextNumber As String, width As String) As String
        ' The department's row is found by its Service column, not by position.
        Dim dt = modSDOne.SBOforms.Cast(Of SAPbouiCOM.Form).Last(Function(x) x.TypeEx = NUM).Items.Item("ZeGrid").Specific.DataTable
        Dim r = Enumerable.Range(0, dt.Rows.Count).First(Function(i) CStr(dt.GetValue("Service", i)) = "Technique")
        ' Returns the client output of the save, which holds either the confirmation or the
        ' refusal message.
        Return F.Run($"set {NUM} ZeGrid ""Prochain dossier"" {r} {nextNumber}", $"set {NUM} ZeGrid ""Increment du compteur sur x caractères"" {r} {width}", $"press {NUM} 1")
    End Function

    Private Function NextOfTechnique() As String
        ' Gives the Technique department's next number and counter width as next/width.
        Return CStr(F.Scalar("SELECT CONCAT(""U_IXVINOR_Next"", '/', ""U_IXVINOR_Cpt"") FROM OUDP WHERE ""Name"" = 'Technique'"))
    End Function

    <Fact>
    Public Sub DepartmentNextNumberAndCounterSavedAndAShortOneRefused()
        F.Run("menu IXVINOR_Numerotation")
        ' T0042 with a counter width of 4 is saved and stored as T0042/4.
        Assert.Contains("Sauvegarde de la numérotation effectuée", Numbering("T0042", "4"))
        Assert.Equal("T0042/4", NextOfTechnique())
        ' T042 with width 3 is refused with the five-character message, and the stored T0042/4
        ' stays.
        Assert.Contains("doit contenir 5 caractères", Numbering("T042", "3"))
        Assert.Equal("T0042/4", NextOfTechnique())
        F.Run("close " & NUM)
    End Sub

    <Fact>
    Public Sub NumberingRefusesACounterPartThatIsNotDigits()
        F.Run("menu IXVINOR_Numerotation")
        Dim before = NextOfTechnique()
        ' TA1B2 with width 3 is refused because its counter part is not all digits. Width 6 is
        ' refused as outside 1 to 5. Neither attempt stores anything.
        Assert.Contains("ne sont pas des chiffres", Numbering("TA1B2", "3"))
        Assert.Contains("sur 1 à 5 caractères", Numbering("T0042", "6"))
        Assert.Equal(before, NextOfTechnique())
        F.Run("close " & NUM)
    End Sub

    <Fact>
    Public Sub TwoActivityFieldsShown()
        ' Two alphanumeric activity fields are written straight into CUFD, together with matching
        ' OCLG columns.
        Exec("INSERT INTO CUFD (""TableID"", ""FieldID"", ""AliasID"", ""Descr"", ""TypeID"") VALUES ('OCLG', 901, 'PrmZone1', 'Zone 1', 'A'), ('OCLG', 902, 'PrmZone2', 'Zone 2', 'A')")
        Exec("ALTER TABLE OCLG ADD ""U_PrmZone1"" varchar(10), ADD ""U_PrmZone2"" varchar(10)")
        Dim o = F.Run("menu IXVINOR_OptSaisie", "show IXVINOR_OptSaisie")
        For Each z In {"PrmZone1", "PrmZone2"}
            ' The dump lists each row as its number, a colon and the alias, so the number before
            ' each alias is that field's row.
            Dim r = Text.RegularExpressions.Regex.Match(o, "(\d+): " & z & " ").Groups(1).Value
            F.Run("click IXVINOR_OptSaisie ZeGrid Visible " & r)
        Next
        Assert.Contains("Sauvegarde des options", F.Run("press IXVINOR_OptSaisie 1"))
        ' Reading the saved options with True lists exactly these two among the fields starting
        ' with Prm.
        Assert.Equal({"PrmZone1", "PrmZone2"}, SD_One_Tools.clsOptSaisie.OptSaisies(True).Keys.Where(Function(k) k.StartsWith("Prm")).OrderBy(Function(k) k).ToArray)
    End Sub

    ''' <summary>A sales document (ORDR or OQUT) with its header case code and one line per given line case code.</summary>
    Private Shared Sub Doc(table As String, entry As Integer, header As String, ParamArray lines() As String)
        ' Header and lines share the case code column; each line has item DEPL and its index in
        ' lines as LineNum.
        Exec($"INSERT INTO O{table} (""DocEntry"", ""DocNum"", ""CardCode"", ""U_IXVINOR_Dossier"") VALUES (?, ?, 'C0001', ?)", entry, entry, header)
        For i = 0 To lines.Length - 1
            Exec($"INSERT INTO {table}1 (""DocEntry"", ""LineNum"", ""ItemCode"", ""U_IXVINOR_Dossier"") VALUES (?, ?, 'DEPL', ?)", entry, i, lines(i))
        Next
    End Sub

    Private Function Lines(table As String, entry As Integer) As String
        ' Returns the header case, a colon, then the line cases in LineNum order, with null shown
        ' as an empty string. MAX only collapses the header value repeated by the join. For
        ' example, PRM017 over an empty line and AUTRE becomes PRM017:PRM017,AUTRE after the
        ' update.
        Return CStr(F.Scalar($"SELECT CONCAT(MAX(T0.""U_IXVINOR_Dossier""), ':', STRING_AGG(COALESCE(T1.""U_IXVINOR_Dossier"", ''), ',' ORDER BY T1.""LineNum"")) FROM O{table} T0 JOIN {table}1 T1 ON T1.""DocEntry"" = T0.""DocEntry"" WHERE T0.""DocEntry"" = ?", entry))
    End Function

    <Fact>
    Public Sub HeaderCaseCodesCopiedToEmptyLinesAndRazCleared()
        ' Order 9017 has an empty line and an AUTRE line; quotation 9017, in another table, has
        ' the header RAZ over a PRM999 line.
        Doc("RDR", 9017, "PRM017", "", "AUTRE")
        Doc("QUT", 9017, "RAZ", "PRM999")
        ' With sales documents checked, no case code typed and the confirmation answered, the
        ' update covers every case.
        Assert.Contains("Mise à jour des lignes de document effectuée", F.Run("menu IXVINOR_MAJLines", "check IXVINOR_MAJLines cVte", "answer 1", "press IXVINOR_MAJLines bUpdate"))
        Assert.Equal("PRM017:PRM017,AUTRE", Lines("RDR", 9017))
        ' A RAZ header empties both itself and its line.
        Assert.Equal(":", Lines("QUT", 9017))
    End Sub

    <Fact>
    Public Sub WithACaseCodeOnlyThatCaseIsCopiedAndRazHeadersStay()
        Doc("RDR", 9018, "PRM018", "")
        Doc("RDR", 9019, "PRM019", "")
        Doc("QUT", 9018, "raz", "X")
        ' Only PRM018 is typed, so only that case is copied; order 9019 keeps its empty line.
        F.Run("menu IXVINOR_MAJLines", "set IXVINOR_MAJLines tCodeDoss PRM018", "check IXVINOR_MAJLines cVte", "answer 1", "press IXVINOR_MAJLines bUpdate")
        Assert.Equal("PRM018:PRM018", Lines("RDR", 9018))
        Assert.Equal("PRM019:", Lines("RDR", 9019))
        ' A lower-case raz header is left as it is, with its line.
        Assert.Equal("raz:X", Lines("QUT", 9018))
    End Sub

    Private Function Cell(col As String, row As Integer) As String
        ' Reads a cell of matrix 38 on the last order form (type 139) opened.
        Dim doc = modSDOne.SBOforms.Cast(Of SAPbouiCOM.Form).Last(Function(x) x.TypeEx = "139")
        Return CType(doc.Items.Item("38").Specific, SAPbouiCOM.Matrix).Columns.Item(col).Cells.Item(row).Specific.Value
    End Function

    <Fact>
    Public Sub ItemSearchFromADocumentLineByCodeAndByName()
        Setting("RechAv", "Y") : Setting("NbNiveau", "2")
        ' PRM-A is in group 100, with maker 1 and family PRMF2A; PRM-B is in group 101, with no
        ' maker and no family.
        Exec("INSERT INTO OITM (""ItemCode"", ""ItemName"", ""ItmsGrpCod"", ""FirmCode"", ""U_IXVINOR_Famille2"") VALUES ('PRM-A', 'Article essai A', 100, 1, 'PRMF2A'), ('PRM-B', 'Article essai B', 101, -1, NULL)")
        Exec("INSERT INTO ""@IXVINOR_ACTIVITE"" (""Code"", ""Name"") VALUES ('Direction', 'Direction')")
        Exec("UPDATE OITB SET ""U_IXVINOR_Activite"" = 'Direction'")
        Exec("INSERT INTO ""@IXVINOR_FAMILLE2"" (""Code"", ""Name"", ""U_Famille1"", ""U_Famille2"") VALUES ('PRMF2A', 'PRMF2A', 100, 'Famille A'), ('PRMF2B', 'PRMF2B', 100, 'Famille B')")
        ' LoadAuthorisations is private, so reflection runs it to read the settings just written.
        GetType(modSDOne).GetMethod("LoadAuthorisations", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).Invoke(Nothing, Nothing)
        Try
            ' An exact code followed by key 9 (Tab) fills the line without opening the item list.
            Assert.DoesNotContain("IXVINOR_ArtList", F.Run("open 139", "set 139 38 1 1 PRM-B", "key 139 38 1 1 9"))
            ' A level-2 family of another level 1 no longer filters once level 1 changes.
            Dim o = F.Run("set 139 38 1 2 PRM", "key 139 38 1 2 9", "select IXVINOR_ArtList cFam1 100", "select IXVINOR_ArtList cFam2 PRMF2A", "select IXVINOR_ArtList cFam1 101", "show IXVINOR_ArtList")
            Assert.Contains("0: PRM-B |", o)
            ' With no group filter and maker 1, one row remains, and no combo loading error
            ' appears.
            o = F.Run("select IXVINOR_ArtList cFam1 ""Pas de filtre""", "select IXVINOR_ArtList cFabricant 1", "show IXVINOR_ArtList")
            Assert.DoesNotContain("LoadComboInfos", o)
            Assert.Contains("rows=1 ", o)
            F.Run("dblclick IXVINOR_ArtList ZeGrid ""Code Article"" 0")
            Assert.Equal("PRM-A", Cell("1", 2))
            F.Run("set 139 38 3 3 Article*", "key 139 38 3 3 9", "click IXVINOR_ArtList ZeGrid RowsHeader 1", "press IXVINOR_ArtList bSelect")
            Assert.Equal("Article essai B", Cell("3", 3))
        Finally
            ' The search flag is reset, so later tests in the collection type items without
            ' getting the list.
            modSDOne.RechercheActivated = False
        End Try
    End Sub

    <Fact>
    Public Sub PurchaseOrderWithACaseGetsItsActivityAndOneWithoutIsRefused()
        Exec("INSERT INTO ""@IXVINOR_DOSSIER"" (""Code"", ""Name"", ""U_Libelle"", ""U_CardCode"", ""U_CodeAdresse"") VALUES ('PRM025', 'PRM025', 'Achat', 'C0001', 'Chantier Nord')")
        ' Both orders are typed in the client, with and without a case.
        If Not modSDOne.SBOapp.Menus.Item("6913").Checked Then F.Run("menu 6913")
        Dim e(1) As String
        For Each c In {"PRM025", ""}
            F.Run("open 142", "set 142 4 F0001", "set 142 12 02/03/2026", $"set -142 U_IXVINOR_Dossier ""{c}""", "set 142 38 1 1 MAT-001", $"set 142 38 U_IXVINOR_Dossier 1 ""{c}""", "press 142 1", "close 142")
            ' The latest entry after each save is kept: slot 0 for the order with a case, slot 1
            ' for the one without.
            e(If(c = "", 1, 0)) = F.Scalar("SELECT MAX(""DocEntry"") FROM OPOR").ToString
        Next
        ' Saving the order with a case again creates its activity (form 651).
        Assert.Contains("(651) ""Activité""", F.Run($"open 142 {e(0)}", "press 142 1"))
        ' The activity takes the vendor, type 22, the order's entry, the document date as its
        ' recontact date, and the city of the case's delivery place.
        Assert.Equal($"F0001|22|{e(0)}|02/03/2026|Villeurbanne", F.Scalar("SELECT CONCAT(""CardCode"", '|', ""DocType"", '|', ""DocEntry"", '|', TO_CHAR(""Recontact"", 'DD/MM/YYYY'), '|', ""City"") FROM OCLG WHERE ""U_IXVINOR_Dossier"" = 'PRM025'"))
        ' Without a case the save is refused, and no activity points at that entry.
        Assert.Contains("n'a pas de dossier associé", F.Run($"open 142 {e(1)}", "press 142 1"))
        Assert.Equal("0", F.Scalar("SELECT COUNT(*) FROM OCLG WHERE ""DocEntry"" = ?", e(1)).ToString)
    End Sub

    <Fact>
    Public Sub PurchaseOrderActivityIgnoresAnActivityOfAnotherDocumentWithTheSameEntry()
        Exec("INSERT INTO ""@IXVINOR_DOSSIER"" (""Code"", ""Name"", ""U_Libelle"", ""U_CardCode"") VALUES ('PRM065', 'PRM065', 'Achat', 'C0001')")
        If Not modSDOne.SBOapp.Menus.Item("6913").Checked Then F.Run("menu 6913")
        F.Run("open 142", "set 142 4 F0001", "set -142 U_IXVINOR_Dossier PRM065", "set 142 38 1 1 MAT-001", "set 142 38 U_IXVINOR_Dossier 1 PRM065", "press 142 1", "close 142")
        Dim e = F.Scalar("SELECT MAX(""DocEntry"") FROM OPOR").ToString
        ' An activity of a sales order whose entry is the purchase order's.
        Exec("INSERT INTO OCLG (""ClgCode"", ""CardCode"", ""Recontact"", ""DocType"", ""DocEntry"") VALUES (90650, 'C0001', CURRENT_DATE, '17', ?)", e)
        Assert.DoesNotContain("déjà été créée", F.Run($"open 142 {e}", "press 142 1"))
        Assert.Equal("1", F.Scalar("SELECT COUNT(*) FROM OCLG WHERE ""DocType"" = '22' AND ""DocEntry"" = ?", e).ToString)
    End Sub

    <Fact>
    Public Sub EmployeeRateSavedInTheEmployeesTableLeavesTheirOtherFields()
        Exec("INSERT INTO OHEM (""empID"", ""firstName"", ""lastName"") VALUES (9030, 'Sans', 'Utilisateur')")
        ' The row index used is the number of employees with a smaller empID.
        Dim row = F.Scalar("SELECT COUNT(*) FROM OHEM WHERE ""empID"" < 9030").ToString
        F.Run("menu 3590", $"set active ZeGrid U_IXVINOR_Taux {row} 45", "press active 1", "close active")
        ' The rate is saved as 45, and userId stays null, which CONCAT turns into an empty string.
        Assert.Equal("45|", F.Scalar("SELECT CONCAT(CAST(""U_IXVINOR_Taux"" AS INT), '|', ""userId"") FROM OHEM WHERE ""empID"" = 9030"))
    End Sub

    <Fact>
    Public Sub ActivityDurationsFilledOnSave()
        ' A start at 09:00 and an end at 11:30 on the same day, with a marker in the details to
        ' find the row.
        F.Run("open 651", "set 651 9 C0001", "set 651 23 15/01/2026", "set 651 24 0900", "set 651 125 15/01/2026", "set 651 126 1130", "set 651 10 PRM026", "press 651 1")
        ' The save fills the effective duration with 2.5 hours.
        Assert.Equal(2.5, CDbl(F.Scalar("SELECT ""U_IXVINOR_Effectif"" FROM OCLG WHERE ""Details"" = 'PRM026'")))
    End Sub

    <Fact>
    Public Sub MenuReportPrintedWithItsParametersOneLeftEmpty()
        Dim p = Prompt()
        ' Three fields are typed and Montant minimum is left empty; answer 1 accepts the warning,
        ' so printing goes on.
        Dim o = Printed(p.Typed("Date de début", "01/02/2026"), p.Typed("Date de fin", "28/02/2026"), p.Typed("Client", "C0001"), "answer 1", $"press {p.Uid} bImprime")
        Assert.Contains("tous les paramètres ne sont pas renseigné", o)
        ' The report is printed with Montant shown as (vide) and the company added to the
        ' parameters.
        Assert.Contains("[etat] Liste des dossiers (ListeDossiers.rpt, :sdone_test@localhost (SQLB1)) : DateDeb=01/02/2026; DateFin=28/02/2026; Client=C0001; Montant=(vide); Societe=SD-One Démo", o)
    End Sub

    <Fact>
    Public Sub PromptFieldsTakeTheTypesOfTheParameterFile()
        Dim p = Prompt()
        ' 12,5 typed with a comma reaches the report as 12.5, because the amount's type comes from
        ' the parameter file, and no message is raised.
        Dim o = Printed(p.Typed("Date de début", "01/02/2026"), p.Typed("Date de fin", "28/02/2026"), p.Typed("Client", "C0001"), p.Typed("Montant minimum", "12,5"), $"press {p.Uid} bImprime")
        Assert.DoesNotContain("[message]", o)
        Assert.Contains("Client=C0001; Montant=12.5;", o)
    End Sub

    <Fact>
    Public Sub CaseCardPrintButtonPassesTheCaseCode()
        Reports()
        Exec("INSERT INTO ""@IXVINOR_DOSSIER"" (""Code"", ""Name"", ""U_Libelle"", ""U_CardCode"") VALUES ('PRM028', 'PRM028', 'Impression', 'C0001')")
        F.Run("menu IXVINOR_SD-One_Dossiers")
        ' Waits for the card's loader thread, as Carte does in the case card tests.
        CType(GetType(frmDossier).GetField("T", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing), Threading.Thread)?.Join()
        Dim card = modSDOne.SBOapp.Forms.ActiveForm.UniqueID
        Dim o = Printed($"set {card} tCodeDos PRM028", $"press {card} 1", $"press {card} IXVINOR_bImpr")
        ' The case card prints at once, without a prompt form, and passes the loaded case code.
        Assert.DoesNotContain("IXVINOR_FP", o)
        Assert.Contains("[etat] Fiche dossier (FicheDossier.rpt, :sdone_test@localhost (SQLB1)) : CodeDos=PRM028; Societe=SD-One Démo", o)
    End Sub

    <Fact>
    Public Sub SeveralReportsOfAFormTypeAreOfferedInAList()
        Reports()
        ' With two reports on form 139, the print button offers a list instead of printing.
        Dim o = F.Run("open 139", "press 139 IXVINOR_bImpr", "show IXVINOR_SelImpr")
        Assert.Contains("0: Commande Cmd1", o)
        ' Double-clicking row 1 of the list prints Cmd2.
        Assert.Contains("[etat] Commande Cmd2 (Cmd2.rpt", Printed("dblclick IXVINOR_SelImpr ZeGrid Impression 1"))
    End Sub
End Class
