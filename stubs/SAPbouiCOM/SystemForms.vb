' Stand-in for the SAP Business One client's own side: its menus, the actions of its standard menus
' (find, add, browse, rows), object types and their tables, and its system forms: plain definitions holding
' only the items the add-on reads, loaded from and saved to the company database (form data events with the
' ObjectKey XML, before and after), the UDF side form, and plain editable table forms (user tables, 3590, 8457).
Imports System.Globalization
Namespace SAPbouiCOM
    Friend Module SystemForms
        Friend Class Def
            Friend TypeEx, Title, Table, Lines, ObjType, MenuUID, Key, Params, KeyTag, Items, Matrix As String
            Friend Function Clone(t As String, l As String) As Def
                Dim d = CType(MemberwiseClone(), Def)
                d.Table = t : d.Lines = l
                Return d
            End Function
        End Class

        ''' <summary>Object type -> (table, key column).</summary>
        Private ReadOnly Objects As New Dictionary(Of String, String()) From {
            {"2", {"OCRD", "CardCode"}}, {"4", {"OITM", "ItemCode"}}, {"11", {"OCPR", "CntctCode"}}, {"12", {"OUSR", "USER_CODE"}},
            {"13", {"OINV", "DocEntry"}}, {"14", {"ORIN", "DocEntry"}}, {"15", {"ODLN", "DocEntry"}}, {"16", {"ORDN", "DocEntry"}},
            {"17", {"ORDR", "DocEntry"}}, {"18", {"OPCH", "DocEntry"}}, {"19", {"ORPC", "DocEntry"}}, {"20", {"OPDN", "DocEntry"}},
            {"21", {"ORPD", "DocEntry"}}, {"22", {"OPOR", "DocEntry"}}, {"23", {"OQUT", "DocEntry"}}, {"33", {"OCLG", "ClgCode"}},
            {"52", {"OITB", "ItmsGrpCod"}}, {"53", {"OSLP", "SlpCode"}}, {"63", {"OPRJ", "PrjCode"}}, {"112", {"ODRF", "DocEntry"}},
            {"171", {"OHEM", "empID"}}, {"203", {"ODPI", "DocEntry"}}, {"204", {"ODPO", "DocEntry"}}, {"540000006", {"OPQT", "DocEntry"}}}

        Friend Function ObjectTable(objType As String) As String
            Dim o As String() = Nothing
            If Objects.TryGetValue(If(objType, ""), o) Then Return o(0)
            Return If(objType.StartsWith("@"), objType, "@" & objType)
        End Function
        Friend Function ObjectKey(objType As String, rows As System.Data.DataTable) As String
            Dim o As String() = Nothing
            Dim k = If(Objects.TryGetValue(If(objType, ""), o), o(1), "Code")
            Dim c = rows.Columns.Cast(Of System.Data.DataColumn).FirstOrDefault(Function(x) String.Equals(x.ColumnName, k, StringComparison.OrdinalIgnoreCase))
            If c Is Nothing Then c = rows.Columns(0)
            c.SetOrdinal(0)
            Return c.ColumnName
        End Function

        Friend Function TypeNumber(typeEx As String) As Integer
            Dim n As Integer
            Return If(Integer.TryParse(typeEx, n), n, 0)
        End Function

        ' Document forms: type|title|table code|object type|menu (items "4" CardCode, "8" DocNum, lines matrix)
        Private ReadOnly Docs As String() = {
            "149|Offre de vente|QUT|23|2049", "139|Commande client|RDR|17|2050", "140|Livraison|DLN|15|2051", "180|Retour|RDN|16|2052",
            "133|Facture client|INV|13|2053", "179|Avoir client|RIN|14|2055", "65300|Facture d'acompte client|DPI|203|",
            "540000988|Offre fournisseur|PQT|540000006|", "142|Commande fournisseur|POR|22|2305", "143|Réception de marchandises|PDN|20|2306",
            "182|Retour fournisseur|RPD|21|2307", "141|Facture fournisseur|PCH|18|2308", "181|Avoir fournisseur|RPC|19|2309",
            "65301|Facture d'acompte fournisseur|DPO|204|", "1470000200|Demande d'achat|PRQ|1470000113|", "720|Sortie de marchandises|IGE|60|",
            "721|Entrée de marchandises|IGN|59|", "940|Transfert de stock|WTR|67|"}

        Friend ReadOnly Defs As List(Of Def) = MakeDefs()
        Private Function MakeDefs() As List(Of Def)
            Dim l As New List(Of Def)
            For Each d In Docs
                Dim p = d.Split("|"c)
                l.Add(New Def With {.TypeEx = p(0), .Title = p(1), .Table = "O" & p(2), .Lines = p(2) & "1", .ObjType = p(3), .MenuUID = p(4), .Key = "DocEntry",
                      .Params = "DocumentParams", .KeyTag = "DocEntry", .Matrix = If(p(0) = "940", "23", If(p(0) = "720" OrElse p(0) = "721", "13", "38")),
                      .Items = "4:16:CardCode;54:16:CardName;8:16:DocNum;10:16:DocDate;12:16:DocDueDate;16:118:Comments"})
            Next
            l.Add(New Def With {.TypeEx = "134", .Title = "Partenaire", .Table = "OCRD", .Lines = "", .ObjType = "2", .MenuUID = "2561", .Key = "CardCode",
                  .Params = "BusinessPartnerParams", .KeyTag = "CardCode", .Items = "5:16:CardCode;7:16:CardName;40:113:CardType;41:16:CntctPrsn"})
            l.Add(New Def With {.TypeEx = "150", .Title = "Article", .Table = "OITM", .Lines = "", .ObjType = "4", .MenuUID = "3073", .Key = "ItemCode",
                  .Params = "ItemParams", .KeyTag = "ItemCode", .Items = "5:16:ItemCode;7:16:ItemName;13:16:ItmsGrpCod;14:121:InvntItem;15:121:SellItem"})
            l.Add(New Def With {.TypeEx = "651", .Title = "Activité", .Table = "OCLG", .Lines = "", .ObjType = "33", .MenuUID = "2563", .Key = "ClgCode",
                  .Params = "ContactParams", .KeyTag = "ContactCode", .Items = "5:16:ClgCode;9:16:CardCode;23:16:Recontact;24:16:BeginTime;125:16:endDate;126:16:ENDTime;67:113:CntctType;35:113:CntctSbjct;10:118:Details;11:118:Notes"})
            Return l
        End Function

        Friend Sub CreateMenus(m As Menus)
            Dim modules = m.Add("43520", "Modules", BoMenuType.mt_POPUP, -1)
            Dim data = m.Add("1280", "Données", BoMenuType.mt_POPUP, -1)
            For Each x In {"1281|Rechercher", "1282|Créer", "1288|Enregistrement suivant", "1289|Enregistrement précédent", "1290|Premier enregistrement",
                           "1291|Dernier enregistrement", "1292|Ajouter une ligne", "1293|Supprimer la ligne", "1284|Annuler", "1286|Fermer"}
                data.Subs.Add(x.Split("|"c)(0), x.Split("|"c)(1), BoMenuType.mt_STRING, -1)
            Next
            m.Add("1536", "Affichage", BoMenuType.mt_POPUP, -1).Subs.Add("6913", "Zones utilisateur", BoMenuType.mt_STRING, -1)
            Dim fathers As New Dictionary(Of String, MenuItem)
            For Each x In {"2048|Ventes - Clients", "2304|Achats - Fournisseurs", "2560|Partenaires", "3072|Gestion des stocks", "3584|Ressources humaines", "3328|Gestion"}
                fathers(x.Split("|"c)(0)) = modules.Subs.Add(x.Split("|"c)(0), x.Split("|"c)(1), BoMenuType.mt_POPUP, -1)
            Next
            For Each d In Defs.Where(Function(x) x.MenuUID <> "")
                Dim f = If(d.MenuUID.StartsWith("204"), "2048", If(d.MenuUID.StartsWith("23"), "2304", If(d.MenuUID.StartsWith("25"), "2560", "3072")))
                fathers(f).Subs.Add(d.MenuUID, d.Title, BoMenuType.mt_STRING, -1)
            Next
            fathers("3584").Subs.Add("3590", "Salariés", BoMenuType.mt_STRING, -1)
            fathers("3328").Subs.Add("8457", "Projets", BoMenuType.mt_STRING, -1)
            m.Add("4864", "Outils", BoMenuType.mt_POPUP, -1).Subs.Add("51200", "Tables utilisateur", BoMenuType.mt_POPUP, -1)
        End Sub

        ''' <summary>Menu 51200 lists the user tables (OUTB), one entry per table, as the client does.</summary>
        Friend Sub RefreshSubMenus(m As MenuItem)
            If m.UID <> "51200" Then Return
            Dim t As System.Data.DataTable
            Try
                t = StandIn.Db.Query("SELECT ""TableName"", ""Descr"" FROM ""OUTB"" ORDER BY ""TableName""")
            Catch ex As Exception
                Return
            End Try
            m.Subs.L.Clear()
            For i = 0 To t.Rows.Count - 1
                m.Subs.Add((51201 + i).ToString, t.Rows(i)(0).ToString & " - " & t.Rows(i)(1).ToString, BoMenuType.mt_STRING, -1)
            Next
        End Sub

        ''' <summary>The client's own action for a menu, between the MenuEvent before and after.</summary>
        Friend Sub MenuAction(app As Application, m As MenuItem)
            Dim f = app.Forms.ActiveForm
            Select Case m.UID
                Case "1281" : If f IsNot Nothing Then f.Mode = BoFormMode.fm_FIND_MODE
                Case "1282" : If f IsNot Nothing Then f.Mode = BoFormMode.fm_ADD_MODE
                Case "1288", "1289", "1290", "1291" : If f IsNot Nothing Then Browse(f, m.UID)
                Case "1292", "1293" : If f IsNot Nothing Then TableRow(f, m.UID = "1292")
                ' Here menus 1284 and 1286 only close the active form, while the client cancels or
                ' closes the displayed document itself.
                Case "1284", "1286" : If f IsNot Nothing Then f.CloseForm(True)
                Case "6913"
                    m.Checked = Not m.Checked
                    For Each x In app.Forms.L.Where(Function(y) y.UDFFormUID <> "").ToList()
                        app.Forms.Item(x.UDFFormUID).Visible = m.Checked
                    Next
                    If f IsNot Nothing AndAlso f.Visible Then f.Z = NextZ()
                Case "3590" : OpenTable(app, "OHEM", "empID", m.String)
                Case "8457" : OpenTable(app, "OPRJ", "PrjCode", m.String)
                Case Else
                    Dim d = Defs.FirstOrDefault(Function(x) x.MenuUID = m.UID)
                    If d IsNot Nothing Then
                        Open(app, d.TypeEx, "")
                    ElseIf m.Father?.Owner?.UID = "51200" Then
                        OpenTable(app, "@" & m.String.Split(" "c)(0).TrimStart("@"c), "Code", m.String)
                    End If
            End Select
        End Sub

        ''' <summary>Rows of the form's matrix or grid (Settings.MatrixUID): 1292 adds one, 1293 removes the selected one.</summary>
        Private Sub TableRow(f As Form, add As Boolean)
            Dim it = f.Items.Find(f.Settings.MatrixUID)
            If it Is Nothing OrElse Not f.Settings.Enabled Then Return
            Dim m = TryCast(it.Specific, Matrix), g = TryCast(it.Specific, Grid)
            If m IsNot Nothing Then
                If add Then m.AddRow() Else If m.Sel.Count > 0 Then m.DeleteRow(m.Sel(0))
            ElseIf g IsNot Nothing AndAlso g.DataTable IsNot Nothing Then
                If add Then
                    g.DataTable.Rows.Add()
                ElseIf g.Rows.SelectedRows.Count > 0 Then
                    Dim r = g.GetDataTableRowIndex(g.Rows.SelectedRows.Item(0, BoOrderType.ot_RowOrder))
                    If r >= 0 Then g.DataTable.Rows.Remove(r)
                    g.Rows.SelectedRows.Clear()
                End If
            End If
            If f.Mode = BoFormMode.fm_OK_MODE Then f.Mode = BoFormMode.fm_UPDATE_MODE
        End Sub

        ''' <summary>Add and find mode start on one blank record (add: today's dates); auto-managed items follow the mode.</summary>
        Friend Sub ModeChanged(f As Form, old As BoFormMode)
            If f.SystemDef IsNot Nothing AndAlso (f.Mode = BoFormMode.fm_ADD_MODE OrElse f.Mode = BoFormMode.fm_FIND_MODE) Then
                For Each d In f.DataSources.DBDataSources.L
                    d.Clear()
                    d.InsertRecord(0)
                Next
                If f.Mode = BoFormMode.fm_ADD_MODE Then
                    Dim h = f.DataSources.DBDataSources.L(0)
                    For Each c In {"DocDate", "DocDueDate", "TaxDate", "Recontact", "endDate", "CntctDate"}
                        If h.Columns.Contains(c) Then h.SetValue(c, 0, Date.Today.ToString("yyyyMMdd"))
                    Next
                End If
            End If
            For Each it In f.Items.L
                it.ApplyMode()
            Next
        End Sub

        Private Function DefOf(type As String) As Def
            Dim d = Defs.FirstOrDefault(Function(x) x.TypeEx = type)
            Return If(d, Defs.FirstOrDefault(Function(x) x.ObjType = type))
        End Function

        ''' <summary>Opens a system form (by form type, or by object type for OpenForm) on the record with that key, or in add mode.</summary>
        Friend Function Open(app As Application, type As String, key As String) As Form
            Dim d = DefOf(type)
            If type = "112" Then
                Dim ot = StandIn.Db.Scalar("SELECT ""ObjType"" FROM ""ODRF"" WHERE ""DocEntry"" = ?", CInt(key))
                If ot Is Nothing OrElse IsDBNull(ot) Then Throw New Exception("Draft " & key & " not found")
                d = DefOf(ot.ToString).Clone("ODRF", "DRF1")
            End If
            If d Is Nothing Then Throw New Exception("Form type " & type & " is not a system form of the stand-in client")
            Dim f As New Form(app, "F_" & NextZ(), d.TypeEx) With {.Title = d.Title, .SystemDef = d, .PaneLevel = 1, .AutoManaged = True}
            Dim h = f.DataSources.DBDataSources.Add(d.Table)
            Dim lines = If(d.Lines <> "", f.DataSources.DBDataSources.Add(d.Lines), Nothing)
            If lines IsNot Nothing Then lines.Order = "LineNum"
            For Each x In {"1:4:OK", "2:4:Annuler"}
                CType(f.Items.Add(x.Split(":"c)(0), BoFormItemTypes.it_BUTTON).Specific, Button).Caption = x.Split(":"c)(2)
            Next
            For Each x In d.Items.Split(";"c)
                Dim p = x.Split(":"c)
                Dim it = f.Items.Add(p(0), CType(CInt(p(1)), BoFormItemTypes))
                CType(it.Specific, SpecificBase).DataBind.SetBound(True, d.Table, p(2))
            Next
            If f.Items.Find("4") IsNot Nothing Then
                f.ChooseFromLists.Add(New ChooseFromListCreationParams With {.UniqueID = "2", .ObjectType = "2"})
                CType(f.Items.Item("4").Specific, EditText).ChooseFromListUID = "2"
            End If
            FillCombos(f)
            If lines IsNot Nothing Then
                Dim m As Matrix = f.Items.Add(d.Matrix, BoFormItemTypes.it_MATRIX).Specific
                f.Settings.MatrixUID = d.Matrix
                For Each c In {"1:ItemCode", "3:Dscription", "11:Quantity", "14:Price", "21:LineTotal"}.Concat(Udfs(d.Lines).Select(Function(u) u & ":" & u))
                    m.Columns.Add(c.Split(":"c)(0), BoFormItemTypes.it_EDIT).DataBind.SetBound(True, d.Lines, c.Split(":"c)(1))
                Next
            End If
            app.Forms.Register(f)
            UdfForm(app, f)
            Ui.Raise(f, BoEventTypes.et_FORM_LOAD, "", True)
            Loader.Show(f)
            f.Mode = If(key = "", BoFormMode.fm_ADD_MODE, BoFormMode.fm_OK_MODE)
            Ui.Raise(f, BoEventTypes.et_FORM_LOAD, "", False)
            If key <> "" Then Load(f, key)
            Return f
        End Function

        Private Sub FillCombos(f As Form)
            For Each it In f.Items.L.Where(Function(x) TypeOf x.Specific Is ComboBox)
                Dim vv = CType(it.Specific, ComboBox).ValidValues
                Select Case CType(it.Specific, ComboBox).DataBind.Alias
                    Case "CardType" : vv.Add("C", "Client") : vv.Add("S", "Fournisseur") : vv.Add("L", "Prospect")
                    Case "CntctType" : Fill(vv, "SELECT ""Code"", ""Name"" FROM ""OCLT""")
                    Case "CntctSbjct" : Fill(vv, "SELECT ""Code"", ""Name"" FROM ""OCLS""")
                End Select
            Next
        End Sub
        Private Sub Fill(vv As ValidValues, sql As String)
            Dim rows = StandIn.Db.Query(sql).Rows.Cast(Of System.Data.DataRow)
            If Not rows.Any(Function(r) r(0).ToString = "-1") Then vv.Add("-1", "")
            For Each r As System.Data.DataRow In rows
                vv.Add(r(0).ToString, r(1).ToString)
            Next
        End Sub

        ''' <summary>The table's user fields (CUFD), as "U_" + alias.</summary>
        Private Function Udfs(table As String) As List(Of String)
            Return StandIn.Db.Query("SELECT ""AliasID"" FROM ""CUFD"" WHERE ""TableID"" = ? ORDER BY ""FieldID""", SAPbobsCOM.UserFieldsMD.CufdTable(table)).Rows.Cast(Of System.Data.DataRow).Select(Function(r) "U_" & r(0).ToString).ToList()
        End Function

        ''' <summary>The UDF side form (type "-" + type): the header's user fields, on the same data source.</summary>
        Private Function UdfForm(app As Application, f As Form) As Form
            Dim u = Udfs(f.SystemDef.Table)
            If u.Count = 0 Then Return Nothing
            Dim s As New Form(app, "F_" & NextZ(), "-" & f.TypeEx) With {.Title = "Zones utilisateur", .PaneLevel = 1}
            Dim h = f.DataSources.DBDataSources.L(0)
            s.DataSources.DBDataSources.L.Add(h)
            For Each x In u
                CType(s.Items.Add(x, BoFormItemTypes.it_EDIT).Specific, EditText).DataBind.SetBound(True, h.TableName, x)
            Next
            app.Forms.Register(s)
            s.Visible = app.Menus.Item("6913").Checked
            f.UDFFormUID = s.UniqueID
            Return s
        End Function

        Private Function KeyXml(d As Def, key As String) As String
            Return "<?xml version=""1.0"" encoding=""UTF-16"" ?><" & d.Params & "><" & d.KeyTag & ">" & Security.SecurityElement.Escape(key) & "</" & d.KeyTag & "></" & d.Params & ">"
        End Function
        Private Function DataEvent(f As Form, t As BoEventTypes, before As Boolean, key As String, Optional ok As Boolean = True) As Boolean
            Return f.App.RaiseData(New BusinessObjectInfo With {.FormUID = f.UniqueID, .FormTypeEx = f.TypeEx, .EventType = t, .BeforeAction = before,
                                                               .ActionSuccess = ok, .ObjectKey = KeyXml(f.SystemDef, key), .Type = f.SystemDef.ObjType})
        End Function

        ''' <summary>Loads one record (header, lines) into the form, with et_FORM_DATA_LOAD before and after.</summary>
        Friend Sub Load(f As Form, key As String)
            Dim d = f.SystemDef
            If Not DataEvent(f, BoEventTypes.et_FORM_DATA_LOAD, True, key) Then Return
            Dim c As New Conditions
            c.Add().Alias = d.Key : c.Item(0).CondVal = key
            Dim h = f.DataSources.DBDataSources.L(0)
            h.Query(c)
            If h.Size = 0 Then Throw New Exception("Aucun enregistrement correspondant (" & d.Table & " " & key & ")")
            If d.Lines <> "" Then
                Dim lc As New Conditions
                lc.Add().Alias = "DocEntry" : lc.Item(0).CondVal = key
                f.DataSources.DBDataSources.Item(d.Lines).Query(lc)
            End If
            f.Mode = BoFormMode.fm_OK_MODE
            DataEvent(f, BoEventTypes.et_FORM_DATA_LOAD, False, key)
        End Sub

        Private Function CurrentKey(f As Form) As String
            Return f.DataSources.DBDataSources.L(0).GetValue(f.SystemDef.Key, 0)
        End Function

        ''' <summary>Menus 1288-1291 on a system form: next, previous, first, last record by key.</summary>
        Friend Sub Browse(f As Form, menu As String)
            Dim d = f.SystemDef
            If d Is Nothing Then Return
            Dim k = """" & d.Key & """", t = """" & d.Table & """", cur = CurrentKey(f)
            Dim isNum = Ui.KindOf(f.DataSources.DBDataSources.L(0).Columns(f.DataSources.DBDataSources.L(0).ColName(d.Key)).DataType) = "N"c
            Dim arg As Object = If(isNum, CObj(Val(cur)), cur)
            Dim sql As String
            Select Case If(cur = "" AndAlso (menu = "1288" OrElse menu = "1289"), If(menu = "1288", "1290", "1291"), menu)
                Case "1288" : sql = "SELECT MIN(" & k & ") FROM " & t & " WHERE " & k & " > ?"
                Case "1289" : sql = "SELECT MAX(" & k & ") FROM " & t & " WHERE " & k & " < ?"
                Case "1290" : sql = "SELECT MIN(" & k & ") FROM " & t
                Case Else : sql = "SELECT MAX(" & k & ") FROM " & t
            End Select
            Dim v = If(sql.Contains("?"), StandIn.Db.Scalar(sql, arg), StandIn.Db.Scalar(sql))
            If v Is Nothing OrElse IsDBNull(v) Then
                StandIn.Client.Show("[status] Aucun enregistrement")
            Else
                Load(f, Ui.Canon(v))
            End If
        End Sub

        ''' <summary>Button "1" in add, update or find mode. Returns the ActionSuccess of the press.</summary>
        Friend Function OkButton(f As Form) As Boolean
            If f.Keys IsNot Nothing Then Return SaveTable(f)
            Dim d = f.SystemDef
            If d Is Nothing Then
                If f.Mode <> BoFormMode.fm_ADD_MODE Then f.Mode = BoFormMode.fm_OK_MODE
                Return True
            End If
            Try
                If AddsDraft(f) Then Return AddDraft(f)
                Select Case f.Mode
                    Case BoFormMode.fm_FIND_MODE
                        Dim h = f.DataSources.DBDataSources.L(0)
                        Dim c As New Conditions
                        For Each kv In h.Rows(0).Where(Function(x) x.Value <> "")
                            c.Add().Alias = kv.Key : c.Item(c.Count - 1).CondVal = kv.Value
                        Next
                        h.Order = d.Key
                        h.Query(c)
                        If h.Size = 0 Then
                            StandIn.Client.Show("[status] Aucun enregistrement correspondant")
                            f.Mode = BoFormMode.fm_FIND_MODE
                            Return False
                        End If
                        Load(f, CurrentKey(f))
                    Case BoFormMode.fm_ADD_MODE
                        Dim key = NewKey(f)
                        If Not DataEvent(f, BoEventTypes.et_FORM_DATA_ADD, True, key) Then Return False
                        Write(f, key, True)
                        StandIn.Client.Show("[status] Opération terminée avec succès")
                        DataEvent(f, BoEventTypes.et_FORM_DATA_ADD, False, key)
                        f.Mode = BoFormMode.fm_OK_MODE
                        f.Mode = BoFormMode.fm_ADD_MODE
                    Case Else
                        Dim key = CurrentKey(f)
                        If Not DataEvent(f, BoEventTypes.et_FORM_DATA_UPDATE, True, key) Then Return False
                        Write(f, key, False)
                        StandIn.Client.Show("[status] Opération terminée avec succès")
                        DataEvent(f, BoEventTypes.et_FORM_DATA_UPDATE, False, key)
                        f.Mode = BoFormMode.fm_OK_MODE
                End Select
                Return True
            Catch ex As Exception
                StandIn.Client.Show("[status] " & ex.Message)
                Return False
            End Try
        End Function

        ''' <summary>A draft's form (outside find mode): its button "1" adds the draft's document.</summary>
        Friend Function AddsDraft(f As Form) As Boolean
            Return f.SystemDef IsNot Nothing AndAlso f.SystemDef.Table = "ODRF" AndAlso f.Mode <> BoFormMode.fm_FIND_MODE
        End Function

        ''' <summary>Adds the draft's document (the draft, with what the user changed, is removed), with the add events of
        ''' the new document, as the client's "Add" on a draft.</summary>
        Private Function AddDraft(f As Form) As Boolean
            Dim draft = CurrentKey(f)
            Dim key = Ui.Canon(StandIn.Db.Scalar("SELECT COALESCE(MAX(""DocEntry""), 0) + 1 FROM """ & DefOf(f.TypeEx).Table & """"))
            If Not DataEvent(f, BoEventTypes.et_FORM_DATA_ADD, True, key) Then Return False
            If f.Mode = BoFormMode.fm_UPDATE_MODE Then Write(f, draft, False)
            Dim c As New SAPbobsCOM.Company
            c.Connect()
            Dim doc As SAPbobsCOM.Documents = c.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oDrafts)
            If Not doc.GetByKey(CInt(draft)) OrElse doc.SaveDraftToDocument() <> 0 Then Throw New Exception(c.GetLastErrorDescription)
            StandIn.Client.Show("[status] Opération terminée avec succès")
            DataEvent(f, BoEventTypes.et_FORM_DATA_ADD, False, c.GetNewObjectKey)
            Return True
        End Function

        Private Function NewKey(f As Form) As String
            Dim d = f.SystemDef
            Dim h = f.DataSources.DBDataSources.L(0)
            Dim k = h.GetValue(d.Key, 0)
            If k <> "" Then Return k
            If Ui.KindOf(h.Columns(h.ColName(d.Key)).DataType) <> "N"c Then Throw New Exception("Le champ " & d.Key & " est obligatoire")
            Return Ui.Canon(StandIn.Db.Scalar("SELECT COALESCE(MAX(""" & d.Key & """), 0) + 1 FROM """ & d.Table & """"))
        End Function

        Private Function Arg(v As String, t As Type) As Object
            If v = "" Then Return If(t Is GetType(String), CObj(""), DBNull.Value)
            Select Case Ui.KindOf(t)
                Case "D"c : Return Date.ParseExact(v, "yyyyMMdd", CultureInfo.InvariantCulture)
                Case "N"c : Return Convert.ChangeType(Double.Parse(v, CultureInfo.InvariantCulture), t, CultureInfo.InvariantCulture)
            End Select
            Return v
        End Function

        Private Sub Insert(ds As DBDataSource, row As Dictionary(Of String, String))
            Dim cols = row.Where(Function(x) x.Value <> "").ToList()
            StandIn.Db.Execute("INSERT INTO """ & ds.TableName & """ (" & String.Join(", ", cols.Select(Function(x) """" & x.Key & """")) & ") VALUES (" &
                               String.Join(", ", cols.Select(Function(x) "?")) & ")", cols.Select(Function(x) Arg(x.Value, ds.Columns(x.Key).DataType)).ToArray())
        End Sub

        ''' <summary>Writes the form's record: the header (insert or update) and its lines (replaced). As the client, a new
        ''' document takes its object's default series and that series' next number, and a line its total (quantity ×
        ''' price less the discount) and its open quantity (the quantity less what was already delivered).</summary>
        Private Sub Write(f As Form, key As String, add As Boolean)
            Dim d = f.SystemDef
            Dim h = f.DataSources.DBDataSources.L(0)
            If h.Size = 0 Then h.InsertRecord(0)
            h.SetValue(d.Key, 0, key)
            If add AndAlso d.Lines <> "" AndAlso h.GetValue("Series", 0) = "" Then h.SetValue("Series", 0, Ui.Canon(StandIn.Db.Scalar("SELECT ""DfltSeries"" FROM ONNM WHERE ""ObjectCode"" = ?", d.ObjType)))
            If add AndAlso d.Lines <> "" AndAlso h.GetValue("DocNum", 0) = "" AndAlso h.GetValue("Series", 0) <> "" Then
                h.SetValue("DocNum", 0, Ui.Canon(StandIn.Db.Scalar("UPDATE NNM1 SET ""NextNumber"" = ""NextNumber"" + 1 WHERE ""Series"" = ? RETURNING ""NextNumber"" - 1", CInt(h.GetValue("Series", 0)))))
            End If
            If d.Key = "DocEntry" AndAlso h.GetValue("DocNum", 0) = "" Then h.SetValue("DocNum", 0, key)
            If h.Columns.Contains("CardName") AndAlso h.Columns.Contains("CardCode") AndAlso h.GetValue("CardName", 0) = "" AndAlso h.GetValue("CardCode", 0) <> "" Then
                h.SetValue("CardName", 0, Ui.Canon(StandIn.Db.Scalar("SELECT ""CardName"" FROM ""OCRD"" WHERE ""CardCode"" = ?", h.GetValue("CardCode", 0))))
            End If
            ' A document takes its partner's default contact person.
            If d.Lines <> "" AndAlso h.GetValue("CntctCode", 0) = "" AndAlso h.GetValue("CardCode", 0) <> "" Then
                h.SetValue("CntctCode", 0, Ui.Canon(StandIn.Db.Scalar("SELECT P.""CntctCode"" FROM OCRD B INNER JOIN OCPR P ON P.""CardCode"" = B.""CardCode"" AND P.""Name"" = B.""CntctPrsn"" WHERE B.""CardCode"" = ?", h.GetValue("CardCode", 0))))
            End If
            If add Then
                Insert(h, h.Rows(0))
            Else
                Dim cols = h.Rows(0).Where(Function(x) Not String.Equals(x.Key, d.Key, StringComparison.OrdinalIgnoreCase)).ToList()
                Dim args = cols.Select(Function(x) Arg(x.Value, h.Columns(x.Key).DataType)).ToList()
                args.Add(Arg(key, h.Columns(h.ColName(d.Key)).DataType))
                StandIn.Db.Execute("UPDATE """ & d.Table & """ SET " & String.Join(", ", cols.Select(Function(x) """" & x.Key & """ = ?")) & " WHERE """ & d.Key & """ = ?", args.ToArray())
            End If
            If d.Lines = "" Then Return
            Dim l = f.DataSources.DBDataSources.Item(d.Lines)
            Dim shipped = StandIn.Db.Query("SELECT ""LineNum"", ""Quantity"" - ""OpenQty"" FROM """ & d.Lines & """ WHERE ""DocEntry"" = ?", CInt(key)).Rows.Cast(Of System.Data.DataRow).ToDictionary(Function(r) Ui.Canon(r(0)), Function(r) CDbl(r(1)))
            StandIn.Db.Execute("DELETE FROM """ & d.Lines & """ WHERE ""DocEntry"" = ?", CInt(key))
            Dim n = 0
            For i = 0 To l.Size - 1
                If l.GetValue("ItemCode", i) = "" AndAlso l.GetValue("Dscription", i) = "" Then Continue For
                Dim qty = Val(l.GetValue("Quantity", i)), price = Val(l.GetValue("Price", i)), done = 0.0
                shipped.TryGetValue(l.GetValue("LineNum", i), done)
                l.SetValue("OpenQty", i, Ui.Canon(Math.Max(qty - done, 0)))
                If price <> 0 Then l.SetValue("LineTotal", i, Ui.Canon(Math.Round(qty * price * (1 - Val(l.GetValue("DiscPrcnt", i)) / 100), 6)))
                l.SetValue("DocEntry", i, key) : l.SetValue("LineNum", i, n.ToString) : l.SetValue("VisOrder", i, n.ToString)
                Insert(l, l.Rows(i))
                n += 1
            Next
        End Sub

        ''' <summary>A plain editable table form: grid "ZeGrid" over the whole table; "1" writes the changes back.</summary>
        Friend Sub OpenTable(app As Application, table As String, key As String, title As String)
            Dim f As New Form(app, "T_" & NextZ(), table) With {.Title = title, .PaneLevel = 1}
            Dim dt = f.DataSources.DataTables.Add("DT")
            dt.ExecuteQuery("SELECT * FROM """ & table & """ ORDER BY """ & key & """")
            Dim g As Grid = f.Items.Add("ZeGrid", BoFormItemTypes.it_GRID).Specific
            g.DataTable = dt
            For Each x In {"1:OK", "2:Annuler"}
                CType(f.Items.Add(x.Split(":"c)(0), BoFormItemTypes.it_BUTTON).Specific, Button).Caption = x.Split(":"c)(1)
            Next
            f.Settings.MatrixUID = "ZeGrid"
            f.DataBrowser.BrowseBy = dt.T.Columns(dt.ColIndex(key)).ColumnName
            f.Keys = dt.T.Rows.Cast(Of System.Data.DataRow).Select(Function(r) Ui.Canon(r(f.DataBrowser.BrowseBy))).ToList()
            dt.T.AcceptChanges()
            app.Forms.Register(f)
            Loader.Show(f)
        End Sub

        Private Function SaveTable(f As Form) As Boolean
            Dim dt = f.DataSources.DataTables.Item("DT")
            Dim key = f.DataBrowser.BrowseBy, table = f.TypeEx
            Dim cols = dt.T.Columns.Cast(Of System.Data.DataColumn).ToList()
            Dim val = Function(r As System.Data.DataRow, c As System.Data.DataColumn) As Object
                          Dim v = r(c)
                          Return If(TypeOf v Is Date AndAlso CDate(v) = New Date(1899, 12, 30), DBNull.Value, v)
                      End Function
            Try
                Dim now As New List(Of String)
                For Each r As System.Data.DataRow In dt.T.Rows
                    Dim k = Ui.Canon(r(key))
                    If k = "" OrElse k = "0" AndAlso Not f.Keys.Contains("0") Then Continue For
                    If cols.Any(Function(c) c.ColumnName.ToLower = "name") AndAlso Ui.Canon(r("name")) = "" Then r("name") = k
                    now.Add(k)
                    ' Only what the user changed is written; a new row leaves what it does not set to the fields' defaults.
                    Dim changed = cols.Where(Function(c) Not Equals(r(c), If(r.HasVersion(DataRowVersion.Original), r(c, DataRowVersion.Original), Ui.Typed(Nothing, dt.FieldTypes(c.Ordinal))))).ToList()
                    If f.Keys.Contains(k) Then
                        Dim others = changed.Where(Function(c) c.ColumnName <> key).ToList()
                        If others.Count > 0 Then StandIn.Db.Execute("UPDATE """ & table & """ SET " & String.Join(", ", others.Select(Function(c) """" & c.ColumnName & """ = ?")) & " WHERE """ & key & """ = ?",
                                           others.Select(Function(c) val(r, c)).Concat({r(key)}).ToArray())
                    Else
                        StandIn.Db.Execute("INSERT INTO """ & table & """ (" & String.Join(", ", changed.Select(Function(c) """" & c.ColumnName & """")) & ") VALUES (" &
                                           String.Join(", ", changed.Select(Function(c) "?")) & ")", changed.Select(Function(c) val(r, c)).ToArray())
                    End If
                Next
                For Each k In f.Keys.Except(now)
                    StandIn.Db.Execute("DELETE FROM """ & table & """ WHERE CAST(""" & key & """ AS VARCHAR(254)) = ?", k)
                Next
                f.Keys = now
                dt.T.AcceptChanges()
                StandIn.Client.Show("[status] Opération terminée avec succès")
                f.Mode = BoFormMode.fm_OK_MODE
                Return True
            Catch ex As Exception
                StandIn.Client.Show("[status] " & ex.Message)
                Return False
            End Try
        End Function

        ''' <summary>A linked button opens the object of the value of the item it is linked to.</summary>
        Friend Sub FollowLink(it As Item)
            Dim lb = CType(it.Specific, LinkedButton)
            Dim target = it.Form.Items.Find(it.LinkTo)
            If target Is Nothing OrElse lb.LinkedObjectType = "-1" Then Return
            Dim v = CType(target.Specific, SpecificBase).Raw
            If v <> "" Then Open(it.Form.App, lb.LinkedObjectType, v)
        End Sub

        ''' <summary>The link arrow of a grid column with a LinkedObjectType opens that object.</summary>
        Friend Sub FollowCellLink(it As Item, col As String, row As Integer)
            Dim g = TryCast(it.Specific, Grid)
            If g Is Nothing Then Return
            Dim c = g.Columns.Item(col)
            Dim r = g.GetDataTableRowIndex(row)
            If c.LinkedObjectType = "" OrElse r < 0 Then Return
            Dim v = Ui.Canon(g.DataTable.GetValue(col, r))
            If v <> "" Then Open(it.Form.App, c.LinkedObjectType, v)
        End Sub
    End Module
End Namespace
