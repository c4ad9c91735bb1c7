Partial Module modSDOne
    ''' <summary>
    ''' Holds a first and last name. The parameterless constructor sets both to empty strings, so a
    ''' default instance holds text rather than Nothing.
    ''' </summary>
    Public Class clsPerson
        Public FirstName As String
        Public LastName As String
        Public Sub New()
            FirstName = ""
            LastName = ""
        End Sub
        Public Sub New(pFirstName As String, pLastName As String)
            FirstName = pFirstName
            LastName = pLastName
        End Sub
    End Class
End Module
