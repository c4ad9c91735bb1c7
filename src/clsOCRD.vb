Imports IXVINOR_ClassLib
Imports IXVINOR_ClassLib.ADOTools
Imports IXVINOR_SBOClass.SBOTools
Partial Module modSDOne
    ''' <summary>
    ''' Returns the CardType stored in OCRD for one card code, using a single-value GetSelect query.
    ''' </summary>
    Public Class clsOCRD

        Public Shared Function GetCardType(pCardCode As String) As String
            Return GetSelect("SELECT ""CardType"" FROM OCRD WHERE ""CardCode"" = '" & StrClean(pCardCode) & "'")
        End Function

    End Class
End Module
