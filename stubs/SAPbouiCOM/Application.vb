' Stand-in for the SAP Business One UI API (SAPbouiCOM): the running client (Application), its forms,
' menus, status bar, message boxes, event filters and the event objects it hands to the add-on.
' In-process and without rendering: what the client shows is printed by StandIn.Client.
Namespace SAPbouiCOM
    Public Class Application
        Public Event ItemEvent(FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Public Event MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Public Event AppEvent(EventType As BoAppEventTypes)
        Public Event RightClickEvent(ByRef eventInfo As ContextMenuInfo, ByRef BubbleEvent As Boolean)
        Public Event FormDataEvent(ByRef BusinessObjectInfo As BusinessObjectInfo, ByRef BubbleEvent As Boolean)

        Public ReadOnly Property Forms As SAPbouiCOM.Forms
        Public ReadOnly Property Menus As SAPbouiCOM.Menus
        Public ReadOnly Property StatusBar As SAPbouiCOM.StatusBar
        Public ReadOnly Property Company As New SAPbouiCOM.Company
        Friend Filters As EventFilters
        Friend ReadOnly Answers As New Queue(Of Integer)

        Friend Sub New()
            Forms = New SAPbouiCOM.Forms(Me)
            StatusBar = New SAPbouiCOM.StatusBar
            Menus = New SAPbouiCOM.Menus(Nothing)
            SystemForms.CreateMenus(Menus)
        End Sub

        Public Function MessageBox(Text As String, Optional DefaultBtn As Integer = 1, Optional Btn1Caption As String = "Ok", Optional Btn2Caption As String = "", Optional Btn3Caption As String = "") As Integer
            Dim btns = {Btn1Caption, Btn2Caption, Btn3Caption}.Where(Function(b) b <> "").ToArray()
            ' No box is shown and nobody is asked: the answer is the next entry queued in Answers,
            ' or DefaultBtn when the queue is empty, where the real client waits for the user to
            ' click a button.
            Dim r = If(Answers.Count > 0, Answers.Dequeue(), DefaultBtn)
            StandIn.Client.Show("[message] " & Text & " (" & String.Join("/", btns) & ") -> " & r)
            Return r
        End Function

        Public Sub SetStatusBarMessage(Text As String, Optional Seconds As BoMessageTime = BoMessageTime.bmt_Medium, Optional IsError As Boolean = True)
            StatusBar.SetText(Text, Seconds, If(IsError, BoStatusBarMessageType.smt_Error, BoStatusBarMessageType.smt_Warning))
        End Sub

        Public Sub LoadBatchActions(ByRef XmlStr As String)
            Loader.LoadBatch(Me, XmlStr)
        End Sub

        Public Function GetLastBatchResults() As String
            ' Returns a fixed result with an empty error list whatever LoadBatchActions did,
            ' whereas the real client reports the outcome of the last batch here.
            Return "<result><errors/></result>"
        End Function

        Public Function CreateObject(Type As BoCreatableObjectType) As Object
            Select Case Type
                Case BoCreatableObjectType.cot_FormCreationParams : Return New FormCreationParams
                Case BoCreatableObjectType.cot_Conditions : Return New Conditions
                Case BoCreatableObjectType.cot_MenuCreationParams : Return New MenuCreationParams
                Case BoCreatableObjectType.cot_ChooseFromListCreationParams : Return New ChooseFromListCreationParams
            End Select
            Throw New ArgumentException("CreateObject: type non géré " & Type.ToString)
        End Function

        Public Sub ActivateMenuItem(MenuUID As String)
            Dim m = FindMenu(MenuUID)
            If m Is Nothing Then Throw New Exception("Menu - Not found [" & MenuUID & "]")
            m.Activate()
        End Sub

        Friend Function FindMenu(uid As String) As MenuItem
            Dim f = Forms.ActiveForm
            Return If(Menus.Find(uid), If(f Is Nothing, Nothing, f.Menu.Find(uid)))
        End Function

        Public Function OpenForm(Type As BoFormObjectEnum, Optional ObjectType As String = "", Optional ObjectKey As String = "") As Form
            Dim key = ObjectKey
            Dim m = Text.RegularExpressions.Regex.Match(If(ObjectKey, ""), "<(\w+)>([^<]*)</\1>")
            If m.Success Then key = m.Groups(2).Value
            Return SystemForms.Open(Me, CInt(Type).ToString, key)
        End Function

        Public Sub SetFilter(Optional oFilters As EventFilters = Nothing)
            Filters = oFilters
        End Sub

        Public Function GetFilter() As EventFilters
            StandIn.Client.Working()
            Return Filters
        End Function

        Public Sub SendKeys(Keys As String)
            ' The keys are only printed, not sent; the real client passes them to its active
            ' window as keystrokes.
            StandIn.Client.Show("[keys] " & Keys)
        End Sub

        Friend Function Passes(type As BoEventTypes, formType As String) As Boolean
            If Filters Is Nothing Then Return True
            For Each f As EventFilter In Filters
                If f.EventType = type OrElse f.EventType = BoEventTypes.et_ALL_EVENTS Then
                    If f.Count = 0 OrElse formType Is Nothing OrElse f.Has(formType) Then Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>Raises one item event to the add-on (when the filters let it through) and returns BubbleEvent.</summary>
        Friend Function Raise(ev As SAPbouiCOM.ItemEvent) As Boolean
            Dim bubble = True
            If Passes(ev.EventType, ev.FormTypeEx) Then RaiseEvent ItemEvent(ev.FormUID, ev, bubble)
            Return bubble
        End Function

        Friend Function RaiseMenu(uid As String, before As Boolean) As Boolean
            Dim bubble = True, f = Forms.ActiveForm
            If Passes(BoEventTypes.et_MENU_CLICK, If(f Is Nothing, Nothing, f.TypeEx)) Then
                Dim ev As New SAPbouiCOM.MenuEvent With {.MenuUID = uid, .BeforeAction = before}
                RaiseEvent MenuEvent(ev, bubble)
            End If
            Return bubble
        End Function

        Friend Function RaiseRightClick(ev As ContextMenuInfo) As Boolean
            Dim bubble = True
            If Passes(BoEventTypes.et_RIGHT_CLICK, Forms.Item(ev.FormUID).TypeEx) Then RaiseEvent RightClickEvent(ev, bubble)
            Return bubble
        End Function

        Friend Function RaiseData(ev As BusinessObjectInfo) As Boolean
            Dim bubble = True
            If Passes(ev.EventType, ev.FormTypeEx) Then RaiseEvent FormDataEvent(ev, bubble)
            Return bubble
        End Function

        Friend Sub RaiseApp(t As BoAppEventTypes)
            RaiseEvent AppEvent(t)
        End Sub
    End Class

    ''' <summary>The client's company: the DI connection comes from the stand-in settings.</summary>
    Public Class Company
        Private di As SAPbobsCOM.Company
        Public Function GetDICompany() As Object
            If di Is Nothing OrElse Not di.Connected Then
                di = New SAPbobsCOM.Company
                di.Connect()
            End If
            Return di
        End Function
        Public ReadOnly Property Name As String
            Get
                Return GetDICompany().CompanyName
            End Get
        End Property
        Public ReadOnly Property DatabaseName As String
            Get
                Return GetDICompany().CompanyDB
            End Get
        End Property
        Public ReadOnly Property UserName As String
            Get
                Return StandIn.Settings.UserName
            End Get
        End Property
    End Class

    Public Class StatusBar
        Public Sub SetText(Text As String, Optional Seconds As BoMessageTime = BoMessageTime.bmt_Short, Optional Type As BoStatusBarMessageType = BoStatusBarMessageType.smt_Error)
            ' Seconds and Type are ignored and only the text is printed; the real status bar uses
            ' them for how long and in which style the message is shown.
            StandIn.Client.Show("[status] " & Text)
        End Sub
    End Class

    Public Class Forms
        Inherits ClientList(Of Form)
        Private ReadOnly app As Application
        Friend Sub New(a As Application)
            app = a
        End Sub
        Public Function Item(Index As Object) As Form
            Return ByUid(Index, Function(x) x.UniqueID, "Form - Invalid Form")
        End Function
        Private mainWindow As Form
        Public ReadOnly Property ActiveForm As Form
            Get
                ' With no form open, the client's main window (form type 169) is the active form.
                Dim a = L.Where(Function(f) f.Visible).OrderBy(Function(f) f.Z).LastOrDefault()
                If a IsNot Nothing Then Return a
                If mainWindow Is Nothing Then mainWindow = New Form(app, "169", "169")
                Return mainWindow
            End Get
        End Property
        Public Function GetFormByTypeAndCount(Type As Object, Count As Integer) As Form
            Dim f = L.FirstOrDefault(Function(x) x.TypeEx = CStr(Type) AndAlso x.TypeCount = Count)
            If f Is Nothing Then Throw New Exception("Form - Not found [" & CStr(Type) & "," & Count & "]")
            Return f
        End Function
        Public Function GetForm(Type As Object, Count As Integer) As Form
            Return GetFormByTypeAndCount(Type, Count)
        End Function
        Public Function AddEx(CreationPackage As FormCreationParams) As Form
            Dim p = CreationPackage
            If String.IsNullOrEmpty(p.XmlData) Then Return Add(p.UniqueID, p.FormType, p.ObjectType)
            Return Loader.LoadBatch(app, p.XmlData, p.UniqueID, p.FormType).LastOrDefault()
        End Function
        Public Function Add(FormUID As String, Optional FormType As String = "", Optional ObjectType As String = "") As Form
            Dim f As New Form(app, FormUID, If(FormType = "", FormUID, FormType))
            Register(f)
            Return f
        End Function
        Friend Sub Register(f As Form)
            If L.Any(Function(x) x.UniqueID = f.UniqueID) Then Throw New Exception("Form - Already exists [" & f.UniqueID & "]")
            f.TypeCount = 1 + L.Where(Function(x) x.TypeEx = f.TypeEx).Select(Function(x) x.TypeCount).DefaultIfEmpty(0).Max()
            L.Add(f)
        End Sub
    End Class

    Public Class FormCreationParams
        Public Property UniqueID As String = ""
        Public Property FormType As String = ""
        Public Property ObjectType As String = ""
        Public Property XmlData As String = ""
        Public Property BorderStyle As BoFormBorderStyle = BoFormBorderStyle.fbs_Sizable
        Public Property Modality As Integer
    End Class

    Public Class MenuCreationParams
        Public Property UniqueID As String = ""
        Public Property [String] As String = ""
        Public Property Type As BoMenuType = BoMenuType.mt_STRING
        Public Property Position As Integer = -1
        Public Property Enabled As Boolean = True
        Public Property Checked As Boolean
        Public Property Image As String = ""
    End Class

    Public Interface IMenuItem
        ReadOnly Property SubMenus As Menus
    End Interface

    Public Class MenuItem
        Implements IMenuItem
        Public Property UID As String
        Public Property [String] As String
        Public Property Type As BoMenuType
        Public Property Enabled As Boolean = True
        Public Property Checked As Boolean
        Public Property Image As String = ""
        Friend Father As Menus
        Friend ReadOnly Subs As New Menus(Me)
        Public ReadOnly Property SubMenus As Menus Implements IMenuItem.SubMenus
            Get
                SystemForms.RefreshSubMenus(Me)
                Return Subs
            End Get
        End Property
        ''' <summary>What the user's click does: MenuEvent before, the client's own action, MenuEvent after.</summary>
        Public Sub Activate()
            Dim app = StandIn.Client.App
            If Not Enabled Then Throw New Exception("Menu - Menu is disabled [" & UID & "]")
            If Not app.RaiseMenu(UID, True) Then Return
            SystemForms.MenuAction(app, Me)
            app.RaiseMenu(UID, False)
        End Sub
    End Class

    Public Class Menus
        Inherits ClientList(Of MenuItem)
        Friend ReadOnly Owner As MenuItem
        Friend Sub New(o As MenuItem)
            Owner = o
        End Sub
        Friend Function Find(uid As String) As MenuItem
            For Each m In L
                If m.UID = uid Then Return m
                Dim s = m.SubMenus.Find(uid)
                If s IsNot Nothing Then Return s
            Next
            Return Nothing
        End Function
        Public Function Item(Index As Object) As MenuItem
            If TypeOf Index Is String Then
                Dim m = Find(CStr(Index))
                If m Is Nothing Then Throw New Exception("Menu - Not found [" & CStr(Index) & "]")
                Return m
            End If
            Return L(CInt(Index))
        End Function
        Public Function Exists(UID As String) As Boolean
            Return Find(UID) IsNot Nothing
        End Function
        Public Function Add(UniqueID As String, [String] As String, Type As BoMenuType, Position As Integer) As MenuItem
            If Find(UniqueID) IsNot Nothing Then Throw New Exception("Menu - Already exists [" & UniqueID & "]")
            Dim m As New MenuItem With {.UID = UniqueID, .String = [String], .Type = Type, .Father = Me}
            If Position < 0 OrElse Position > L.Count Then L.Add(m) Else L.Insert(Position, m)
            Return m
        End Function
        Public Function AddEx(oCreationPackage As MenuCreationParams) As MenuItem
            Dim p = oCreationPackage
            Dim m = Add(p.UniqueID, p.String, p.Type, p.Position)
            m.Enabled = p.Enabled : m.Checked = p.Checked : m.Image = p.Image
            Return m
        End Function
        Public Sub RemoveEx(UID As String)
            Dim m = Find(UID)
            If m Is Nothing Then Throw New Exception("Menu - Not found [" & UID & "]")
            m.Father.L.Remove(m)
        End Sub
        Public Sub Remove(oMenuItem As MenuItem)
            RemoveEx(oMenuItem.UID)
        End Sub
    End Class

    Public Class EventFilters
        Inherits ClientList(Of EventFilter)
        Public Function Add(EventType As BoEventTypes) As EventFilter
            Dim f = L.FirstOrDefault(Function(x) x.EventType = EventType)
            If f Is Nothing Then f = New EventFilter With {.EventType = EventType} : L.Add(f)
            Return f
        End Function
        Public Function Item(Index As Integer) As EventFilter
            Return L(Index)
        End Function
        Public Sub Reset()
            L.Clear()
        End Sub
    End Class

    Public Class EventFiltersClass
        Inherits EventFilters
    End Class

    Public Class EventFilter
        Private ReadOnly types As New List(Of String)
        Public Property EventType As BoEventTypes
        Public Sub AddEx(FormType As String)
            If Not types.Contains(FormType) Then types.Add(FormType)
        End Sub
        Public Sub Add(FormType As Integer)
            AddEx(FormType.ToString)
        End Sub
        Public Sub RemoveEx(FormType As String)
            types.Remove(FormType)
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return types.Count
            End Get
        End Property
        Friend Function Has(formType As String) As Boolean
            Return types.Contains(formType)
        End Function
    End Class

    ''' <summary>Item event (also the base of ChooseFromListEvent).</summary>
    Public Class ItemEvent
        Public Property FormUID As String = ""
        Public Property FormTypeEx As String = ""
        Public Property FormTypeCount As Integer
        Public Property FormMode As Integer
        Public Property ItemUID As String = ""
        Public Property ColUID As String = ""
        Public Property Row As Integer = -1
        Public Property EventType As BoEventTypes
        Public Property BeforeAction As Boolean
        Public Property ActionSuccess As Boolean = True
        Public Property InnerEvent As Boolean
        Public Property ItemChanged As Boolean
        Public Property CharPressed As Integer
        Public Property Modifiers As BoModifiersEnum
        Public Property PopUpIndicator As Integer
        Public Property ChooseFromListUID As String = ""
        Public Property SelectedObjects As DataTable
        Public ReadOnly Property FormType As Integer
            Get
                Return SystemForms.TypeNumber(FormTypeEx)
            End Get
        End Property
        Public ReadOnly Property Before_Action As Boolean
            Get
                Return BeforeAction
            End Get
        End Property
        Public ReadOnly Property Action_Success As Boolean
            Get
                Return ActionSuccess
            End Get
        End Property
    End Class

    Public Class ChooseFromListEvent
        Inherits ItemEvent
    End Class

    Public Class MenuEvent
        Public Property MenuUID As String
        Public Property BeforeAction As Boolean
        Public Property InnerEvent As Boolean
    End Class

    Public Class ContextMenuInfo
        Public Property FormUID As String = ""
        Public Property ItemUID As String = ""
        Public Property ColUID As String = ""
        Public Property Row As Integer = -1
        Public Property EventType As BoEventTypes = BoEventTypes.et_RIGHT_CLICK
        Public Property BeforeAction As Boolean
        Public Property ActionSuccess As Boolean = True
        Public Property Modifiers As BoModifiersEnum
    End Class

    Public Class BusinessObjectInfo
        Public Property FormUID As String = ""
        Public Property FormTypeEx As String = ""
        Public Property EventType As BoEventTypes
        Public Property BeforeAction As Boolean
        Public Property ActionSuccess As Boolean = True
        Public Property ObjectKey As String = ""
        Public Property Type As String = ""
    End Class
End Namespace
