Imports IXVINOR_ClassLib
Imports System.Data
Imports IXVINOR_ClassLib.ADOTools
Imports IXVINOR_SBOClass.SBOTools
Partial Module modSDOne
    Public Class clsDocs
        Public Shared Function GetDocEntry(pTableName As String, DocNum As String) As Integer
            Dim sRes As String = GetSelect("SELECT ""DocEntry"" FROM O" & pTableName & " WHERE ""DocNum"" = '" & StrClean(DocNum) & "'")

            If sRes = "" Then sRes = "-1"
            Return sRes
        End Function
        Public Shared Function GetCardCode(pTableName As String, pDocEntry As Integer) As String
            Return GetSelect("SELECT ""CardCode"" FROM " & pTableName & " WHERE ""DocEntry"" = '" & pDocEntry.ToString & "'")
        End Function

        ''' <summary>
        ''' Retourne la liste des DocEntry, les codes dossier associés et le statut des lignes
        ''' </summary>
        ''' <param name="pTableName">Nom de al table du document</param>
        ''' <param name="pDocNum">docNum de la facture</param>
        ''' <param name="pSeries">series de la facture</param>
        Public Shared Function GetLinesDocEntryDossierStatus(pTableName As String, pDocNum As Integer, pSeries As Integer) As DataTable
            Return QueryToDataTable(ADOcnSBO, "SELECT T1.""DocEntry"", COALESCE(T1.""U_IXVINOR_Dossier"", '') AS ""U_IXVINOR_Dossier"", T1.""LineStatus"" FROM " & pTableName & "1 AS T1 INNER JOIN O" & pTableName & " T0 ON T1.""DocEntry"" = T0.""DocEntry"" WHERE ""DocNum"" = " & pDocNum.ToString & " AND ""Series"" = " & pSeries.ToString & " GROUP BY T1.""DocEntry"", COALESCE(T1.""U_IXVINOR_Dossier"", ''), T1.""LineStatus""", "")
        End Function
    End Class
End Module
