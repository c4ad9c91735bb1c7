Imports System.Data
Imports IXVINOR_ClassLib
Imports IXVINOR_ClassLib.ADOTools
Partial Module modSDOne
    Public Class clsOPRJ
        Public Shared Function ProjectsActiveOrInDossier() As Dictionary(Of String, String)
            Dim rs As DataTable
            Dim oRet As Dictionary(Of String, String)

            rs = ADOTools.QueryToDataTable(ADOcnSBO, "SELECT ""PrjCode"", ""PrjName"" FROM OPRJ WHERE ""Active"" = 'Y' OR ""PrjCode"" IN (SELECT ""U_CodeProjet"" FROM ""@IXVINOR_DOSSIER"")", "")
            oRet = New Dictionary(Of String, String)
            For Each rR As DataRow In rs.Rows
                oRet.Add(rR("PrjCode"), rR("PrjName"))
            Next
            Return oRet
        End Function
    End Class
End Module
