' Stand-in for the SAP Business One UI API (SAPbouiCOM): the item specifics (EditText, ComboBox, CheckBox,
' OptionBtn, Button, ButtonCombo, StaticText, Folder, LinkedButton, PictureBox, Rectangle) and valid values.
' A bound specific reads and writes its user or DB data source; a matrix cell its column's source at its row.
Namespace SAPbouiCOM
    Public MustInherit Class SpecificBase
        Friend It As Item
        Friend Col As Column
        Friend RowNo As Integer = -1
        Friend Own As String = ""
        Private ReadOnly _bind As New DataBind
        Public ReadOnly Property DataBind As DataBind
            Get
                Return If(Col IsNot Nothing, Col.DataBind, _bind)
            End Get
        End Property
        Public ReadOnly Property Item As Item
            Get
                Return It
            End Get
        End Property
        Friend ReadOnly Property Form As Form
            Get
                Return If(It IsNot Nothing, It.Form, Col.Matrix.Item.Form)
            End Get
        End Property
        ''' <summary>The value in the client's neutral form, from the bound data source or the item itself.</summary>
        Friend Property Raw As String
            Get
                Dim b = DataBind
                If b.DataBound AndAlso b.TableName = "" Then Return Form.DataSources.UserDataSources.Item(b.Alias).Value
                If b.DataBound Then
                    Dim d = Form.DataSources.DBDataSources.Item(b.TableName)
                    Return d.GetValue(b.Alias, If(Col Is Nothing, d.Offset, RowNo - 1))
                End If
                If Col IsNot Nothing Then Return Col.CellValue(RowNo)
                Return Own
            End Get
            Set(value As String)
                Dim b = DataBind
                If b.DataBound AndAlso b.TableName = "" Then
                    Form.DataSources.UserDataSources.Item(b.Alias).Value = value
                ElseIf b.DataBound Then
                    Dim d = Form.DataSources.DBDataSources.Item(b.TableName)
                    d.SetValue(b.Alias, If(Col Is Nothing, d.Offset, RowNo - 1), value)
                ElseIf Col IsNot Nothing Then
                    Col.CellValue(RowNo) = value
                Else
                    Own = If(value, "")
                End If
            End Set
        End Property
        Friend Function Kind() As Char
            Dim b = DataBind
            If Not b.DataBound Then Return "T"c
            If b.TableName = "" Then Return Ui.KindOf(Form.DataSources.UserDataSources.Item(b.Alias).DataType)
            Return Form.DataSources.DBDataSources.Item(b.TableName).Kind(b.Alias)
        End Function
    End Class

    Public Interface IEditText
        Property Value As Object
    End Interface

    Public Class EditText
        Inherits SpecificBase
        Implements IEditText
        Public Property Value As Object Implements IEditText.Value
            Get
                Return Raw
            End Get
            Set(value As Object)
                Raw = Ui.Parse(Ui.Str(value), Kind())
            End Set
        End Property
        ''' <summary>The text as the user sees it (dates dd/MM/yyyy).</summary>
        Public Property [String] As Object
            Get
                ' Ui.Display receives only the raw value and its kind, so SuppressZeros and
                ' IsPassword do not change the text here, whereas the client shows a zero as blank
                ' when zeros are suppressed.
                Return Ui.Display(Raw, Kind())
            End Get
            Set(value As Object)
                Raw = Ui.Parse(Ui.Str(value), Kind())
            End Set
        End Property
        Public Property ChooseFromListUID As String = ""
        Public Property ChooseFromListAlias As String = ""
        Public Property IsPassword As Boolean
        Public Property SuppressZeros As Boolean
        Public Property TabOrder As Integer
        Public Property Active As Boolean
            Get
                Return Form.ActiveItem = It?.UniqueID
            End Get
            Set(value As Boolean)
                If value AndAlso It IsNot Nothing Then Form.ActiveItem = It.UniqueID
            End Set
        End Property
    End Class

    Public Class StaticText
        Inherits SpecificBase
        Public Property Caption As String
            Get
                Return Own
            End Get
            Set(value As String)
                Own = If(value, "")
            End Set
        End Property
    End Class

    Public Class Button
        Inherits StaticText
        Public Property Image As String = ""
        ''' <summary>
        ''' Type is a plain Integer here, while the UI API types it with the BoButtonTypes
        ''' enumeration (bt_Caption, bt_Image).
        ''' </summary>
        Public Property Type As Integer
    End Class

    Public Class Rectangle
        Inherits SpecificBase
    End Class

    Public Class PictureBox
        Inherits SpecificBase
        Public Property Picture As String = ""
    End Class

    Public Class LinkedButton
        Inherits SpecificBase
        Public Property LinkedObject As BoLinkedObject = BoLinkedObject.lf_None
        Public Property LinkedObjectType As String
            Get
                Return CInt(LinkedObject).ToString
            End Get
            Set(value As String)
                LinkedObject = CInt(value)
            End Set
        End Property
    End Class

    Public Class CheckBox
        Inherits SpecificBase
        Public Property Caption As String = ""
        Public Property ValOn As String = "Y"
        Public Property ValOff As String = "N"
        Public Property Checked As Boolean
            Get
                Return Raw = ValOn
            End Get
            Set(value As Boolean)
                Raw = If(value, ValOn, ValOff)
            End Set
        End Property
    End Class

    ''' <summary>An option button; its group shares one bound value, the selected button's ValOn.</summary>
    Public Class OptionBtn
        Inherits SpecificBase
        Friend Group As String
        Public Property Caption As String = ""
        Public Property ValOn As String = "1"
        Public Property ValOff As String = "0"
        Public ReadOnly Property Selected As Boolean
            Get
                Return DataBind.DataBound AndAlso Raw = ValOn OrElse Not DataBind.DataBound AndAlso Own = ValOn
            End Get
        End Property
        Public Sub GroupWith(ItemUID As String)
            Group = ItemUID
        End Sub
        Public Sub [Select]()
            Ui.Press(It, "", -1)
        End Sub
        Friend Sub Choose()
            Raw = ValOn
            If Not DataBind.DataBound Then
                For Each o In Ui.GroupOf(Me)
                    If o IsNot Me Then o.Own = o.ValOff
                Next
            End If
        End Sub
    End Class

    Public Class Folder
        Inherits OptionBtn
        Friend Pane As Integer
        Friend AutoPane As Boolean
    End Class

    Public Interface IComboBox
        ReadOnly Property Selected As ValidValue
    End Interface

    Public Class ComboBox
        Inherits SpecificBase
        Implements IComboBox
        Friend VV As New ValidValues
        Public ReadOnly Property ValidValues As ValidValues
            Get
                Return VV
            End Get
        End Property
        Public Property ExpandType As BoExpandType = BoExpandType.et_ValueDescription
        Public ReadOnly Property Value As String
            Get
                Return Raw
            End Get
        End Property
        Public ReadOnly Property Selected As ValidValue Implements IComboBox.Selected
            Get
                Dim v = Raw
                Return ValidValues.L.FirstOrDefault(Function(x) x.Value = v)
            End Get
        End Property
        Public Sub [Select](Index As Object, Optional SearchKey As BoSearchKey = BoSearchKey.psk_ByValue)
            Dim v = ValidValues.Find(Index, SearchKey).Value
            ' A new value in a combo bound to the record puts the form into update mode, as the client does.
            If v <> Raw AndAlso It IsNot Nothing AndAlso DataBind.TableName <> "" Then Raw = v : Ui.Touch(It) Else Raw = v
        End Sub
        Public Sub SelectExclusive(Index As Object, Optional SearchKey As BoSearchKey = BoSearchKey.psk_ByValue)
            [Select](Index, SearchKey)
        End Sub
    End Class

    Public Class ButtonCombo
        Inherits ComboBox
        Public Property Caption As String = ""
    End Class

    Public Class ValidValue
        ''' <summary>
        ''' Value and Description can be set here, while in the UI API a ValidValue's value and
        ''' description are read-only.
        ''' </summary>
        Public Property Value As String
        Public Property Description As String
    End Class

    Public Class ValidValues
        Inherits ClientList(Of ValidValue)
        Public Sub Add(Value As String, Description As String)
            If L.Any(Function(x) x.Value = Value) Then Throw New Exception("Valid value - Value already exists [" & Value & "]")
            L.Add(New ValidValue With {.Value = If(Value, ""), .Description = If(Description, "")})
        End Sub
        Friend Function Find(Index As Object, key As BoSearchKey) As ValidValue
            Dim v As ValidValue
            Select Case key
                Case BoSearchKey.psk_Index : v = If(CInt(Index) >= 0 AndAlso CInt(Index) < L.Count, L(CInt(Index)), Nothing)
                Case BoSearchKey.psk_ByDescription : v = L.FirstOrDefault(Function(x) x.Description = CStr(Index))
                Case Else : v = L.FirstOrDefault(Function(x) x.Value = CStr(Index))
            End Select
            If v Is Nothing Then Throw New Exception("Valid value - Value not found [" & CStr(Index) & "]")
            Return v
        End Function
        Public Sub Remove(Index As Object, Optional SearchKey As BoSearchKey = BoSearchKey.psk_Index)
            L.Remove(Find(Index, SearchKey))
        End Sub
        Public Function Item(Index As Object) As ValidValue
            Return If(TypeOf Index Is String, Find(Index, BoSearchKey.psk_ByValue), L(CInt(Index)))
        End Function
        ''' <summary>Fills the list with the document series of an object type (NNM1).</summary>
        Public Sub LoadSeries(ObjectType As String, Mode As BoSeriesMode)
            For Each r As System.Data.DataRow In StandIn.Db.Query("SELECT ""Series"", ""SeriesName"" FROM ""NNM1"" WHERE ""ObjectCode"" = ? ORDER BY ""Series""", ObjectType).Rows
                If Not L.Any(Function(x) x.Value = r(0).ToString) Then Add(r(0).ToString, r(1).ToString)
            Next
        End Sub
    End Class
End Namespace
