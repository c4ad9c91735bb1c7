Imports System.Data
Imports IXVINOR_ClassLib
Imports IXVINOR_ClassLib.ADOTools
Partial Module modSDOne
    ''' <summary>
    ''' Returns every OCLT row as a dictionary from Code to Name, read fresh on each call.
    ''' </summary>
    Public Class clsOCLT
        Public Shared Function ActivityTypes() As Dictionary(Of String, String)
            Dim rs As DataTable
            Dim oRet As Dictionary(Of String, String)

            rs = ADOTools.QueryToDataTable(ADOcnSBO, "SELECT ""Code"", ""Name"" FROM OCLT", "")
            oRet = New Dictionary(Of String, String)
            For Each rR As DataRow In rs.Rows
                ' Dictionary.Add throws on a duplicate key, so the whole call fails if any Code
                ' repeats in OCLT.
                oRet.Add(rR("Code"), rR("Name"))
            Next
            Return oRet
        End Function
    End Class
End Module
