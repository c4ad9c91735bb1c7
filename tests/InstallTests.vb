''' <summary>The install: what a manager start creates, the reinstall menus, the formatted searches, a case's document list.</summary>
<Collection("AddOn")>
Public Class InstallTests
    ''' <summary>
    ''' The collection's shared fixture; its Scalar reads the PostgreSQL database the add-on
    ''' installs into.
    ''' </summary>
    Private ReadOnly F As AddOnFixture

    Public Sub New(fixture As AddOnFixture)
        F = fixture
    End Sub

    ''' <summary>Routines (T-SQL kept by the stand-in marked so), tables and views, user fields, their values and tables.</summary>
    Private Function Installed() As String
        ' Joins five parts with |: the public routines by name, each marked (T-SQL) when its
        ' comment starts so; the public tables and views; then the row counts of CUFD, UFD1 and
        ' OUTB. Both lists are sorted, so two snapshots are equal only when no routine, table or
        ' metadata row was added or dropped.
        Return String.Join("|", F.Scalar("SELECT string_agg(proname || CASE WHEN obj_description(oid, 'pg_proc') LIKE 'T-SQL%' THEN '(T-SQL)' ELSE '' END, ',' ORDER BY proname) FROM pg_proc WHERE pronamespace = 'public'::regnamespace"),
            F.Scalar("SELECT string_agg(table_name, ',' ORDER BY table_name) FROM information_schema.tables WHERE table_schema = 'public'"),
            F.Scalar("SELECT COUNT(*) FROM CUFD"), F.Scalar("SELECT COUNT(*) FROM UFD1"), F.Scalar("SELECT COUNT(*) FROM OUTB"))
    End Function

    <Fact>
    Public Sub ManagerStartInstallsTheObjectsAndASecondStartChangesNothing()
        ' parts(0) is the routine list and parts(1) the table list of the snapshot.
        Dim before = Installed(), parts = before.Split("|"c)
        ' Each is PostgreSQL that runs, not the stand-in's T-SQL stub left by a failed creation.
        For Each r In {"ixvinor_sd1_vwassachpj", "ixvinor_sdone_valconso", "ixvinor_fnsd1_fretsforventilation", "opt1_sd1_spprepareventilationfret",
                       "opt1_sd1_spinitventilationfret", "opt1_sd1_sptransactionnotification", "ixvinor_getdossiersdoc", "ixvinor_sd1_sppreparelistedocdossier",
                       "ixvinor_sdone_marge", "ixvinor_sdone_reqtimeline", "opt1_fn_sd1_assvalidationcmd_msgrestrictions"}
            ' Commas on both sides make this a whole-name match, so neither a routine marked
            ' (T-SQL) nor a longer name containing r passes.
            Assert.Contains("," & r & ",", "," & parts(0) & ",")
        Next
        For Each t In {"@ixvinor_dossier", "@ixvinor_suivitache", "ixvinor_sd1_listedocs", "sdone_marge", "sdone_ventilationfret", "sdone_ventilationfret_params",
                       "ixvinor_listetaches_dossiers", "ixvinor_listedoc_dossier", "ixvinor_saisie_dossiers"}
            Assert.Contains("," & t & ",", "," & parts(1) & ",")
        Next
        ' The ventilation settings table is created holding two rows.
        Assert.Equal(2L, CLng(F.Scalar("SELECT COUNT(*) FROM SDOne_VentilationFret_Params")))
        ' The activity's document line is a plain numeric field.
        Assert.Equal("N", F.Scalar("SELECT TypeID || EditType FROM CUFD WHERE TableID = 'OCLG' AND AliasID = 'IXVINOR_LinkOrdrL'"))
        ' Running the three install steps again must leave the snapshot unchanged.
        modSDOne.CheckInstall()
        modSDOne.SQLInstall(False)
        modSDOne.CheckSpecificInstall()
        Assert.Equal(before, Installed())
    End Sub

    <Fact>
    Public Sub SqlReinstallMenuDropsAndRebuildsEveryObject()
        Dim before = Installed()
        ' answer 1 confirms the reinstall; the message holds ré-installées, and the rebuilt
        ' objects match the snapshot taken before.
        Assert.Contains("ré-installées", F.Run("answer 1", "menu IXVINOR_SD1-SQL-Install"))
        Assert.Equal(before, Installed())
    End Sub

    <Fact>
    Public Sub FmsMenuInstallsTheCaseSearchesAndTheFilterListensToTheSavedSearch()
        F.Run("answer 1", "menu IXVINOR_SD1-FMS-Install")
        ' Header and both line matrices of an order, the header only of a payment, the header and matrix 23 of a transfer.
        Assert.Equal(3L, CLng(F.Scalar("SELECT COUNT(*) FROM CSHS WHERE FormID = '139'")))
        Assert.Equal(1L, CLng(F.Scalar("SELECT COUNT(*) FROM CSHS WHERE FormID = '170'")))
        Assert.Equal(1L, CLng(F.Scalar("SELECT COUNT(*) FROM CSHS WHERE FormID = '940' AND ItemID = '23'")))
        ' The order line search returns the case field of the order header.
        Assert.Equal("SELECT $[ORDR.U_IXVINOR_Dossier]", F.Scalar("SELECT QString FROM OUQR WHERE QName = 'Recherche_Dossiers_139Ligne'").ToString.Trim)
        ' The saved query's internal key must exist; LoadFilters then builds the search form type
        ' from it as the key followed by -U-R.
        Dim key = modSDOne.GetInternalKeyQuery("IXVINOR_Dossiers", "Recherche_Dossiers")
        Assert.NotEqual("", key)
        modSDOne.LoadFilters()
        Assert.Equal(key & "-U-R", modSDOne.FormType_Recherche_Dossier)
    End Sub

    <Fact>
    Public Sub DocumentListOfACaseGivesItsLinesByTypeItsActivitiesAndExpenses()
        ' Case INS1 gets two order lines, a credit note line based on type 203, a closed delivery
        ' line, an activity and an expense; MAT-001's last purchase price becomes 80.
        For Each s In {"INSERT INTO ORDR (DocEntry, DocNum, CardCode) VALUES (7101, 7101, 'C0001')",
                       "INSERT INTO RDR1 (DocEntry, LineNum, ItemCode, Quantity, LineTotal, U_IXVINOR_Dossier) VALUES (7101, 0, 'MAT-001', 2, 300, 'INS1'), (7101, 1, 'SERV-H', 3, 180, 'INS1')",
                       "UPDATE OITM SET LastPurPrc = 80 WHERE ItemCode = 'MAT-001'",
                       "INSERT INTO ORIN (DocEntry, DocNum, CardCode) VALUES (7101, 7101, 'C0001')",
                       "INSERT INTO RIN1 (DocEntry, LineNum, ItemCode, Quantity, LineTotal, BaseType, U_IXVINOR_Dossier) VALUES (7101, 0, 'SERV-H', 1, 50, 203, 'INS1')",
                       "INSERT INTO OPDN (DocEntry, DocNum, CardCode) VALUES (7101, 7101, 'F0001')",
                       "INSERT INTO PDN1 (DocEntry, LineNum, ItemCode, Quantity, LineTotal, LineStatus, U_IXVINOR_Dossier) VALUES (7101, 0, 'MAT-001', 1, 70, 'C', 'INS1')",
                       "INSERT INTO OCLG (ClgCode, CardCode, Closed, U_IXVINOR_Dossier, U_IXVINOR_Effectif, U_IXVINOR_Trajet, U_IXVINOR_Taux) VALUES (7101, 'C0001', 'N', 'INS1', 2, 1, 40)",
                       "INSERT INTO ""@IXVINOR_FRAIS"" (Code, Name, U_Dossier, U_Prix) VALUES ('7101', '7101', 'INS1', 25)"}
            StandIn.Db.Execute(s)
        Next
        ' Run twice: the list of the case is rebuilt, not added to.
        modSDOne.Exec_PrepareListDocDossier("INS1")
        modSDOne.Exec_PrepareListDocDossier("INS1")
        Assert.Equal("-3:25,14-Acp:50,20DC:70,-2:120,-1:160,17:180,17:300",
                     F.Scalar("SELECT string_agg(ObjType || ':' || CAST(LineTotal AS INTEGER), ',' ORDER BY LineTotal) FROM IXVINOR_SD1_ListeDocs WHERE U_IXVINOR_Dossier = 'INS1'"))
    End Sub

    <Fact>
    Public Sub MarginsOfTheChosenOrderAreGroupedByProjectLessPurchaseAndTimeBases()
        ' Order 7102 of case INS2 has lines on projects P1 and P2 with purchase and time bases;
        ' the margin settings choose it, grouped by Projet, and the procedure runs twice.
        For Each s In {"INSERT INTO ORDR (DocEntry, DocNum, CardCode) VALUES (7102, 7102, 'C0001')",
                       "INSERT INTO RDR1 (DocEntry, LineNum, ItemCode, Quantity, LineTotal, Project, U_IXVINOR_BaseAchat, U_IXVINOR_BaseTime, U_IXVINOR_Dossier) VALUES " &
                           "(7102, 0, 'MAT-001', 2, 300, 'P1', 60, 0, 'INS2'), (7102, 1, 'SERV-H', 4, 200, 'P1', 0, 20, 'INS2'), (7102, 2, 'DEPL', 1, 50, 'P2', 0, 0, 'INS2')",
                       "INSERT INTO ""@IXVINOR_MARGES_PARAMS"" (Code, Name, U_Dossier, U_DocType, U_DocEntry, U_Type) VALUES ('7102', '7102', 'INS2', 17, 7102, 'Projet')",
                       "EXEC ""IXVINOR_SDOne_Marge"" 'INS2'", "EXEC ""IXVINOR_SDOne_Marge"" 'INS2'"}
            StandIn.Db.Execute(s)
        Next
        ' P1 sells 300 + 200 = 500, buys 2 × 60 = 120 and spends 4 × 20 = 80 in time, so its
        ' margin is 500 − 120 − 80 = 300 at 60 percent. P2 sells 50 with no costs, a margin of 50
        ' at 100 percent. One row per project shows the second run replaced the first.
        Assert.Equal("P1:500:120:80:300:60,P2:50:0:0:50:100", F.Scalar("SELECT string_agg(Regroupement || ':' || CAST(Vente AS INTEGER) || ':' || CAST(Achat AS INTEGER) || ':' || " &
            "CAST(Temps AS INTEGER) || ':' || CAST(Marge AS INTEGER) || ':' || CAST(Taux AS INTEGER), ',' ORDER BY Regroupement) FROM SDONE_Marge WHERE Dossier = 'INS2'"))
    End Sub

    <Fact>
    Public Sub TheOldBasePriceOfInvoiceLinesIsCopiedBeforeItsFieldIsDropped()
        Dim o As SAPbobsCOM.UserFieldsMD = modSDOne.SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        ' A float price field under the old name is created on invoice lines, and one line is
        ' given 42.
        o.TableName = "INV1" : o.Name = "IXVINOR_BasePrice" : o.Description = "SD-One : Px Base" : o.Type = SAPbobsCOM.BoFieldTypes.db_Float : o.SubType = SAPbobsCOM.BoFldSubTypes.st_Price
        Assert.Equal(0, o.Add())
        StandIn.Db.Execute("INSERT INTO OINV (DocEntry, DocNum, CardCode) VALUES (7103, 7103, 'C0001')")
        StandIn.Db.Execute("INSERT INTO INV1 (DocEntry, LineNum, ItemCode, Quantity, LineTotal, U_IXVINOR_BasePrice) VALUES (7103, 0, 'MAT-001', 1, 100, 42)")
        ' CheckInstall drops the field, and the 42 is then found in U_IXVINOR_BaseAchat of the
        ' same line.
        modSDOne.CheckInstall()
        Assert.False(IXVINOR_SBOClass.SBOTools.UDFExists("INV1", "IXVINOR_BasePrice"))
        Assert.Equal(42L, CLng(F.Scalar("SELECT U_IXVINOR_BaseAchat FROM INV1 WHERE DocEntry = 7103")))
    End Sub

    <Fact>
    Public Sub FieldMetadataReadsItsOwnTableAndEmptyDefaults()
        ' IXVINOR_LinkedTache has no default; another table holds a dated value under the same field index.
        Dim d = New modSDOne.clsCUFD("OCLG", "IXVINOR_LinkedTache")
        ' A field with no default gives an empty string.
        Assert.Equal("", d.Dflt)
        Dim id = F.Scalar("SELECT FieldID FROM CUFD WHERE TableID = 'OCLG' AND AliasID = 'IXVINOR_Facturabl'")
        ' The row sits under OCRD with OCLG's FieldID, so only a read limited to OCLG's own table
        ' keeps its date out of the result.
        StandIn.Db.Execute("INSERT INTO UFD1 (TableID, FieldID, IndexID, FldValue, Descr, FldDate) VALUES ('OCRD', ?, 90, 'Y', 'Oui', '2024-01-01')", id)
        Try
            Dim v = New modSDOne.clsUFD1("OCLG", "IXVINOR_Facturabl", "Y")
            Assert.Equal("A", v.TypeID)
            ' The value Y of OCLG comes back alphanumeric and without a date, so the OCRD row was
            ' not read; the Finally removes that row either way.
            Assert.Equal(Date.MinValue, v.FldDate)
        Finally
            StandIn.Db.Execute("DELETE FROM UFD1 WHERE TableID = 'OCRD' AND IndexID = 90")
        End Try
    End Sub
End Class
