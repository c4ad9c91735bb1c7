Imports System.Data
Imports IXVINOR_ClassLib
Imports IXVINOR_SBOClass
Imports IXVINOR_SBOClass.SBOTools
Imports IXVINOR_ClassLib.ADOTools
Partial Module modSDOne
    ''' <summary>
    ''' Reads OHEM records by empID or by userId and shapes them into names, a whole row or a
    ''' numeric rate. Each method runs its own query on ADOcnSBO and keeps no state, so the calls
    ''' can be made in any order.
    ''' </summary>
    Public Class clsOHEM

        Public Shared Function UsersID(Optional pForTempsOnly As Boolean = False) As Dictionary(Of String, clsPerson)
            Dim sReq As String
            Dim dt As DataTable
            Dim oRet As Dictionary(Of String, clsPerson)

            ' The COALESCE to -1 drops rows with a null userId, and the cast turns the key into
            ' text.
            sReq = "SELECT CAST(""userID"" AS VARCHAR(4)) AS ""userID"", ""lastName"", ""firstName"" FROM OHEM WHERE COALESCE(""userId"", -1) <> -1"
            ' Only when asked is the list narrowed to rows flagged 'Y' in U_IXVINOR_ForTemps.
            If pForTempsOnly Then sReq &= " AND ""U_IXVINOR_ForTemps"" = 'Y'"
            dt = QueryToDataTable(ADOcnSBO, sReq, "")
            oRet = New Dictionary(Of String, clsPerson)
            For Each rR As DataRow In dt.Rows
                oRet.Add(rR("userID"), New clsPerson(rR("firstName"), rR("lastName")))
            Next
            Return oRet
        End Function

        ''' <summary>
        ''' Retourne le rs d'un employé depuis le empID
        ''' </summary>
        ''' <param name="pEmpID">empID dans OHEM</param>
        ''' <returns>rs ou Nothing si pas de résultat</returns>
        ''' <remarks>Le 21/05/2015 : Fonction ajoutée pour GetCodeProjetLine</remarks>
        Public Shared Function GetEmployeeDataRow(pEmpID As Integer) As DataRow
            Dim dt As DataTable

            dt = ADOTools.QueryToDataTable(ADOcnSBO, "SELECT * FROM OHEM WHERE ""empID"" = " & pEmpID.ToString, "")
            If dt.Rows.Count = 0 Then Return Nothing
            Return dt.Rows(0)
        End Function
        Public Shared Function GetTaux(pUserID As Integer) As Double
            Dim sTaux As String = GetSelect("SELECT ""U_IXVINOR_Taux"" FROM OHEM WHERE ""userId"" = " & pUserID.ToString)
            ' An empty string from GetSelect is replaced by "0", so xVal always receives a number
            ' as text.
            If sTaux = "" Then sTaux = "0"
            Return xVal(sTaux)
        End Function

        Public Shared Function GetPerson(pUserID As Integer) As clsPerson
            Dim dt As DataTable
            Dim oRet As New clsPerson

            dt = QueryToDataTable(ADOcnSBO, "SELECT ""firstName"", ""lastName"" FROM OHEM WHERE ""userId"" = " & pUserID.ToString, "")
            ' With no matching user, the clsPerson from the parameterless constructor, with empty
            ' names, is returned instead of Nothing.
            If dt.Rows.Count > 0 Then
                oRet.FirstName = dt.Rows(0).Item("firstName")
                oRet.LastName = dt.Rows(0).Item("lastName")
            End If
            Return oRet
        End Function
    End Class
End Module
