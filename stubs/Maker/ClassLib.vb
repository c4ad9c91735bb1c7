' Stand-in for the maker's class library IXVINOR_ClassLib: literals for SQL text, safe file names,
' exception dumps, per-user local settings (an XML file in the user's application data folder) and
' ADO helpers (query to DataTable, prepared statements) on the stand-in database (StandIn.Db).
Imports System.Globalization
Imports System.Xml

Namespace IXVINOR_ClassLib

    Public Class ClassGeneric
    End Class

    Public Module Objets
        Private ReadOnly SettingsLock As New Object

        ''' <summary>The text with its single quotes doubled for an SQL literal; pQuotes also surrounds it with quotes.</summary>
        Public Function StrClean(pValue As Object, Optional pQuotes As Boolean = False) As String
            Dim s As String = If(pValue Is Nothing OrElse IsDBNull(pValue), "", pValue.ToString()).Replace("'", "''")
            Return If(pQuotes, "'" & s & "'", s)
        End Function

        ''' <summary>A number for SQL text: "." as decimal separator, no grouping; empty gives 0 (or NULL when not pEmptyAsZero).</summary>
        Public Function ValClean(pValue As Object, Optional pQuotes As Boolean = False, Optional pInvariant As Boolean = True, Optional pEmptyAsZero As Boolean = True) As String
            If Not pEmptyAsZero AndAlso (pValue Is Nothing OrElse IsDBNull(pValue) OrElse pValue.ToString().Trim() = "") Then Return "NULL"
            Dim s As String = xVal(pValue).ToString("R", If(pInvariant, CultureInfo.InvariantCulture, CultureInfo.CurrentCulture))
            Return If(pQuotes, "'" & s & "'", s)
        End Function

        ''' <summary>Val that also takes "," as decimal separator and ignores spaces ("1 234,5" = 1234.5).</summary>
        Public Function xVal(pValue As Object) As Double
            If pValue Is Nothing OrElse IsDBNull(pValue) Then Return 0
            If TypeOf pValue IsNot String AndAlso IsNumeric(pValue) Then Return CDbl(pValue)
            Dim s As String = pValue.ToString().Replace(" ", "").Replace(ChrW(160), "").Replace(",", ".")
            Dim d As Double
            If Double.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, d) Then Return d
            Return Val(s)
        End Function

        ''' <summary>A date as an SQL literal 'yyyyMMdd' (with the time when pTime).</summary>
        Public Function Date2SQL(pDate As Date, Optional pQuotes As Boolean = False, Optional pTime As Boolean = False) As String
            Dim s As String = pDate.ToString(If(pTime, "yyyyMMdd HH:mm:ss", "yyyyMMdd"), CultureInfo.InvariantCulture)
            Return If(pQuotes, "'" & s & "'", s)
        End Function

        ''' <summary>The text with every character that a file name can't hold replaced by "_".</summary>
        Public Function CleanNomChamp(pName As String) As String
            Dim sb As New Text.StringBuilder()
            For Each c As Char In If(pName, "")
                sb.Append(If(Char.IsControl(c) OrElse "\/:*?""<>|".IndexOf(c) >= 0, "_"c, c))
            Next
            Return sb.ToString()
        End Function

        ''' <summary>Type, message and stack of the exception and of its inner exceptions, pDepth levels at most.</summary>
        Public Function StrDumpException(pEx As Exception, Optional pDepth As Integer = 10) As String
            Dim sb As New Text.StringBuilder()
            Dim level As Integer = 0
            While pEx IsNot Nothing AndAlso level < pDepth
                sb.AppendLine(If(level = 0, "", "--- Exception interne " & level & " ---"))
                sb.AppendLine(pEx.GetType().FullName & " : " & pEx.Message)
                sb.AppendLine(pEx.StackTrace)
                pEx = pEx.InnerException
                level += 1
            End While
            Return sb.ToString()
        End Function

        Public Function LocalGetSetting(pApp As String, pSection As String, pKey As String, Optional pDefault As String = "") As String
            SyncLock SettingsLock
                Dim n As XmlElement = SettingNode(LoadSettings(pApp), pSection, pKey, False)
                Return If(n Is Nothing, pDefault, n.InnerText)
            End SyncLock
        End Function

        Public Sub LocalSaveSetting(pApp As String, pSection As String, pKey As String, pValue As String)
            SyncLock SettingsLock
                Dim doc As XmlDocument = LoadSettings(pApp)
                SettingNode(doc, pSection, pKey, True).InnerText = If(pValue, "")
                IO.Directory.CreateDirectory(SettingsDir())
                doc.Save(SettingsFile(pApp))
            End SyncLock
        End Sub

        Friend Function SettingsDir() As String
            Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "IXVINOR")
        End Function

        Private Function SettingsFile(pApp As String) As String
            Return IO.Path.Combine(SettingsDir(), CleanNomChamp(pApp) & ".xml")
        End Function

        Private Function LoadSettings(pApp As String) As XmlDocument
            Dim doc As New XmlDocument()
            If IO.File.Exists(SettingsFile(pApp)) Then doc.Load(SettingsFile(pApp)) Else doc.AppendChild(doc.CreateElement("settings"))
            Return doc
        End Function

        ' <settings><section name=".."><key name="..">value</key></section></settings>
        Private Function SettingNode(pDoc As XmlDocument, pSection As String, pKey As String, pCreate As Boolean) As XmlElement
            Dim parent As XmlElement = pDoc.DocumentElement
            For Each name As String In {pSection, pKey}
                Dim found As XmlElement = parent.ChildNodes.OfType(Of XmlElement)().FirstOrDefault(Function(e) e.GetAttribute("name") = name)
                If found Is Nothing Then
                    If Not pCreate Then Return Nothing
                    found = pDoc.CreateElement(If(parent Is pDoc.DocumentElement, "section", "key"))
                    found.SetAttribute("name", name)
                    parent.AppendChild(found)
                End If
                parent = found
            Next
            Return parent
        End Function

        ''' <summary>A path written with "\" (as the add-on writes them) made usable on this system.</summary>
        Friend Function LocalPath(pPath As String) As String
            Return If(IO.Path.DirectorySeparatorChar = "\"c, pPath, pPath.Replace("\"c, IO.Path.DirectorySeparatorChar))
        End Function
    End Module

    Public Class ADOTools

        Public Shared Function QueryToDataTable(pConnection As ADODB.Connection, pSql As String, Optional pTableName As String = "") As DataTable
            If pConnection Is Nothing OrElse pConnection.State = ADODB.ObjectStateEnum.adStateClosed Then Throw New InvalidOperationException("La connexion ADO n'est pas ouverte.")
            Dim dt As DataTable = StandIn.Db.Query(pSql)
            If pTableName <> "" Then dt.TableName = pTableName
            Return dt
        End Function

        ''' <summary>A named statement with "?" parameters, prepared once and run many times.</summary>
        Public Class Statement
            Private Shared ReadOnly Prepared As New Dictionary(Of String, Statement)(StringComparer.OrdinalIgnoreCase)
            Private ReadOnly Sql As String
            Private ReadOnly Values As New List(Of Object)
            Private IsPrepared As Boolean

            Private Sub New(pSql As String)
                Sql = pSql
            End Sub

            Public Shared Function Add(pName As String, pSql As String, pConnection As ADODB.Connection, pArgs As Collection, Optional pTimeout As Integer = 30) As Statement
                If pConnection Is Nothing OrElse pConnection.State = ADODB.ObjectStateEnum.adStateClosed Then Throw New InvalidOperationException("La connexion ADO n'est pas ouverte.")
                Dim s As New Statement(pSql)
                If pArgs IsNot Nothing Then
                    For Each a As Object In pArgs
                        s.Values.Add(a)
                    Next
                End If
                SyncLock Prepared
                    Prepared(pName) = s
                End SyncLock
                Return s
            End Function

            Public Sub Prepare()
                Dim markers As Integer = Sql.Count(Function(c) c = "?"c)
                If markers <> Values.Count Then Throw New ArgumentException("La requête attend " & markers & " paramètre(s), " & Values.Count & " fourni(s).")
                IsPrepared = True
            End Sub

            Public Shared Function PreparedStatement(pName As String) As Statement
                Dim s As Statement = Nothing
                SyncLock Prepared
                    If Not Prepared.TryGetValue(pName, s) OrElse Not s.IsPrepared Then Throw New KeyNotFoundException("Requête non préparée : " & pName)
                End SyncLock
                Return s
            End Function

            Public Sub SetParams(pIndex As Integer, pValue As Object)
                Values(pIndex) = pValue
            End Sub

            Public Function ExecuteNonQuery() As Integer
                Return StandIn.Db.Execute(Sql, Values.ToArray())
            End Function
        End Class
    End Class
End Namespace
