' Stand-in for the SAP Business One UI API (SAPbouiCOM): LoadBatchActions, i.e. forms from their .srf XML
' (/Application/forms/action/form: datasources, items with specific/databind/ValidValues, CFLs, Settings)
' and menus from menu XML (/Application/Menus/action/Menu, nested Menus allowed).
Imports System.Xml
Namespace SAPbouiCOM
    Friend Module Loader
        ''' <summary>An attribute read case-insensitively (the .srf files are not consistent), or the default.</summary>
        Private Function A(n As XmlNode, name As String, Optional dflt As String = "") As String
            If n Is Nothing OrElse n.Attributes Is Nothing Then Return dflt
            For Each at As XmlAttribute In n.Attributes
                If String.Equals(at.Name, name, StringComparison.OrdinalIgnoreCase) Then Return at.Value
            Next
            Return dflt
        End Function
        Private Function I(n As XmlNode, name As String, dflt As Integer) As Integer
            Dim v As Integer
            Return If(Integer.TryParse(A(n, name), v), v, dflt)
        End Function
        Private Function B(n As XmlNode, name As String, dflt As Boolean) As Boolean
            Dim v = A(n, name)
            Return If(v = "", dflt, v = "1" OrElse v.ToLower = "true" OrElse v = "Y")
        End Function
        Private Function Kids(n As XmlNode, path As String) As IEnumerable(Of XmlNode)
            Return If(n Is Nothing, New List(Of XmlNode), n.SelectNodes(path).Cast(Of XmlNode)())
        End Function

        Friend Function LoadBatch(app As Application, xml As String, Optional uid As String = "", Optional type As String = "") As List(Of Form)
            Dim doc As New XmlDocument
            doc.LoadXml(xml)
            Dim res As New List(Of Form)
            For Each act In Kids(doc, "/Application/forms/action")
                For Each fn In Kids(act, "form")
                    Dim fuid = If(uid <> "", uid, A(fn, "uid"))
                    If A(act, "type").ToLower = "add" Then
                        res.Add(AddForm(app, fn, fuid, If(type <> "", type, A(fn, "FormType", A(fn, "appformnumber", fuid)))))
                    Else
                        Dim f = app.Forms.Item(fuid)
                        Apply(f, fn)
                        res.Add(f)
                    End If
                Next
            Next
            For Each act In Kids(doc, "/Application/Menus/action")
                MenuAction(app, act, app.Menus)
            Next
            Return res
        End Function

        Private Sub MenuAction(app As Application, act As XmlNode, under As Menus)
            Dim t = A(act, "type").ToLower
            For Each mn In Kids(act, "Menu")
                Dim id = A(mn, "UniqueID", A(mn, "uid"))
                If t = "remove" Then
                    If app.Menus.Exists(id) Then app.Menus.RemoveEx(id)
                    Continue For
                End If
                Dim father = A(mn, "FatherUID")
                Dim target = If(father <> "", app.Menus.Item(father).Subs, under)
                Dim m = If(app.Menus.Find(id), target.Add(id, A(mn, "String"), CType(I(mn, "Type", BoMenuType.mt_STRING), BoMenuType), I(mn, "Position", -1)))
                m.String = A(mn, "String", m.String)
                m.Enabled = B(mn, "Enabled", True) : m.Checked = B(mn, "Checked", False) : m.Image = A(mn, "Image")
                For Each sub_ In Kids(mn, "Menus/action")
                    MenuAction(app, sub_, m.Subs)
                Next
            Next
        End Sub

        Friend Function AddForm(app As Application, fn As XmlNode, uid As String, type As String) As Form
            Dim f As New Form(app, uid, type)
            Apply(f, fn)
            app.Forms.Register(f)
            If B(fn, "visible", True) Then Show(f)
            Return f
        End Function

        Friend Sub Show(f As Form)
            f.Visible = True
        End Sub

        Friend Sub Apply(f As Form, fn As XmlNode)
            f.Title = A(fn, "title", f.Title)
            f.Left = I(fn, "left", f.Left) : f.Top = I(fn, "top", f.Top)
            f.Width = I(fn, "width", f.Width) : f.Height = I(fn, "height", f.Height)
            f.ClientWidth = I(fn, "client_width", f.ClientWidth) : f.ClientHeight = I(fn, "client_height", f.ClientHeight)
            f.PaneLevel = I(fn, "pane", f.PaneLevel)
            f.AutoManaged = B(fn, "AutoManaged", f.AutoManaged)
            f.SupportedModes = I(fn, "SupportedModes", f.SupportedModes)
            f.DefButton = A(fn, "default_button", f.DefButton)
            If A(fn, "mode") <> "" Then f.Mode = CType(I(fn, "mode", BoFormMode.fm_OK_MODE), BoFormMode)
            Dim ds = f.DataSources
            For Each d In Kids(fn, "datasources/DataTables/DataTable")
                Dim t = ds.DataTables.Add(A(d, "Uid", A(d, "UniqueID")))
                For Each c In Kids(d, "Columns/Column")
                    t.Columns.Add(A(c, "Uid", A(c, "UniqueID")), CType(I(c, "Type", BoFieldsType.ft_AlphaNumeric), BoFieldsType), I(c, "MaxLength", 0))
                Next
                Dim q = d.SelectSingleNode("Query")
                If q IsNot Nothing AndAlso q.InnerText.Trim <> "" Then t.ExecuteQuery(q.InnerText)
            Next
            For Each d In Kids(fn, "datasources/dbdatasources/action/datasource")
                ds.DBDataSources.Add(A(d, "tablename"))
            Next
            For Each d In Kids(fn, "datasources/userdatasources/action/datasource")
                If ds.UserDataSources.Find(A(d, "uid")) Is Nothing Then ds.UserDataSources.Add(A(d, "uid"), CType(I(d, "type", BoDataType.dt_SHORT_TEXT), BoDataType), I(d, "size", 10))
            Next
            For Each act In Kids(fn, "Menus/action")
                For Each m In Kids(act, "Menu")
                    f.EnableMenu(A(m, "uid"), A(act, "type").ToLower = "enable")
                Next
            Next
            For Each c In Kids(fn, "ChooseFromListCollection/action/ChooseFromList")
                If A(c, "UniqueID") = "-1" Then Continue For
                Dim cfl = f.ChooseFromLists.Add(New ChooseFromListCreationParams With {.UniqueID = A(c, "UniqueID"), .ObjectType = A(c, "ObjectType"), .MultiSelection = B(c, "MultiSelection", False)})
                Dim cons = cfl.GetConditions()
                For Each cn In Kids(c, "conditions/condition")
                    Dim x = cons.Add()
                    x.Alias = A(cn, "alias") : x.CondVal = A(cn, "cond_value") : x.Operation = CType(I(cn, "operation", BoConditionOperation.co_EQUAL), BoConditionOperation)
                    x.Relationship = CType(I(cn, "relationship", BoConditionRelationship.cr_NONE), BoConditionRelationship)
                Next
            Next
            For Each act In Kids(fn, "items/action")
                Select Case A(act, "type").ToLower
                    Case "add"
                        For Each n In Kids(act, "item")
                            Dim it = f.Items.Add(A(n, "uid"), CType(I(n, "type", BoFormItemTypes.it_STATIC), BoFormItemTypes))
                            ApplyItem(it, n)
                        Next
                    Case "update"
                        For Each n In Kids(act, "item")
                            ApplyItem(f.Items.Item(A(n, "uid")), n)
                        Next
                    Case "group"
                        Dim g = Kids(act, "item").ToList()
                        For k = 1 To g.Count - 1
                            Dim o = TryCast(f.Items.Item(A(g(k), "uid")).Specific, OptionBtn)
                            If o IsNot Nothing Then o.GroupWith(A(g(k - 1), "uid"))
                        Next
                End Select
            Next
            Dim st = fn.SelectSingleNode("Settings")
            If st IsNot Nothing Then f.Settings.Enabled = B(st, "Enabled", True) : f.Settings.MatrixUID = A(st, "MatrixUID")
            Dim db = fn.SelectSingleNode("DataBrowser")
            If db IsNot Nothing Then f.DataBrowser.BrowseBy = A(db, "BrowseBy")
        End Sub

        Private Sub ApplyItem(it As Item, n As XmlNode)
            it.Left = I(n, "left", it.Left) : it.Top = I(n, "top", it.Top)
            it.Width = I(n, "width", it.Width) : it.Height = I(n, "height", it.Height)
            it.Visible = B(n, "visible", it.Visible) : it.Enabled = B(n, "enabled", it.Enabled)
            it.FromPane = I(n, "from_pane", it.FromPane) : it.ToPane = I(n, "to_pane", it.ToPane)
            it.DisplayDesc = B(n, "disp_desc", it.DisplayDesc) : it.RightJustified = B(n, "right_just", it.RightJustified)
            it.Description = A(n, "description", it.Description) : it.LinkTo = A(n, "linkto", it.LinkTo)
            it.ForeColor = I(n, "forecolor", it.ForeColor) : it.BackColor = I(n, "backcolor", it.BackColor)
            it.TextStyle = I(n, "text_style", it.TextStyle) : it.FontSize = I(n, "font_size", it.FontSize)
            it.AffectsFormMode = B(n, "AffectsFormMode", it.AffectsFormMode)
            Dim sp = n.SelectSingleNode("specific")
            If sp Is Nothing Then Return
            Dim s = CType(it.Specific, SpecificBase)
            Bind(s.DataBind, sp.SelectSingleNode("databind"))
            If TypeOf s Is StaticText Then CType(s, StaticText).Caption = A(sp, "caption", CType(s, StaticText).Caption)
            If TypeOf s Is EditText Then
                Dim e = CType(s, EditText)
                e.ChooseFromListUID = A(sp, "ChooseFromListUID", e.ChooseFromListUID)
                e.ChooseFromListAlias = A(sp, "ChooseFromListAlias", e.ChooseFromListAlias)
                e.IsPassword = B(sp, "IsPassword", False)
            End If
            If TypeOf s Is ComboBox Then ValidValues(CType(s, ComboBox).ValidValues, sp)
            If TypeOf s Is CheckBox Then
                Dim c = CType(s, CheckBox)
                c.Caption = A(sp, "caption", c.Caption) : c.ValOn = A(sp, "val_on", c.ValOn) : c.ValOff = A(sp, "val_off", c.ValOff)
            End If
            If TypeOf s Is OptionBtn Then
                Dim o = CType(s, OptionBtn)
                o.Caption = A(sp, "caption", o.Caption)
                o.ValOn = A(sp, "val_on", A(sp, "pane", If(TypeOf s Is Folder, it.UniqueID, o.ValOn)))
                o.ValOff = A(sp, "val_off", o.ValOff)
                If TypeOf s Is Folder Then CType(s, Folder).Pane = I(sp, "pane", 0) : CType(s, Folder).AutoPane = B(sp, "AutoPaneSelection", False)
            End If
            If TypeOf s Is LinkedButton Then CType(s, LinkedButton).LinkedObjectType = A(sp, "LinkedObjectType", A(sp, "linkedObject", "-1"))
            If TypeOf s Is Grid Then
                Dim g = CType(s, Grid)
                g.SelectionMode = CType(I(sp, "SelectionMode", g.SelectionMode), BoMatrixSelect)
                If A(sp, "DataTable") <> "" Then g.DataTable = it.Form.DataSources.DataTables.Item(A(sp, "DataTable"))
                g.CollapseLevel = I(sp, "CollapseLevel", 0)
                If g.DataTable IsNot Nothing Then
                    For Each gc In Kids(sp, "GridColumns/GridColumn")
                        If g.DataTable.T.Columns.IndexOf(A(gc, "UniqueID")) < 0 Then Continue For
                        Dim c = g.Columns.Item(A(gc, "UniqueID"))
                        c.Type = CType(I(gc, "Type", BoGridColumnType.gct_EditText), BoGridColumnType)
                        c = g.Columns.Item(A(gc, "UniqueID"))
                        c.Editable = B(gc, "Editable", True) : c.Visible = B(gc, "Visible", True)
                        If A(gc, "TitleObject") <> "" Then c.TitleObject.Caption = A(gc, "TitleObject")
                        ValidValues(c.ValidValues, gc)
                    Next
                End If
            End If
            If TypeOf s Is Matrix Then
                Dim m = CType(s, Matrix)
                m.SelectionMode = CType(I(sp, "SelectionMode", m.SelectionMode), BoMatrixSelect)
                For Each cn In Kids(sp, "columns/action/column")
                    Dim c = m.Columns.Add(A(cn, "uid"), CType(I(cn, "type", BoFormItemTypes.it_EDIT), BoFormItemTypes))
                    c.TitleObject.Caption = A(cn, "title") : c.Description = A(cn, "description")
                    c.Visible = B(cn, "visible", True) : c.Editable = B(cn, "editable", True)
                    c.Width = I(cn, "width", 80) : c.DisplayDesc = B(cn, "disp_desc", False)
                    c.ChooseFromListUID = A(cn, "ChooseFromListUID")
                    Bind(c.DataBind, cn.SelectSingleNode("databind"))
                    ValidValues(c.ValidValues, cn)
                Next
            End If
        End Sub

        Private Sub Bind(d As DataBind, n As XmlNode)
            If n IsNot Nothing Then d.SetBound(B(n, "databound", False), A(n, "table"), A(n, "alias"))
        End Sub

        Private Sub ValidValues(vv As ValidValues, n As XmlNode)
            For Each v In Kids(n, "ValidValues/action/ValidValue")
                If Not vv.L.Any(Function(x) x.Value = A(v, "value")) Then vv.Add(A(v, "value"), A(v, "description"))
            Next
        End Sub

        ''' <summary>
        ''' Only the form's uid, type, title, mode and pane, and each item's uid, type, visibility
        ''' and enabled flag are written; data sources, item specifics and other settings that the
        ''' client's form XML carries are left out.
        ''' </summary>
        Friend Function ToXml(f As Form) As String
            Dim sb As New Text.StringBuilder
            sb.AppendFormat("<Application><forms><action type=""add""><form uid=""{0}"" FormType=""{1}"" title=""{2}"" mode=""{3}"" pane=""{4}""><items><action type=""add"">",
                            Security.SecurityElement.Escape(f.UniqueID), Security.SecurityElement.Escape(f.TypeEx), Security.SecurityElement.Escape(f.Title), CInt(f.Mode), f.PaneLevel)
            For Each it In f.Items.L
                sb.AppendFormat("<item uid=""{0}"" type=""{1}"" visible=""{2}"" enabled=""{3}""/>", Security.SecurityElement.Escape(it.UniqueID), CInt(it.Type), If(it.Visible, 1, 0), If(it.Enabled, 1, 0))
            Next
            Return sb.Append("</action></items></form></action></forms></Application>").ToString
        End Function
    End Module
End Namespace
