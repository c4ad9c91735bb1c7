' Stand-in for the SAP Business One DI API (SAPbobsCOM): business objects kept in their tables (the row base
' class, user fields), activities (Contacts, OCLG) and user tables (UserTables / UserTable).
Imports System.Globalization

Namespace SAPbobsCOM
    ''' <summary>Base of the stand-in's business objects: public properties kept in table columns (Map entries
    ''' "Property=Column", ":t" for a time kept as HHMM) and the U_ user fields of the table.</summary>
    Public MustInherit Class DIRow
        Friend Comp As Company, Table As String, Map As String() = {}
        Friend ReadOnly UDF As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Private UF As UserFields
        Private Shared ReadOnly Letters As New Dictionary(Of Type, String) From {
            {GetType(BoYesNoEnum), "NY"}, {GetType(BoStatus), "OCCC"}, {GetType(BoActivities), "CMTNEP"}, {GetType(BoDocSpecialLineType), "TS"}}

        Public ReadOnly Property UserFields As UserFields
            Get
                If UF Is Nothing Then UF = New UserFields(Me)
                Return UF
            End Get
        End Property

        ''' <summary>The object as a row: column -> database value.</summary>
        Friend Function ToRow() As Dictionary(Of String, Object)
            Dim d As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase), l As String = Nothing
            For Each m In Map
                Dim p = m.Split("="c), c = p(1).Split(":"c), v = Me.GetType.GetProperty(p(0)).GetValue(Me)
                If v Is Nothing OrElse (TypeOf v Is Date AndAlso CDate(v) = Date.MinValue) Then
                    v = DBNull.Value
                ElseIf c.Length > 1 Then
                    v = CDate(v).Hour * 100 + CDate(v).Minute
                ElseIf TypeOf v Is Date Then
                    v = CDate(v).Date
                ElseIf Letters.TryGetValue(v.GetType, l) Then
                    v = l(CInt(v)).ToString
                ElseIf TypeOf v Is [Enum] Then
                    v = CInt(v)
                End If
                d(c(0)) = v
            Next
            For Each kv In UDF
                d(kv.Key) = kv.Value
            Next
            Return d
        End Function

        Friend Sub FromRow(d As IDictionary(Of String, Object))
            Dim l As String = Nothing
            For Each m In Map
                Dim p = m.Split("="c), c = p(1).Split(":"c), pi = Me.GetType.GetProperty(p(0)), t = pi.PropertyType, v As Object = Nothing
                If Not d.TryGetValue(c(0), v) Then Continue For
                If v Is Nothing OrElse IsDBNull(v) Then
                    v = If(t Is GetType(String), "", If(t.IsValueType, Activator.CreateInstance(t), Nothing))
                ElseIf c.Length > 1 Then
                    v = New Date(1899, 12, 30, CInt(v) \ 100 Mod 24, CInt(v) Mod 100, 0)
                ElseIf Letters.TryGetValue(t, l) Then
                    v = [Enum].ToObject(t, Math.Max(l.IndexOf(v.ToString), 0))
                ElseIf t.IsEnum Then
                    v = [Enum].ToObject(t, CInt(v))
                Else
                    v = Convert.ChangeType(v, t, CultureInfo.InvariantCulture)
                End If
                pi.SetValue(Me, v)
            Next
            UDF.Clear()
            For Each kv In d.Where(Function(x) x.Key.StartsWith("U_", StringComparison.OrdinalIgnoreCase))
                UDF(kv.Key) = kv.Value
            Next
        End Sub

        Friend Shared Function Dict(r As DataRow) As Dictionary(Of String, Object)
            Return r.Table.Columns.Cast(Of DataColumn).ToDictionary(Function(c) c.ColumnName, Function(c) r(c), StringComparer.OrdinalIgnoreCase)
        End Function

        ''' <summary>The rows of table matching "col = ?" pairs, ordered.</summary>
        Friend Function Rows(table As String, where As String, order As String, ParamArray args() As Object) As List(Of Dictionary(Of String, Object))
            Return Comp.Run("SELECT * FROM """ & table & """ WHERE " & where & If(order = "", "", " ORDER BY " & order), args).Rows.Cast(Of DataRow).Select(AddressOf Dict).ToList
        End Function

        ''' <summary>
        ''' Writes the row straight into the table with SQL and drops any key that is not a column
        ''' of it. The DI API instead passes an object through the application's own business logic
        ''' before it is stored.
        ''' </summary>
        Friend Sub InsertRow(table As String, d As Dictionary(Of String, Object))
            Dim cols = d.Keys.Where(Function(c) Comp.Schema(table).Columns.Contains(c)).ToList
            Comp.Run("INSERT INTO """ & table & """ (" & String.Join(", ", cols.Select(Function(c) """" & c & """")) & ") VALUES (" &
                     String.Join(", ", cols.Select(Function(c) "?")) & ")", cols.Select(Function(c) d(c)).ToArray)
        End Sub

        ''' <summary>Updates the row of table whose key columns hold the values of d.</summary>
        Friend Sub UpdateRow(table As String, d As Dictionary(Of String, Object), ParamArray keys() As String)
            Dim cols = d.Keys.Where(Function(c) Not keys.Contains(c, StringComparer.OrdinalIgnoreCase) AndAlso Comp.Schema(table).Columns.Contains(c)).ToList
            Comp.Run("UPDATE """ & table & """ SET " & String.Join(", ", cols.Select(Function(c) """" & c & """ = ?")) & " WHERE " &
                     String.Join(" AND ", keys.Select(Function(k) """" & k & """ = ?")), cols.Concat(keys).Select(Function(c) d(c)).ToArray)
        End Sub

        ''' <summary>Names of the U_ columns of the table, in their written case.</summary>
        Friend Function UdfNames() As List(Of String)
            Dim w As String = Nothing
            Return Comp.Schema(Table).Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).
                Where(Function(n) n.StartsWith("U_", StringComparison.OrdinalIgnoreCase)).
                Select(Function(n) If(StandIn.Dialect.Known.TryGetValue(n.ToLowerInvariant, w), w, n)).ToList
        End Function

        Friend Function UdfType(n As String) As Type
            Return Comp.Schema(Table).Columns(n).DataType
        End Function

        Friend Function UdfValues(n As String) As ValidValues
            Dim vv As New ValidValues
            For Each r As DataRow In Comp.Run("SELECT T1.""FldValue"", T1.""Descr"" FROM CUFD T0 JOIN UFD1 T1 ON T1.""TableID"" = T0.""TableID"" AND T1.""FieldID"" = T0.""FieldID"" " &
                                               "WHERE T0.""TableID"" = ? AND T0.""AliasID"" = ? ORDER BY T1.""IndexID""", UserFieldsMD.CufdTable(Table), n.Substring(2)).Rows
                vv.List.Add(New ValidValue With {.Value = r(0).ToString, .Description = r(1).ToString})
            Next
            Return vv
        End Function

        ''' <summary>A value given to a user field, in the type of its column.</summary>
        Friend Shared Function Coerce(v As Object, t As Type) As Object
            If v Is Nothing OrElse IsDBNull(v) Then Return DBNull.Value
            If t Is GetType(String) Then Return CStr(v)
            If TypeOf v Is String AndAlso CStr(v).Trim = "" Then Return DBNull.Value
            If t Is GetType(Date) Then
                Dim d As Date
                If TypeOf v Is Date Then Return If(CDate(v) = Date.MinValue, DBNull.Value, CDate(v).Date)
                If Date.TryParseExact(CStr(v), {"yyyyMMdd", "yyyy-MM-dd"}, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d
                Return CDate(v)
            End If
            Dim n As Decimal
            If TypeOf v Is Date Then Return Convert.ChangeType(CDate(v).Hour * 100 + CDate(v).Minute, t) ' a time field keeps HHMM
            If TypeOf v Is String Then
                If Not Decimal.TryParse(CStr(v), NumberStyles.Any, CultureInfo.CurrentCulture, n) Then n = Decimal.Parse(CStr(v).Replace(",", "."), NumberStyles.Any, CultureInfo.InvariantCulture)
            Else
                n = Convert.ToDecimal(v)
            End If
            Return Convert.ChangeType(n, t)
        End Function

        Friend Function NotFound(what As String) As Boolean
            Comp.SetError(-2028, "Aucun enregistrement correspondant (" & what & ")")
            Return False
        End Function
    End Class

    Public Class UserFields
        Public ReadOnly Property Fields As Fields
        Friend Sub New(o As DIRow)
            Fields = New Fields(AddressOf o.UdfNames,
                Function(n) Recordset.DIValue(If(o.UDF.ContainsKey(n), o.UDF(n), DBNull.Value), o.UdfType(n)),
                Sub(n, v) o.UDF(n) = DIRow.Coerce(v, o.UdfType(n)), AddressOf o.UdfType, AddressOf o.UdfValues)
        End Sub
    End Class

    ''' <summary>Activities (OCLG), key ClgCode.</summary>
    Public Class Contacts
        Inherits DIRow
        Public Property ContactCode As Integer
        Public Property Activity As BoActivities = BoActivities.cn_Conversation
        Public Property ActivityType As Integer = -1
        Public Property Subject As Integer = -1
        Public Property CardCode As String = ""
        Public Property ContactPersonCode As Integer
        Public Property Details As String = ""
        Public Property Notes As String = ""
        Public Property HandledBy As Integer
        Public Property Recontact As Date
        Public Property StartTime As Date
        Public Property EndDuedate As Date
        Public Property EndTime As Date
        Public Property Duration As Double
        Public Property Closed As BoYesNoEnum
        Public Property CloseDate As Date
        Public Property Personalflag As BoYesNoEnum
        Public Property Inactiveflag As BoYesNoEnum
        Public Property DocType As String = "-1"
        Public Property DocEntry As String = ""
        Public Property DocNum As String = ""
        Public Property Location As Integer
        Public Property Street As String = ""
        Public Property City As String = ""
        Public Property Country As String = ""
        Public Property State As String = ""
        Public Property Phone As String = ""
        Public Property SalesEmployee As Integer
        Public Property AttachmentEntry As Integer
        Public Property ContactDate As Date
        Public Property ContactTime As Date

        Friend Sub New(c As Company)
            Comp = c : Table = "OCLG"
            Map = {"ContactCode=ClgCode", "Activity=Action", "ActivityType=CntctType", "Subject=CntctSbjct", "CardCode=CardCode", "ContactPersonCode=CntctCode",
                   "Details=Details", "Notes=Notes", "HandledBy=AttendUser", "Recontact=Recontact", "StartTime=BeginTime:t", "EndDuedate=endDate", "EndTime=ENDTime:t",
                   "Duration=Duration", "Closed=Closed", "CloseDate=CloseDate", "Personalflag=personal", "Inactiveflag=inactive", "DocType=DocType", "DocEntry=DocEntry",
                   "DocNum=DocNum", "Location=Location", "Street=street", "City=city", "Country=country", "State=state", "Phone=Tel", "SalesEmployee=SlpCode",
                   "AttachmentEntry=AtcEntry", "ContactDate=CntctDate", "ContactTime=CntctTime:t"}
        End Sub

        Public Function GetByKey(ContactCode As Integer) As Boolean
            Dim r = Rows("OCLG", """ClgCode"" = ?", "", ContactCode)
            If r.Count = 0 Then Return NotFound("OCLG " & ContactCode)
            FromRow(r(0))
            Return True
        End Function

        Public Function Add() As Integer
            ' Only the checks in Check, the key and the creation stamp are applied before the
            ' insert. The DI API runs the application's full validation of an activity.
            Return Comp.Atomic(Sub()
                                   Check()
                                   ContactCode = Comp.NextKey("OCLG", "ClgCode")
                                   ContactDate = Today : ContactTime = Now
                                   Dim d = ToRow() : d("UserSign") = Comp.UserSignature
                                   InsertRow("OCLG", d)
                                   Comp.SetNewObject(ContactCode, "33")
                               End Sub)
        End Function

        Public Function Update() As Integer
            Return Comp.Atomic(Sub()
                                   If ContactCode = 0 Then Throw New DIError(-2028, "Activité non chargée (GetByKey)")
                                   Check()
                                   UpdateRow("OCLG", ToRow(), "ClgCode")
                               End Sub)
        End Function

        ''' <summary>The ERP's checks and its completion of the schedule (start now, 15 minutes by default).</summary>
        Private Sub Check()
            If Personalflag = BoYesNoEnum.tNO AndAlso Comp.Value("SELECT 1 FROM OCRD WHERE ""CardCode"" = ?", CardCode) Is Nothing Then
                Throw New DIError(-5002, "Code partenaire invalide [OCLG.CardCode] : '" & CardCode & "'")
            End If
            If Recontact = Date.MinValue Then Recontact = Today
            If StartTime = Date.MinValue Then StartTime = New Date(1899, 12, 30).Add(Now.TimeOfDay)
            ' The default end runs on from the start, into the next day when the start is late in the evening.
            Dim defaultEnd As Date = Recontact.Date.Add(StartTime.TimeOfDay).AddMinutes(If(Duration > 0, Duration, 15))
            If EndDuedate = Date.MinValue Then EndDuedate = If(EndTime = Date.MinValue, defaultEnd.Date, Recontact)
            If EndTime = Date.MinValue Then EndTime = New Date(1899, 12, 30).Add(defaultEnd.TimeOfDay)
            Duration = (EndDuedate.Date.AddHours(EndTime.Hour).AddMinutes(EndTime.Minute) - Recontact.Date.AddHours(StartTime.Hour).AddMinutes(StartTime.Minute)).TotalMinutes
            If Duration < 0 Then Throw New DIError(-5002, "La fin de l'activité précède son début")
            If Closed = BoYesNoEnum.tYES AndAlso CloseDate = Date.MinValue Then CloseDate = Today
        End Sub
    End Class

    Public Class UserTables
        Private ReadOnly Comp As Company
        Friend Sub New(c As Company)
            Comp = c
        End Sub
        Default Public ReadOnly Property Item(Index As Object) As UserTable
            Get
                Return New UserTable(Comp, CStr(Index))
            End Get
        End Property
    End Class

    ''' <summary>A user table "@NAME" (Code, Name and its U_ fields).</summary>
    Public Class UserTable
        Inherits DIRow
        Public Property Code As String = ""
        Public Property Name As String = ""
        Public ReadOnly Property TableName As String
        Private Key As String

        Friend Sub New(c As Company, name As String)
            Comp = c : Map = {"Code=Code", "Name=Name"}
            ' The table keeps the spelling it was created with (OUTB), whatever the caller writes.
            Dim known = Comp.Value("SELECT ""TableName"" FROM OUTB WHERE upper(""TableName"") = upper(?)", name.TrimStart("@"c))
            If known Is Nothing Then Throw New DIError(-1, "Table utilisateur inconnue : @" & name.TrimStart("@"c))
            TableName = CStr(known) : Table = "@" & TableName
        End Sub

        Public Function GetByKey(Code As String) As Boolean
            Dim r = Rows(Table, """Code"" = ?", "", Code)
            If r.Count = 0 Then Return NotFound(Table & " " & Code)
            FromRow(r(0)) : Key = Me.Code
            Return True
        End Function

        Public Function Add() As Integer
            Return Comp.Atomic(Sub()
                                   If Code = "" Then Throw New DIError(-5002, "Code obligatoire [" & Table & ".Code]")
                                   If Name = "" Then Name = Code
                                   If Comp.Value("SELECT 1 FROM """ & Table & """ WHERE ""Code"" = ?", Code) IsNot Nothing Then
                                       Throw New DIError(-2035, "Cette entrée existe déjà dans la table [" & Table & "] : " & Code)
                                   End If
                                   Dim d = ToRow()
                                   If Comp.Schema(Table).Columns.Contains("DocEntry") Then d("DocEntry") = Comp.NextKey(Table, "DocEntry")
                                   InsertRow(Table, d)
                                   Key = Code : Comp.SetNewObject(Code, Table)
                               End Sub)
        End Function

        Public Function Update() As Integer
            Return Comp.Atomic(Sub()
                                   If Key Is Nothing Then Throw New DIError(-2028, "Enregistrement non chargé (GetByKey)")
                                   Dim d = ToRow() : d("Code") = Key
                                   UpdateRow(Table, d, "Code")
                               End Sub)
        End Function

        Public Function Remove() As Integer
            Return Comp.Atomic(Sub()
                                   If Key Is Nothing Then Throw New DIError(-2028, "Enregistrement non chargé (GetByKey)")
                                   Comp.Run("DELETE FROM """ & Table & """ WHERE ""Code"" = ?", Key)
                                   Key = Nothing
                               End Sub)
        End Function
    End Class
End Namespace

Namespace SAPbobsCOM
    ''' <summary>Query categories of the query manager (OQCN).</summary>
    Public Class QueryCategories
        Inherits DIRow
        Public Property Code As Integer
        Public Property Name As String = ""
        Public Property Permissions As String = ""

        Friend Sub New(c As Company)
            Comp = c : Table = "OQCN" : Map = {"Code=CategoryId", "Name=CatName", "Permissions=PermMask"}
        End Sub

        Public Function GetByKey(Code As Integer) As Boolean
            Dim r = Rows(Table, """CategoryId"" = ?", "", Code)
            If r.Count = 0 Then Return NotFound("OQCN " & Code)
            FromRow(r(0))
            Return True
        End Function

        Public Function Add() As Integer
            Return Comp.Atomic(Sub()
                                   If Name = "" Then Throw New DIError(-5002, "Nom de catégorie obligatoire")
                                   If Comp.Value("SELECT 1 FROM OQCN WHERE ""CatName"" = ?", Name) IsNot Nothing Then Throw New DIError(-2035, "La catégorie existe déjà : " & Name)
                                   Code = Comp.NextKey(Table, "CategoryId")
                                   InsertRow(Table, ToRow())
                                   Comp.SetNewObject(Code, "134")
                               End Sub)
        End Function

        Public Function Update() As Integer
            Return Comp.Atomic(Sub() UpdateRow(Table, ToRow(), "CategoryId"))
        End Function
    End Class

    ''' <summary>Saved queries of the query manager (OUQR), key (InternalKey, QueryCategory).</summary>
    Public Class UserQueries
        Inherits DIRow
        Public Property InternalKey As Integer
        Public Property Query As String = ""
        Public Property QueryCategory As Integer = -1
        Public Property QueryDescription As String = ""

        Friend Sub New(c As Company)
            Comp = c : Table = "OUQR" : Map = {"InternalKey=IntrnalKey", "Query=QString", "QueryCategory=QCategory", "QueryDescription=QName"}
        End Sub

        Public Function GetByKey(InternalKey As Integer, QueryCategory As Integer) As Boolean
            Dim r = Rows(Table, """IntrnalKey"" = ? AND ""QCategory"" = ?", "", InternalKey, QueryCategory)
            If r.Count = 0 Then Return NotFound("OUQR " & InternalKey)
            FromRow(r(0))
            Return True
        End Function

        Public Function Add() As Integer
            Return Comp.Atomic(Sub()
                                   If QueryDescription = "" OrElse Query = "" Then Throw New DIError(-5002, "Nom et texte de la requête obligatoires")
                                   If Comp.Value("SELECT 1 FROM OQCN WHERE ""CategoryId"" = ?", QueryCategory) Is Nothing AndAlso QueryCategory <> -1 Then Throw New DIError(-5002, "Catégorie inconnue : " & QueryCategory)
                                   If Comp.Value("SELECT 1 FROM OUQR WHERE ""QName"" = ? AND ""QCategory"" = ?", QueryDescription, QueryCategory) IsNot Nothing Then
                                       Throw New DIError(-2035, "La requête existe déjà dans cette catégorie : " & QueryDescription)
                                   End If
                                   InternalKey = Comp.NextKey(Table, "IntrnalKey")
                                   InsertRow(Table, ToRow())
                                   Comp.SetNewObject(InternalKey, "110")
                               End Sub)
        End Function

        Public Function Update() As Integer
            Return Comp.Atomic(Sub() UpdateRow(Table, ToRow(), "IntrnalKey"))
        End Function

        Public Function Remove() As Integer
            Return Comp.Atomic(Sub() Comp.Run("DELETE FROM OUQR WHERE ""IntrnalKey"" = ?", InternalKey))
        End Function
    End Class
End Namespace
