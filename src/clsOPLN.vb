Imports System.Data
Imports IXVINOR_ClassLib
Imports IXVINOR_ClassLib.ADOTools
Partial Module modSDOne
    ''' <summary>
    ''' Maps every OPLN price list number to its name, read in a single query on each call.
    ''' </summary>
    Public Class clsOPLN
        Public Shared Function PriceLists() As Dictionary(Of String, String)
            Dim rs As DataTable
            Dim oRet As Dictionary(Of String, String)

            rs = ADOTools.QueryToDataTable(ADOcnSBO, "SELECT ""ListNum"", ""ListName"" FROM OPLN", "")
            oRet = New Dictionary(Of String, String)
            For Each rR As DataRow In rs.Rows
                ' The numeric ListNum is turned into text with ToString to fit the String key. A
                ' repeated number would make Add throw.
                oRet.Add(rR("ListNum").ToString, rR("ListName"))
            Next
            Return oRet
        End Function
    End Class
End Module
