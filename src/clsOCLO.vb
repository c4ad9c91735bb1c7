Imports System.Data
Imports IXVINOR_ClassLib.ADOTools
Partial Module modSDOne
    ''' <summary>
    ''' Builds a code-to-name dictionary from every OCLO row in a single query, with nothing cached
    ''' between calls.
    ''' </summary>
    Public Class clsOCLO

        Public Shared Function MeetingLocations() As Dictionary(Of String, String)
            Dim rs As DataTable
            Dim oRet As Dictionary(Of String, String)

            ' Code is cast to VARCHAR so the dictionary key arrives as text. A repeated code would
            ' make Dictionary.Add throw.
            rs = QueryToDataTable(ADOcnSBO, "SELECT CAST(""Code"" AS VARCHAR(10)) AS ""Code"", ""Name"" FROM OCLO", "")
            oRet = New Dictionary(Of String, String)
            For Each rR As DataRow In rs.Rows
                oRet.Add(rR("Code"), rR("Name"))
            Next
            Return oRet
        End Function

    End Class
    End Module
