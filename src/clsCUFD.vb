Imports ADODB
Imports IXVINOR_ClassLib
Imports IXVINOR_ClassLib.ADOTools
Partial Module modSDOne
    ''' <summary>
    ''' Reads the CUFD row matching a table name and alias, and keeps its field type, not-null flag
    ''' and default values as fields. A missing row throws, so a built instance always holds data
    ''' from the database.
    ''' </summary>
    Public Class clsCUFD
        Public TypeID As String
        Public NotNull As Boolean
        Public Dflt As String
        Public DfltDate As Date
        Public Sub New(pTableName As String, pAliasID As String)
            Dim rsCUFD As DataTable

            rsCUFD = ADOTools.QueryToDataTable(ADOcnSBO, "SELECT ""TypeID"", ""NotNull"", ""Dflt"", ""DfltDate"" FROM CUFD WHERE ""AliasID"" = '" & StrClean(pAliasID) & "' AND ""TableID"" = '" & StrClean(pTableName) & "'", "")
            If rsCUFD.Rows.Count = 0 Then Throw New Exception("La ZU " & pAliasID & " n'a pas été trouvé pour la table " & pTableName)
            TypeID = rsCUFD.Rows(0).Item("TypeID")
            ' NotNull is True only when the stored flag is exactly "Y"; any other value gives
            ' False.
            NotNull = rsCUFD.Rows(0).Item("NotNull") = "Y"
            Dflt = rsCUFD.Rows(0).Item("Dflt").ToString
            ' A null DfltDate leaves the field at Date's default value, so the cast is never
            ' attempted on DBNull.
            If Not IsDBNull(rsCUFD.Rows(0).Item("DfltDate")) Then DfltDate = rsCUFD.Rows(0).Item("DfltDate")
        End Sub
    End Class
End Module
