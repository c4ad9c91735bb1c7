' Stand-in for ADODB (Microsoft ActiveX Data Objects) as the add-on uses it on the company database: Connection,
' Command with "?" parameters, Recordset, Fields. Statements run on PostgreSQL through StandIn.Db (dialect layer).
Namespace ADODB
    Public Enum ExecuteOptionEnum
        adOptionUnspecified = -1 : adAsyncExecute = 16 : adAsyncFetch = 32 : adExecuteNoRecords = 128
    End Enum
    Public Enum ObjectStateEnum
        adStateClosed = 0 : adStateOpen = 1
    End Enum
    Public Enum CommandTypeEnum
        adCmdUnspecified = -1 : adCmdText = 1 : adCmdTable = 2 : adCmdStoredProc = 4
    End Enum
    Public Enum ParameterDirectionEnum
        adParamUnknown = 0 : adParamInput = 1 : adParamOutput = 2 : adParamInputOutput = 3 : adParamReturnValue = 4
    End Enum
    Public Enum DataTypeEnum
        adEmpty = 0 : adSmallInt = 2 : adInteger = 3 : adDouble = 5 : adCurrency = 6 : adDate = 7 : adBoolean = 11 : adVariant = 12
        adBigInt = 20 : adNumeric = 131 : adDBDate = 133 : adDBTimeStamp = 135 : adChar = 129 : adVarChar = 200 : adLongVarChar = 201
        adVarWChar = 202 : adLongVarWChar = 203 : adWChar = 130
    End Enum

    Public Class Connection
        Public Property ConnectionString As String = ""
        Public Property CommandTimeout As Integer = 30
        Public Property ConnectionTimeout As Integer = 15
        Public Property State As Integer = ObjectStateEnum.adStateClosed

        ''' <summary>Any string is accepted: the stand-in always reaches StandIn.Settings.ConnectionString.</summary>
        Public Sub Open(Optional ConnectionString As String = "", Optional UserID As String = "", Optional Password As String = "", Optional Options As Integer = -1)
            If ConnectionString <> "" Then Me.ConnectionString = ConnectionString
            StandIn.Db.Open().Dispose()
            State = ObjectStateEnum.adStateOpen
        End Sub

        Public Function Execute(CommandText As String, Optional ByRef RecordsAffected As Object = Nothing, Optional Options As Integer = -1) As Recordset
            Return Run(CommandText, Nothing, RecordsAffected)
        End Function

        Friend Function Run(sql As String, args() As Object, ByRef affected As Object) As Recordset
            If State <> ObjectStateEnum.adStateOpen Then Throw New InvalidOperationException("L'opération n'est pas autorisée si l'objet est fermé.")
            Dim n As Integer
            Using cn = StandIn.Db.Open()
                Dim t = StandIn.Db.Run(cn, sql, args, n)
                affected = n
                Return New Recordset(t)
            End Using
        End Function

        Public Sub Close()
            State = ObjectStateEnum.adStateClosed
        End Sub
    End Class

    Public Class Command
        Public Property ActiveConnection As Connection
        Public Property CommandText As String = ""
        ''' <summary>
        ''' CommandType, CommandTimeout and Prepared are never read, so every command runs as SQL
        ''' text. In ADO, adCmdStoredProc would call the procedure by name.
        ''' </summary>
        Public Property CommandType As CommandTypeEnum = CommandTypeEnum.adCmdText
        Public Property CommandTimeout As Integer = 30
        Public Property Prepared As Boolean
        Public ReadOnly Property Parameters As New Parameters

        Public Function CreateParameter(Optional Name As String = "", Optional Type As DataTypeEnum = DataTypeEnum.adEmpty, Optional Direction As ParameterDirectionEnum = ParameterDirectionEnum.adParamInput,
                                        Optional Size As Integer = 0, Optional Value As Object = Nothing) As Parameter
            Return New Parameter With {.Name = Name, .Type = Type, .Direction = Direction, .Size = Size, .Value = Value}
        End Function

        ''' <summary>Runs CommandText; values bind in order to its "?" marks (Parameters, when given, win over the collection).</summary>
        Public Function Execute(Optional ByRef RecordsAffected As Object = Nothing, Optional ByRef Parameters As Object = Nothing, Optional Options As Integer = -1) As Recordset
            Dim args As Object() = If(TypeOf Parameters Is Object(), DirectCast(Parameters, Object()),
                If(Parameters IsNot Nothing, New Object() {Parameters}, Me.Parameters.Items.Select(Function(p) p.Value).ToArray))
            If ActiveConnection Is Nothing Then Throw New InvalidOperationException("La commande n'a pas de connexion active.")
            Return ActiveConnection.Run(CommandText, args, RecordsAffected)
        End Function
    End Class

    Public Class Parameter
        ''' <summary>
        ''' Only Value reaches the statement. Output and return-value parameters get nothing back,
        ''' unlike ADO, which fills them after execution.
        ''' </summary>
        Public Property Name As String
        Public Property Type As DataTypeEnum
        Public Property Direction As ParameterDirectionEnum
        Public Property Size As Integer
        Public Property Value As Object
    End Class

    Public Class Parameters
        Implements IEnumerable
        Friend ReadOnly Items As New List(Of Parameter)
        Public Sub Append(p As Parameter)
            Items.Add(p)
        End Sub
        Public Sub Delete(Index As Object)
            Items.Remove(Item(Index))
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(Index As Object) As Parameter
            Get
                If TypeOf Index Is String Then Return Items.First(Function(p) String.Equals(p.Name, Index, StringComparison.OrdinalIgnoreCase))
                Return Items(CInt(Index))
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Items.GetEnumerator
        End Function
    End Class

    ''' <summary>A static, client-side recordset over the rows a statement returned (none for other statements).</summary>
    Public Class Recordset
        Friend ReadOnly Table As DataTable
        Private Pos As Integer
        Public ReadOnly Property Fields As Fields

        Public Sub New()
            Me.New(Nothing)
        End Sub
        Friend Sub New(t As DataTable)
            Table = If(t, New DataTable)
            Fields = New Fields(Me)
            State = If(t Is Nothing, ObjectStateEnum.adStateClosed, ObjectStateEnum.adStateOpen)
        End Sub

        Public Property State As Integer
        Public ReadOnly Property EOF As Boolean
            Get
                Return Pos >= Table.Rows.Count
            End Get
        End Property
        Public ReadOnly Property BOF As Boolean
            Get
                Return Pos < 0 OrElse Table.Rows.Count = 0
            End Get
        End Property
        Public ReadOnly Property RecordCount As Integer
            Get
                ' Gives the real row count, unlike ADO, where a default forward-only recordset
                ' reports -1.
                Return Table.Rows.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(Index As Object) As Field
            Get
                Return Fields(Index)
            End Get
        End Property
        Friend ReadOnly Property Row As DataRow
            Get
                If Pos < 0 OrElse Pos >= Table.Rows.Count Then Throw New InvalidOperationException("BOF ou EOF est égal à True, ou l'enregistrement actuel a été supprimé.")
                Return Table.Rows(Pos)
            End Get
        End Property
        Public Sub MoveNext()
            ' Moving past EOF here, or before BOF in MovePrevious, is silently ignored. ADO raises
            ' an error in both cases.
            If Pos < Table.Rows.Count Then Pos += 1
        End Sub
        Public Sub MovePrevious()
            If Pos >= 0 Then Pos -= 1
        End Sub
        Public Sub MoveFirst()
            Pos = 0
        End Sub
        Public Sub MoveLast()
            Pos = Table.Rows.Count - 1
        End Sub
        Public Sub Close()
            ' Only the state changes, so rows, EOF and Fields stay readable. In ADO, using a
            ' closed recordset raises an error.
            State = ObjectStateEnum.adStateClosed
        End Sub
    End Class

    Public Class Fields
        Implements IEnumerable
        Private ReadOnly Rs As Recordset
        Friend Sub New(rs As Recordset)
            Me.Rs = rs
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return Rs.Table.Columns.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(Index As Object) As Field
            Get
                Dim c = If(TypeOf Index Is String, Rs.Table.Columns(CStr(Index)), Rs.Table.Columns(CInt(Index)))
                If c Is Nothing Then Throw New IndexOutOfRangeException("L'élément est introuvable dans la collection : " & Index.ToString)
                Return New Field(Rs, c)
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Enumerable.Range(0, Count).Select(Function(i) Item(i)).GetEnumerator
        End Function
    End Class

    Public Class Field
        Private ReadOnly Rs As Recordset, Col As DataColumn
        Friend Sub New(rs As Recordset, c As DataColumn)
            Me.Rs = rs : Col = c
        End Sub
        Public ReadOnly Property Name As String
            Get
                Return Col.ColumnName
            End Get
        End Property
        ''' <summary>The current row's value (DBNull for NULL, as ADO gives it).</summary>
        Public ReadOnly Property Value As Object
            Get
                Return Rs.Row(Col)
            End Get
        End Property
    End Class
End Namespace
