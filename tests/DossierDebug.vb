<Collection("AddOn")>
Public Class DossierDebug
    Private ReadOnly F As AddOnFixture
    Public Sub New(fixture As AddOnFixture)
        F = fixture
    End Sub
    <Fact>
    Public Sub Debug()
        Dim w = New IO.StreamWriter("/tmp/dossier_debug.txt") With {.AutoFlush = True}
        StandIn.Client.Output = IO.TextWriter.Synchronized(w)
        Dim t As SAPbobsCOM.UserTablesMD = modSDOne.SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
        t.TableName = "IXVINOR_TST" : t.TableDescription = "Test" : w.WriteLine("udt " & t.Add())
        For Each n In {"IXVINOR_Dossier", "Note"}
            Dim u As SAPbobsCOM.UserFieldsMD = modSDOne.SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            u.TableName = "@IXVINOR_TST" : u.Name = n : u.Description = n : u.Type = SAPbobsCOM.BoFieldTypes.db_Alpha : u.EditSize = 30 : w.WriteLine("udf " & u.Add())
        Next
        StandIn.Db.Execute("INSERT INTO ""@IXVINOR_PARAMTAB"" (""Code"",""Name"",""U_Name"",""U_DisplayName"",""U_Visible"") VALUES ('T1','T1','IXVINOR_TST','Table test','Y')")
        StandIn.Db.Execute("INSERT INTO ""@IXVINOR_DOSSIER"" (""Code"", ""Name"", ""U_Libelle"", ""U_CardCode"", ""U_Status"", ""U_Service"") VALUES ('TST001', 'TST001', 'Essai 1', 'C0001', 'O', 1)")
        F.Run("menu IXVINOR_DefZUDossier") : F.Run("menu IXVINOR_SD-One_Dossiers")
        CType(GetType(frmDossier).GetField("T", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing), Threading.Thread)?.Join()
        For Each a In {"set IXVINOR_Dossier tCodeDos TST001", "press IXVINOR_Dossier 1", "rightclick IXVINOR_Dossier", "menu IXVINOR_TB-0-T1", "forms", "press IXVINOR_TabIXVINOR_TST bAdd", "set IXVINOR_TabIXVINOR_TST ZeGrid U_Note 0 abc", "press IXVINOR_TabIXVINOR_TST 1", "show IXVINOR_TabIXVINOR_TST",
                         "press IXVINOR_Dossier Fold4", "click IXVINOR_Dossier ZeGridTemp Objet -1", "press IXVINOR_Dossier Fold7", "show IXVINOR_Dossier", "press IXVINOR_Dossier LnkCdes"}
            w.WriteLine("> " & a) : F.Run(a)
        Next
        w.WriteLine(F.Scalar("SELECT COUNT(*) FROM ""@IXVINOR_TST""").ToString)
        w.Close()
    End Sub
End Class
