Imports System.Security.Cryptography
Imports IXVINOR_ClassLib
Imports IXVINOR_ClassLib.ADOTools
Partial Module modSDOne
    ''' <summary>
    ''' Returns the NNM1 series names for one object code as a Collection of strings, in the order
    ''' the query returns them. An unknown code gives an empty collection.
    ''' </summary>
    Public Class clsNNM1
        Public Shared Function Series(pObjectCode As String) As Collection
            Dim dt As DataTable = ADOTools.QueryToDataTable(ADOcnSBO, "SELECT ""SeriesName"" FROM NNM1 WHERE ""ObjectCode"" = '" & StrClean(pObjectCode) & "'", "")
            Dim oColl As New Collection

            For Each rR As DataRow In dt.Rows
                oColl.Add(rR("SeriesName").ToString)
            Next
            Return oColl
        End Function
    End Class
End Module
