' SD_One_Tools: the working hours of a weekday ("@IXVINOR_PARAMHORAIRES", Code 01 = Monday ... 07 = Sunday):
' start and end as HHMM, effective, travel and break hours.
Public Class clsParamHoraires
    Public ReadOnly HeureDebut, HeureFin As Integer
    Public ReadOnly Effectif, Trajet, Pause As Double

    ''' <summary>Throws when the day has no schedule (no row, or no hours).</summary>
    Public Sub New(day As DayOfWeek)
        Dim r = Rows("SELECT ""U_HeureDebut"", ""U_HeureFin"", ""U_Effectif"", ""U_Trajet"", ""U_Pause"" FROM ""@IXVINOR_PARAMHORAIRES"" WHERE ""Code"" = ?", GetStrJourForParamsHoraires(day)).FirstOrDefault
        If r IsNot Nothing Then
            HeureDebut = HHMM(r("U_HeureDebut"))
            HeureFin = HHMM(r("U_HeureFin"))
            Effectif = CDbl(If(r("U_Effectif"), 0))
            Trajet = CDbl(If(r("U_Trajet"), 0))
            Pause = CDbl(If(r("U_Pause"), 0))
        End If
        If HeureFin <= HeureDebut Then Throw New InvalidOperationException("SD-One : aucun horaire défini pour le " & WeekdayName(CInt(GetStrJourForParamsHoraires(day)), False, FirstDayOfWeek.Monday))
    End Sub

    ''' <summary>A time field comes back as HHMM, or as a time of day.</summary>
    Private Shared Function HHMM(v As Object) As Integer
        If TypeOf v Is Date Then Return CDate(v).Hour * 100 + CDate(v).Minute
        If TypeOf v Is TimeSpan Then Return CType(v, TimeSpan).Hours * 100 + CType(v, TimeSpan).Minutes
        Return CInt(If(v, 0))
    End Function

    Public Shared Function Count() As Integer
        Return CInt(Scalar("SELECT COUNT(*) FROM ""@IXVINOR_PARAMHORAIRES"""))
    End Function

    ''' <summary>Code of the weekday's row: 01 for Monday ... 07 for Sunday.</summary>
    Public Shared Function GetStrJourForParamsHoraires(day As DayOfWeek) As String
        Return If(day = DayOfWeek.Sunday, 7, CInt(day)).ToString("00")
    End Function
End Class
