' SD_One_Tools: the task follow-up of a case ("@IXVINOR_SUIVITACHE").
Public Class clsSuiviTache
    ''' <summary>Adds to the case the tasks linked to its type ("@IXVINOR_TACHESDOSSIERS", in their order) that it lacks.</summary>
    Public Shared Sub ImportTachesForDossierByType(dossier As String, typeDossier As String)
        ' Base of the new codes: one more than the table's highest numeric Code. Each inserted
        ' task adds its 0-based rank N, so with base 12 three tasks get codes 12, 13 and 14.
        Dim code As Integer = NextCode("@IXVINOR_SUIVITACHE")
        ' Line numbers continue after the case's highest U_LineNum, or start at 0 for a case with
        ' no task; a highest of 4 gives 5, 6, 7.
        Dim line As Integer = CInt(Scalar("SELECT COALESCE(MAX(""U_LineNum"") + 1, 0) FROM ""@IXVINOR_SUIVITACHE"" WHERE ""U_Dossier"" = ?", dossier))
        ' NOT EXISTS drops tasks the case already has before ROW_NUMBER counts, keeping codes and
        ' lines consecutive. The comment is cut to 60 characters, U_NbActivites starts at 0, and
        ' the "?" marks take code, code, dossier, line, today, typeDossier, dossier in that order.
        Run("INSERT INTO ""@IXVINOR_SUIVITACHE"" (""Code"", ""Name"", ""U_Dossier"", ""U_Tache"", ""U_ShortDesc"", ""U_Description"", ""U_CardCode"", ""U_Service"", " &
            """U_Responsable"", ""U_Commentaires"", ""U_Ordre"", ""U_LineNum"", ""U_NbActivites"", ""U_Type"", ""U_Sujet"", ""U_DebDate"") " &
            "SELECT CAST(B.""N"" + ? AS VARCHAR(20)), CAST(B.""N"" + ? AS VARCHAR(20)), ?, B.""Code"", B.""U_Description"", LEFT(B.""U_Commentaire"", 60), B.""U_Partenaire"", " &
            "CAST(B.""U_Service"" AS VARCHAR(11)), CAST(B.""U_Responsable"" AS VARCHAR(11)), B.""U_Contenus"", B.""Ordre"", B.""N"" + ?, 0, B.""U_TypeAct"", B.""U_Sujet"", ? " &
            "FROM (SELECT ROW_NUMBER() OVER (ORDER BY L.""U_Ordre"", L.""Code"") - 1 AS ""N"", L.""U_Ordre"" AS ""Ordre"", T.""Code"", T.""U_Description"", T.""U_Commentaire"", " &
            "T.""U_Partenaire"", T.""U_Service"", T.""U_Responsable"", T.""U_Contenus"", T.""U_TypeAct"", T.""U_Sujet"" " &
            "FROM ""@IXVINOR_TACHESDOSSIERS"" L INNER JOIN ""@IXVINOR_TACHE"" T ON T.""Code"" = L.""U_IdTache"" WHERE L.""U_TypeDossier"" = ? " &
            "AND NOT EXISTS (SELECT 1 FROM ""@IXVINOR_SUIVITACHE"" S WHERE S.""U_Dossier"" = ? AND S.""U_Tache"" = L.""U_IdTache"")) B",
            code, code, dossier, line, Today, typeDossier, dossier)
    End Sub
End Class
