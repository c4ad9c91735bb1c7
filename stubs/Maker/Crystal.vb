' Stand-in for the maker's Crystal Reports wrapper (IXVINOR_CrystalInterface, IXVINOR_CrystalTools).
' There is no report renderer here. A report file is a small text file: its first line is the title,
' then one line per parameter "name;STRING|NUMERIC|DATE;optional (Y/N)". Preview prints the report,
' its connection and every parameter value it received to the stand-in client's output.
Imports System.Globalization
Imports IXVINOR_CrystalInterface
Imports IXVINOR_CrystalInterface.ICrystalDefinition

Namespace IXVINOR_CrystalInterface
    Public MustInherit Class ICrystalDefinition
        Public MustOverride Function loadreport(pPath As String) As ICrystalReport

        Interface ICrystalReport
            Inherits IDisposable
            Enum en_ParamType
                PT_STRING
                PT_NUMERIC
                PT_DATE
            End Enum
            Enum en_ReplaceConType
                None
                ConnectionProperties
            End Enum
            Enum en_ModeCnx
                SQLB1
                SAPB1HANA
            End Enum
            ReadOnly Property Params As IEnumerable(Of String)
            ReadOnly Property ParamType(pName As String) As en_ParamType
            Property ParamValue(pName As String) As Object
            Function IsOptionalParam(pName As String) As Boolean
            Property ReplaceConType As en_ReplaceConType
            Sub setTrustedLogon(pServer As String, pDatabase As String, pIntegrated As Boolean)
            Sub setLogon(pServer As String, pDatabase As String, pUser As String, pPassword As String, pMode As en_ModeCnx)
            Sub Preview(pMode As Integer)
        End Interface
    End Class
End Namespace

Namespace IXVINOR_CrystalTools
    Public Class Tools
        Public Shared Function getCrystalTools(pApp As String) As ICrystalDefinition
            Return New TextReports()
        End Function
    End Class

    Friend Class TextReports
        Inherits ICrystalDefinition
        Public Overrides Function loadreport(pPath As String) As ICrystalReport
            Return New TextReport(IXVINOR_ClassLib.Objets.LocalPath(pPath))
        End Function
    End Class

    Friend Class TextReport
        Implements ICrystalReport
        Private ReadOnly File As String
        Private ReadOnly Title As String
        Private ReadOnly Names As New List(Of String)
        Private ReadOnly Types As New Dictionary(Of String, ICrystalReport.en_ParamType)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly Optionals As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly Values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Private Connection As String = ""

        Public Sub New(pFile As String)
            File = pFile
            Dim lines() As String = IO.File.ReadAllLines(pFile)
            Title = If(lines.Length > 0, lines(0).Trim(), "")
            For Each l As String In lines.Skip(1)
                Dim p() As String = l.Split(";"c)
                If p(0).Trim() = "" Then Continue For
                Names.Add(p(0).Trim())
                Types(p(0).Trim()) = CType([Enum].Parse(GetType(ICrystalReport.en_ParamType), "PT_" & If(p.Length > 1, p(1).Trim(), "STRING"), True), ICrystalReport.en_ParamType)
                If p.Length > 2 AndAlso "YO1".Contains(p(2).Trim().ToUpper().FirstOrDefault()) Then Optionals.Add(p(0).Trim())
            Next
        End Sub

        Public ReadOnly Property Params As IEnumerable(Of String) Implements ICrystalReport.Params
            Get
                Return Names
            End Get
        End Property

        Public ReadOnly Property ParamType(pName As String) As ICrystalReport.en_ParamType Implements ICrystalReport.ParamType
            Get
                Return Types(pName)
            End Get
        End Property

        Public Property ParamValue(pName As String) As Object Implements ICrystalReport.ParamValue
            Get
                Dim v As Object = Nothing
                Values.TryGetValue(pName, v)
                Return v
            End Get
            Set(value As Object)
                If value IsNot Nothing Then
                    Select Case Types(pName)
                        Case ICrystalReport.en_ParamType.PT_NUMERIC : value = CDbl(value)
                        Case ICrystalReport.en_ParamType.PT_DATE : value = CDate(value)
                        Case Else : value = CStr(value)
                    End Select
                End If
                Values(pName) = value
            End Set
        End Property

        Public Function IsOptionalParam(pName As String) As Boolean Implements ICrystalReport.IsOptionalParam
            Return Optionals.Contains(pName)
        End Function

        Public Property ReplaceConType As ICrystalReport.en_ReplaceConType Implements ICrystalReport.ReplaceConType

        Public Sub setTrustedLogon(pServer As String, pDatabase As String, pIntegrated As Boolean) Implements ICrystalReport.setTrustedLogon
            ' Only records the connection for Preview's text: pIntegrated is ignored and no
            ' database is reached. Crystal Reports, by contrast, applies logon details to the
            ' report's tables so it can read its data when rendering.
            Connection = pDatabase & "@" & pServer
        End Sub

        Public Sub setLogon(pServer As String, pDatabase As String, pUser As String, pPassword As String, pMode As ICrystalReport.en_ModeCnx) Implements ICrystalReport.setLogon
            ' The password is neither kept nor shown, and no database is contacted. The string
            ' exists only so Preview can print user, database, server and mode.
            Connection = pUser & ":" & pDatabase & "@" & pServer & " (" & pMode.ToString() & ")"
        End Sub

        Public Sub Preview(pMode As Integer) Implements ICrystalReport.Preview
            Dim shown As IEnumerable(Of String) = Names.Select(Function(n) n & "=" & Show(ParamValue(n)))
            StandIn.Client.Show("[etat] " & Title & " (" & IO.Path.GetFileName(File) & If(Connection = "", "", ", " & Connection) & ") : " & String.Join("; ", shown))
        End Sub

        Private Shared Function Show(v As Object) As String
            If v Is Nothing Then Return "(vide)"
            If TypeOf v Is Date Then Return CDate(v).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture)
            If TypeOf v Is Double Then Return CDbl(v).ToString(CultureInfo.InvariantCulture)
            Return v.ToString()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Values.Clear()
        End Sub
    End Class
End Namespace
