' Stand-in for the SAP Business One DI API (SAPbobsCOM): Company (connection from StandIn.Settings, transactions,
' last error, new object key), Recordset, Fields, SBObob and the CompanyService pieces the add-on calls.
Imports System.Globalization
Imports Npgsql

Namespace SAPbobsCOM
    ''' <summary>A refused DI operation: its code and message become the company's last error.</summary>
    Friend Class DIError
        Inherits Exception
        Friend ReadOnly Code As Integer
        Friend Sub New(code As Integer, msg As String)
            MyBase.New(msg)
            Me.Code = code
        End Sub
    End Class

    Public Class Company
        ''' <summary>
        ''' Server, DbUserName, DbPassword, UseTrusted and DbServerType are stored but never read by
        ''' Connect in this stub, which always connects through StandIn.Settings; the real DI API
        ''' uses these properties to reach the database server.
        ''' </summary>
        Public Property Server As String = "localhost"
        Public Property CompanyDB As String = ""
        Public Property UserName As String = ""
        Public Property Password As String = ""
        Public Property DbUserName As String = ""
        Public Property DbPassword As String = ""
        Public Property UseTrusted As Boolean
        Public Property DbServerType As BoDataServerTypes = BoDataServerTypes.dst_MSSQL2017
        Public Property XmlExportType As BoXmlExportTypes = BoXmlExportTypes.xet_AllNodes
        Public Property XMLAsString As Boolean
        Public ReadOnly Property Connected As Boolean
        Public ReadOnly Property CompanyName As String = ""
        Public ReadOnly Property UserSignature As Integer
        ''' <summary>
        ''' Fixed value in this stub; the real DI API reports the version of the connected company
        ''' database.
        ''' </summary>
        Public ReadOnly Property Version As Integer = 1000190
        Public ReadOnly Property AttachMentPath As String = ""
        Public ReadOnly Property UserTables As New UserTables(Me)

        Private Tx As NpgsqlConnection, ErrCode As Integer, ErrMsg As String = "", NewKey As String = "", NewType As String = ""
        Friend Shared ReadOnly Schemas As New Concurrent.ConcurrentDictionary(Of String, DataTable)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>Connects to the stand-in company of StandIn.Settings as UserName (Settings.UserName when not set). 0 = ok.</summary>
        Public Function Connect() As Integer
            Try
                ' Password is never checked in this stub: any known USER_CODE connects, and an
                ' empty UserName falls back to the settings' user. The real Connect refuses a
                ' wrong password or a missing user name with a nonzero code.
                If UserName = "" Then UserName = StandIn.Settings.UserName
                Schemas.Clear()
                _CompanyDB = New NpgsqlConnectionStringBuilder(StandIn.Settings.ConnectionString).Database
                Dim u = Run("SELECT ""USERID"", (SELECT ""CompnyName"" FROM OADM) FROM OUSR WHERE ""USER_CODE"" = ?", UserName)
                If u.Rows.Count = 0 Then Return SetError(-4008, "Utilisateur inconnu : " & UserName)
                _UserSignature = CInt(u.Rows(0)(0)) : _CompanyName = u.Rows(0)(1).ToString
                _AttachMentPath = StandIn.Settings.AttachmentPath & IO.Path.DirectorySeparatorChar
                IO.Directory.CreateDirectory(_AttachMentPath)
                _Connected = True
                Return SetError(0, "")
            Catch ex As Exception
                Return SetError(-1, "Connexion à la base impossible : " & ex.Message)
            End Try
        End Function

        Public Sub Disconnect()
            If Tx IsNot Nothing Then EndTransaction(BoWfTransOpt.wf_RollBack)
            _Connected = False
        End Sub

        Public Function GetBusinessObject(Object_Type As BoObjectTypes) As Object
            Select Case Object_Type
                Case BoObjectTypes.BoRecordset : Return New Recordset(Me)
                Case BoObjectTypes.BoBridge : Return New SBObob(Me)
                Case BoObjectTypes.oUserFields : Return New UserFieldsMD(Me)
                Case BoObjectTypes.oUserTables : Return New UserTablesMD(Me)
                Case BoObjectTypes.oContacts : Return New Contacts(Me)
                Case BoObjectTypes.oAttachments2 : Return New Attachments2(Me)
                Case BoObjectTypes.oQueryCategories : Return New QueryCategories(Me)
                Case BoObjectTypes.oUserQueries : Return New UserQueries(Me)
            End Select
            ' Only the types listed above and document types known to Documents.Prefix are built.
            ' Any other type throws NotSupportedException, where the real DI API returns the
            ' requested business object.
            If Documents.Prefix(Object_Type) IsNot Nothing Then Return New Documents(Me, Object_Type)
            ' In this stub the failure is an exception, not an error code left as the company's
            ' last error.
            Throw New NotSupportedException("Objet DI " & Object_Type.ToString & " non fourni par le serveur de remplacement")
        End Function

        Public Function GetCompanyService() As CompanyService
            Return New CompanyService(Me)
        End Function

#Region "Errors and keys"
        Public Sub GetLastError(ByRef errCode As Integer, ByRef errMsg As String)
            errCode = ErrCode : errMsg = ErrMsg
        End Sub
        Public Function GetLastErrorCode() As Integer
            Return ErrCode
        End Function
        Public Function GetLastErrorDescription() As String
            Return ErrMsg
        End Function
        Public Function GetNewObjectKey() As String
            Return NewKey
        End Function
        Public Function GetNewObjectType() As String
            Return NewType
        End Function
        Friend Function SetError(code As Integer, msg As String) As Integer
            ErrCode = code : ErrMsg = msg
            Return code
        End Function
        Friend Sub SetNewObject(key As Object, type As String)
            NewKey = key.ToString : NewType = type
        End Sub
#End Region

#Region "Transactions and SQL"
        Public ReadOnly Property InTransaction As Boolean
            Get
                Return Tx IsNot Nothing
            End Get
        End Property

        Public Sub StartTransaction()
            If Tx IsNot Nothing Then Throw New InvalidOperationException("Une transaction est déjà en cours")
            Dim cn = StandIn.Db.Open()
            Ctl(cn, "BEGIN")
            Tx = cn
        End Sub

        Public Sub EndTransaction(endType As BoWfTransOpt)
            If Tx Is Nothing Then Throw New InvalidOperationException("Aucune transaction en cours")
            Dim cn = Tx
            Tx = Nothing
            Try
                Ctl(cn, If(endType = BoWfTransOpt.wf_Commit, "COMMIT", "ROLLBACK"))
            Finally
                cn.Dispose()
            End Try
        End Sub

        Private Shared Sub Ctl(cn As NpgsqlConnection, sql As String)
            Using cmd As New NpgsqlCommand(sql, cn) : cmd.ExecuteNonQuery() : End Using
        End Sub

        ''' <summary>One statement, on the transaction's connection while one is open.</summary>
        Friend Function Run(sql As String, ParamArray args() As Object) As DataTable
            Dim n As Integer, cn = Tx
            If cn IsNot Nothing Then
                SyncLock cn
                    Return StandIn.Db.Run(cn, sql, args, n, True)
                End SyncLock
            End If
            Using c = StandIn.Db.Open()
                Return StandIn.Db.Run(c, sql, args, n)
            End Using
        End Function

        Friend Function Value(sql As String, ParamArray args() As Object) As Object
            Dim t = Run(sql, args)
            Return If(t Is Nothing OrElse t.Rows.Count = 0 OrElse IsDBNull(t.Rows(0)(0)), Nothing, t.Rows(0)(0))
        End Function

        ''' <summary>Next key of a table: MAX(col) + 1.</summary>
        Friend Function NextKey(table As String, col As String) As Integer
            Return CInt(Value("SELECT COALESCE(MAX(""" & col & """), 0) + 1 FROM """ & table & """"))
        End Function

        ''' <summary>Columns (name, type) of a table, as the stand-in's DI objects see them.</summary>
        Friend Function Schema(table As String) As DataTable
            ' The column list is cached per table name across every Company instance, and Connect
            ' clears it. A table altered after its first read keeps its old columns here until the
            ' next Connect.
            Return Schemas.GetOrAdd(table, Function(t) Run("SELECT * FROM """ & t & """ WHERE 1 = 0"))
        End Function

        ''' <summary>A DI write: all or nothing (its own transaction, or a savepoint inside the caller's). 0 = ok,
        ''' else the DI error code, also kept as the last error.</summary>
        Friend Function Atomic(work As Action) As Integer
            Dim own = Tx Is Nothing
            If own Then StartTransaction() Else SyncLock Tx : Ctl(Tx, "SAVEPOINT sdone_obj") : End SyncLock
            Try
                work()
                If own Then EndTransaction(BoWfTransOpt.wf_Commit) Else SyncLock Tx : Ctl(Tx, "RELEASE SAVEPOINT sdone_obj") : End SyncLock
                Return SetError(0, "")
            Catch ex As Exception
                If own Then EndTransaction(BoWfTransOpt.wf_RollBack) Else SyncLock Tx : Ctl(Tx, "ROLLBACK TO SAVEPOINT sdone_obj") : End SyncLock
                Return SetError(If(TypeOf ex Is DIError, CType(ex, DIError).Code, -1), ex.Message)
            End Try
        End Function
#End Region
    End Class

    Public Class CompanyService
        Private ReadOnly Comp As Company
        Friend Sub New(c As Company)
            Comp = c
        End Sub
        Public Function GetAdminInfo() As AdminInfo
            Dim r = Comp.Run("SELECT * FROM OADM").Rows(0)
            Dim yn = Function(c As String) If(r(c).ToString = "Y", BoYesNoEnum.tYES, BoYesNoEnum.tNO)
            Return New AdminInfo With {.CompanyName = r("CompnyName").ToString, .LocalCurrency = r("MainCurncy").ToString,
                .RestrictOrders = yn("OrderLimit"), .CreditRestriction = yn("CreditLimit"), .CommitmentRestriction = yn("ObligLimit")}
        End Function
        Public Function GetBusinessService(serviceType As ServiceTypes) As Object
            ' FormPreferencesService is the only business service this stub provides; every other
            ' ServiceTypes value throws, unlike the real CompanyService.
            If serviceType = ServiceTypes.FormPreferencesService Then Return New FormPreferencesService(Comp)
            Throw New NotSupportedException("Service " & serviceType.ToString & " non fourni par le serveur de remplacement")
        End Function
    End Class

    Public Class AdminInfo
        Public Property CompanyName As String
        Public Property LocalCurrency As String
        Public Property RestrictOrders As BoYesNoEnum
        Public Property CreditRestriction As BoYesNoEnum
        Public Property CommitmentRestriction As BoYesNoEnum
    End Class

#Region "Column preferences (table CPRF)"
    Public Class FormPreferencesService
        Private ReadOnly Comp As Company
        Friend Sub New(c As Company)
            Comp = c
        End Sub
        Public Function GetDataInterface(dataInterface As FormPreferencesServiceDataInterfaces) As Object
            ' The dataInterface argument is ignored and a ColumnsPreferencesParams is always
            ' returned; the real service returns the data interface that was asked for.
            Return New ColumnsPreferencesParams
        End Function
        Public Function GetColumnsPreferences(params As ColumnsPreferencesParams) As ColumnsPreferences
            Dim p As New ColumnsPreferences
            For Each r As DataRow In Comp.Run("SELECT * FROM CPRF WHERE ""FormID"" = ? AND ""UserSign"" = ? ORDER BY ""ItemID"", ""ColID""", params.FormID, params.User).Rows
                p.List.Add(New ColumnsPreference With {.FormID = r("FormID").ToString, .User = CInt(r("UserSign")), .ItemNumber = r("ItemID").ToString,
                    .Column = r("ColID").ToString, .Width = CInt(r("Width")), .VisibleInForm = If(r("VisInForm").ToString = "Y", BoYesNoEnum.tYES, BoYesNoEnum.tNO),
                    .EditableInForm = If(r("EditInForm").ToString = "Y", BoYesNoEnum.tYES, BoYesNoEnum.tNO)})
            Next
            Return p
        End Function
        Public Sub UpdateColumnsPreferences(params As ColumnsPreferencesParams, prefs As ColumnsPreferences)
            Comp.Run("DELETE FROM CPRF WHERE ""FormID"" = ? AND ""UserSign"" = ?", params.FormID, params.User)
            For Each c In prefs.List.Where(Function(x) x.Column <> "")
                Comp.Run("INSERT INTO CPRF VALUES (?, ?, ?, ?, ?, ?, ?)", c.FormID, c.User, c.ItemNumber, c.Column, c.Width,
                         If(c.VisibleInForm = BoYesNoEnum.tYES, "Y", "N"), If(c.EditableInForm = BoYesNoEnum.tYES, "Y", "N"))
            Next
        End Sub
    End Class

    Public Class ColumnsPreferencesParams
        Public Property FormID As String = ""
        Public Property User As Integer
    End Class

    Public Class ColumnsPreference
        Public Property FormID As String = ""
        Public Property User As Integer
        Public Property ItemNumber As String = ""
        Public Property Column As String = ""
        Public Property Width As Integer
        Public Property VisibleInForm As BoYesNoEnum = BoYesNoEnum.tYES
        Public Property EditableInForm As BoYesNoEnum = BoYesNoEnum.tYES
    End Class

    Public Class ColumnsPreferences
        Implements IEnumerable
        Friend ReadOnly List As New List(Of ColumnsPreference)
        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(index As Integer) As ColumnsPreference
            Get
                Return List(index)
            End Get
        End Property
        Public Function Add() As ColumnsPreference
            List.Add(New ColumnsPreference)
            Return List.Last
        End Function
        Public Sub ToXMLFile(fileName As String)
            ' This stub writes only FormID, ItemNumber, Column, Width and User as attributes;
            ' VisibleInForm and EditableInForm are left out, unlike the real ToXMLFile.
            Dim x As New Xml.Linq.XElement("ColumnsPreferences", List.Select(Function(c) New Xml.Linq.XElement("ColumnsPreference",
                New Xml.Linq.XAttribute("FormID", c.FormID), New Xml.Linq.XAttribute("ItemNumber", c.ItemNumber), New Xml.Linq.XAttribute("Column", c.Column),
                New Xml.Linq.XAttribute("Width", c.Width), New Xml.Linq.XAttribute("User", c.User))))
            x.Save(fileName)
        End Sub
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List.GetEnumerator
        End Function
    End Class
#End Region

    ''' <summary>SBObob (BoBridge): formatting from the company settings (OADM) and system permissions (USR3).</summary>
    Public Class SBObob
        Private ReadOnly Comp As Company
        Friend Sub New(c As Company)
            Comp = c
        End Sub

        Private Shared ReadOnly Permissions As String = "FRNV U"
        Private Shared ReadOnly DateFormats As String() = {"dd/MM/yy", "dd/MM/yyyy", "MM/dd/yy", "MM/dd/yyyy", "yyyy/MM/dd", "dd/MMMM/yyyy", "yy/MM/dd"}

        ''' <summary>1 read/write, 2 read only, 3 none (4 various, 6 not defined); a superuser has every right.</summary>
        Public Function GetSystemPermission(UserName As String, PermissionID As String) As Recordset
            Dim v = Comp.Value("SELECT CASE WHEN U.""SUPERUSER"" = 'Y' THEN 'F' ELSE COALESCE((SELECT P.""Permission"" FROM USR3 P WHERE P.""UserLink"" = U.""USERID"" AND P.""PermId"" = ?), 'N') END FROM OUSR U WHERE U.""USER_CODE"" = ?", PermissionID, UserName)
            If v Is Nothing Then Throw New DIError(-4008, "Utilisateur inconnu : " & UserName)
            Return One(Permissions.IndexOf(v.ToString) + 1)
        End Function

        Public Function ConvertEnumValueToValidValue(enumName As String, enumValue As Integer) As String
            If enumName = "BoPermission" AndAlso enumValue >= 1 AndAlso enumValue <= Permissions.Length Then Return Permissions(enumValue - 1).ToString.Trim
            Return enumValue.ToString
        End Function

        Private Function Oadm() As DataRow
            Return Comp.Run("SELECT * FROM OADM").Rows(0)
        End Function

        Private Function Pattern(r As DataRow) As String
            Return DateFormats(CInt(r("DateFormat"))).Replace("/", "'" & r("DateSep").ToString & "'")
        End Function

        Public Function Format_DateToString(inDate As Date) As Recordset
            Return One(inDate.ToString(Pattern(Oadm), CultureInfo.GetCultureInfo("fr-FR")))
        End Function

        ''' <summary>A date typed in the company format (or yyyyMMdd, as the database keeps it).</summary>
        Public Function Format_StringToDate(inDate As String) As Recordset
            Dim d As Date
            If Not Date.TryParseExact(inDate.Trim, {Pattern(Oadm), "yyyyMMdd", "yyyy-MM-dd", "dd/MM/yyyy", "dd/MM/yy"}, CultureInfo.GetCultureInfo("fr-FR"), DateTimeStyles.None, d) Then
                If inDate.Trim <> "" Then Throw New DIError(-5002, "Date invalide : " & inDate)
            End If
            Return One(d)
        End Function

        Public Function Format_MoneyToString(inMoney As Double, inPrecision As BoMoneyPrecisionTypes) As Recordset
            Dim r = Oadm(), decs = {"SumDec", "PriceDec", "RateDec", "QtyDec", "PercentDec", "MeasureDec", "SumDec"}(inPrecision)
            Dim nf = New NumberFormatInfo With {.NumberDecimalSeparator = r("DecSep").ToString, .NumberGroupSeparator = r("ThousSep").ToString}
            Return One(inMoney.ToString("N" & r(decs).ToString, nf))
        End Function

        Private Function One(v As Object) As Recordset
            Dim t As New DataTable
            t.Columns.Add("Value", v.GetType)
            t.Rows.Add(v)
            Return New Recordset(Comp, t)
        End Function
    End Class

    Public Class Recordset
        Private ReadOnly Comp As Company
        Private T As New DataTable, Pos As Integer
        Public ReadOnly Property Fields As Fields

        Friend Sub New(c As Company, Optional t As DataTable = Nothing)
            Comp = c
            If t IsNot Nothing Then Me.T = t
            Fields = New Fields(Function() Me.T.Columns.Cast(Of DataColumn).Select(Function(x) x.ColumnName).ToList,
                                Function(n) DIValue(Row(n), Me.T.Columns(n).DataType), Nothing, Function(n) Me.T.Columns(n).DataType, Nothing)
        End Sub

        ''' <summary>Runs any statement; a statement without rows leaves an empty recordset. SQL errors are thrown.</summary>
        Public Sub DoQuery(QueryStr As String)
            T = If(Comp.Run(QueryStr), New DataTable) : Pos = 0
        End Sub

        Private Function Row(col As String) As Object
            If Pos < 0 OrElse Pos >= T.Rows.Count Then Return DBNull.Value
            Return T.Rows(Pos)(col)
        End Function

        Public ReadOnly Property EoF As Boolean
            Get
                Return Pos >= T.Rows.Count
            End Get
        End Property
        Public ReadOnly Property BoF As Boolean
            Get
                Return Pos <= 0
            End Get
        End Property
        Public ReadOnly Property RecordCount As Integer
            Get
                Return T.Rows.Count
            End Get
        End Property
        Public Sub MoveFirst()
            Pos = 0
        End Sub
        Public Sub MoveNext()
            If Pos < T.Rows.Count Then Pos += 1
        End Sub
        Public Sub MovePrevious()
            If Pos > 0 Then Pos -= 1
        End Sub
        Public Sub MoveLast()
            Pos = Math.Max(T.Rows.Count - 1, 0)
        End Sub

        ''' <summary>A database value as the DI API hands it: Double for decimals, Integer for integers, "" / 0 /
        ''' 30/12/1899 for NULL.</summary>
        Friend Shared Function DIValue(v As Object, t As Type) As Object
            If v Is Nothing OrElse IsDBNull(v) Then
                If t Is GetType(String) Then Return ""
                If t Is GetType(Date) Then Return New Date(1899, 12, 30)
                Return If(t Is GetType(Decimal) OrElse t Is GetType(Double), CObj(0.0), CObj(0))
            End If
            If TypeOf v Is Decimal OrElse TypeOf v Is Single Then Return CDbl(v)
            If TypeOf v Is Short OrElse TypeOf v Is Long Then Return CInt(v)
            Return v
        End Function
    End Class

    ''' <summary>The fields of a recordset row or the user fields of a business object.</summary>
    Public Class Fields
        Implements IEnumerable
        Friend ReadOnly Names As Func(Of List(Of String)), Getter As Func(Of String, Object), Setter As Action(Of String, Object)
        Friend ReadOnly TypeOf_ As Func(Of String, Type), Values As Func(Of String, ValidValues)

        Friend Sub New(names As Func(Of List(Of String)), getter As Func(Of String, Object), setter As Action(Of String, Object), typ As Func(Of String, Type), values As Func(Of String, ValidValues))
            Me.Names = names : Me.Getter = getter : Me.Setter = setter : TypeOf_ = typ : Me.Values = values
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return Names().Count
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Object) As Field
            Get
                Dim l = Names()
                If TypeOf Index Is String Then
                    Dim n = l.FirstOrDefault(Function(x) String.Equals(x, CStr(Index), StringComparison.OrdinalIgnoreCase))
                    If n Is Nothing Then Throw New KeyNotFoundException("Champ inconnu : " & CStr(Index))
                    Return New Field(Me, n)
                End If
                Return New Field(Me, l(CInt(Index)))
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Names().Select(Function(n) New Field(Me, n)).GetEnumerator
        End Function
    End Class

    Public Class Field
        Private ReadOnly F As Fields
        Public ReadOnly Property Name As String
        Friend Sub New(f As Fields, name As String)
            Me.F = f : Me.Name = name
        End Sub
        ''' <summary>
        ''' Returns the field name in this stub, whatever the column or user field.
        ''' </summary>
        Public ReadOnly Property Description As String
            Get
                Return Name
            End Get
        End Property
        Public Property Value As Object
            Get
                Return F.Getter(Name)
            End Get
            Set(v As Object)
                If F.Setter Is Nothing Then Throw New InvalidOperationException("Champ en lecture seule : " & Name)
                F.Setter(Name, v)
            End Set
        End Property
        Public ReadOnly Property Type As BoFieldTypes
            Get
                Dim t = F.TypeOf_(Name)
                Return If(t Is GetType(Date), BoFieldTypes.db_Date, If(t Is GetType(Decimal) OrElse t Is GetType(Double), BoFieldTypes.db_Float,
                    If(t Is GetType(Integer) OrElse t Is GetType(Short) OrElse t Is GetType(Long), BoFieldTypes.db_Numeric, BoFieldTypes.db_Alpha)))
            End Get
        End Property
        Public ReadOnly Property ValidValues As ValidValues
            Get
                Return If(F.Values Is Nothing, New ValidValues, F.Values(Name))
            End Get
        End Property
    End Class

    Public Class ValidValue
        Public Property Value As String = ""
        Public Property Description As String = ""
    End Class

    Public Class ValidValues
        Implements IEnumerable
        Friend ReadOnly List As New List(Of ValidValue)
        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(index As Object) As ValidValue
            Get
                Return If(TypeOf index Is String, List.First(Function(v) v.Value = CStr(index)), List(CInt(index)))
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List.GetEnumerator
        End Function
    End Class
End Namespace
