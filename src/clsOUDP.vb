Imports IXVINOR_ClassLib
Imports IXVINOR_ClassLib.ADOTools
Partial Module modSDOne
    ''' <summary>
    ''' Loads Name, U_IXVINOR_Next and U_IXVINOR_Cpt from the OUDP row with a given code, and throws
    ''' when no row has that code. A shared method writes a new U_IXVINOR_Next straight to the
    ''' table. That write does not change fields already loaded in existing instances, so a caller
    ''' needs a new instance to see the stored value.
    ''' </summary>
    Public Class clsOUDP
        Public Name As String
        Public IXVINOR_Next As String
        Public IXVINOR_Cpt As Integer
        Public Sub New(pCode As String)
            Dim rsOUDP As DataTable

            rsOUDP = ADOTools.QueryToDataTable(ADOcnSBO, "SELECT * FROM OUDP WHERE ""Code"" = '" & StrClean(pCode) & "'", "")
            If rsOUDP.Rows.Count = 0 Then Throw New Exception("Le département SAP (OUDP) avec le code " & pCode & " n'a pas été trouvé")
            Name = rsOUDP.Rows(0).Item("Name")
            IXVINOR_Next = rsOUDP.Rows(0).Item("U_IXVINOR_Next")
            IXVINOR_Cpt = rsOUDP.Rows(0).Item("U_IXVINOR_Cpt")
        End Sub
        Public Shared Sub UpdateIXVINORNextInDB(pCode As String, pNewIXVINOR_Next As String)
            ADOcnSBO.Execute("UPDATE OUDP SET ""U_IXVINOR_Next"" = '" & StrClean(pNewIXVINOR_Next) & "' WHERE ""Code"" = '" & StrClean(pCode) & "'")
        End Sub


    End Class
End Module
