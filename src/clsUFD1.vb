Imports ADODB
Imports IXVINOR_ClassLib
Imports IXVINOR_ClassLib.ADOTools
Imports System.Data
Partial Module modSDOne
    ''' <summary>
    ''' Reads UFD1 valid values for a field found through CUFD by table name and alias. The
    ''' constructor fetches the field type and date for one chosen value, and throws when that value
    ''' is absent. The shared FieldValues returns every value of the field with its description.
    ''' </summary>
    Public Class clsUFD1
        Public TypeID As String
        Public FldDate As Date
        Public Sub New(pTableName As String, pAliasID As String, pFldValue As String)
            Dim rs As DataTable

            ' Joining on both TableID and FieldID ties each valid value to its own field, so the
            ' alias filter keeps only that field's values.
            rs = ADOTools.QueryToDataTable(ADOcnSBO, "SELECT T0.""TypeID"", T1.""FldDate"" FROM CUFD T0 INNER JOIN UFD1 T1 ON T0.""TableID"" = T1.""TableID"" AND T0.""FieldID"" = T1.""FieldID"" WHERE ""AliasID"" = '" & StrClean(pAliasID) & "' AND T0.""TableID"" = '" & StrClean(pTableName) & "' AND T1.""FldValue"" = '" & StrClean(pFldValue) & "'", "")
            If rs.Rows.Count = 0 Then Throw New Exception("La ValidValue " & pFldValue & " pour la ZU " & pAliasID & " n'a pas été trouvé pour la table " & pTableName)
            TypeID = rs.Rows(0).Item("TypeID")
            If Not IsDBNull(rs.Rows(0).Item("FldDate")) Then FldDate = rs.Rows(0).Item("FldDate")
        End Sub
        Public Shared Function FieldValues(pTableName As String, pAliasID As String) As Dictionary(Of String, String)
            ' The table and alias filters sit in the ON clause of the inner join, which filters
            ' the same way a WHERE would. FldValue is the key, so a repeated value would make Add
            ' throw.
            Dim dt As DataTable = QueryToDataTable(ADOcnSBO, "SELECT ""lZU"".""FldValue"", ""lZU"".""Descr"" FROM CUFD ZU INNER JOIN UFD1 ""lZU"" ON ""lZU"".""TableID"" = ZU.""TableID"" AND ZU.""TableID"" = '" & StrClean(pTableName) & "' AND ZU.""AliasID"" = '" & StrClean(pAliasID) & "' AND ""lZU"".""FieldID"" = ZU.""FieldID""", "")
            Dim oRet As New Dictionary(Of String, String)

            For Each rR As DataRow In dt.Rows
                oRet.Add(rR("FldValue"), rR("Descr"))
            Next
            Return oRet
        End Function
    End Class
End Module
