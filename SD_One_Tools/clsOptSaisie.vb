' SD_One_Tools: which user fields of the activities (OCLG) the time entry and the activity assistant show
' ("@IXVINOR_OPTSAISIE").
Public Class clsOptSaisie
    Public Code, FieldID, Description As String
    Public IsDisplayed As Boolean

    ''' <summary>A code of "0" or "" gets the next free number at InsertToDB.</summary>
    Public Sub New(code As String, fieldID As String, description As String, displayed As Boolean)
        Me.Code = code : Me.FieldID = fieldID : Me.Description = description : IsDisplayed = displayed
    End Sub

    Public Sub InsertToDB()
        If Code = "" OrElse Code = "0" Then Code = NextCode("@IXVINOR_OPTSAISIE").ToString
        Run("INSERT INTO ""@IXVINOR_OPTSAISIE"" (""Code"", ""Name"", ""U_FieldID"", ""U_Description"", ""U_IsDisplayed"") VALUES (?, ?, ?, ?, ?)",
            Code, Code, If(FieldID, ""), If(Description, ""), If(IsDisplayed, "Y", "N"))
    End Sub

    ''' <summary>The options by field (alias without U_), in their order; only the displayed ones if asked.</summary>
    Public Shared Function OptSaisies(onlyDisplayed As Boolean) As Dictionary(Of String, clsOptSaisie)
        Dim res As New Dictionary(Of String, clsOptSaisie)
        For Each r In Rows("SELECT ""Code"", ""U_FieldID"", ""U_Description"", ""U_IsDisplayed"" FROM ""@IXVINOR_OPTSAISIE"" WHERE ""U_IsDisplayed"" = 'Y' OR ? = 'N' ORDER BY CAST(""Code"" AS INTEGER)", If(onlyDisplayed, "Y", "N"))
            If Not res.ContainsKey(Txt(r("U_FieldID"))) Then res.Add(Txt(r("U_FieldID")), New clsOptSaisie(Txt(r("Code")), Txt(r("U_FieldID")), Txt(r("U_Description")), Txt(r("U_IsDisplayed")) = "Y"))
        Next
        Return res
    End Function

    Public Shared Sub DeleteAll()
        Run("DELETE FROM ""@IXVINOR_OPTSAISIE""")
    End Sub
End Class
