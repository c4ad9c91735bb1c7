' Stand-in for the SAP Business One DI API (SAPbobsCOM): marketing documents and drafts (header O<x>, lines <x>1,
' line expenses <x>2, header expenses <x>3, text lines <x>10) and attachments (Attachments2, OATC/ATC1).
Namespace SAPbobsCOM
    ''' <summary>A collection with a current line (Count, SetCurrentLine, Add); a new one holds one empty line.</summary>
    Public MustInherit Class DICursor
        Inherits DIRow
        Friend Items As New List(Of Dictionary(Of String, Object)), Cur As Integer, Fresh As Dictionary(Of String, Object)

        Friend Sub Init(c As Company, t As String, m As String())
            Comp = c : Table = t : Map = m : Fresh = ToRow()
            Reset(Nothing)
        End Sub

        Friend Overridable Sub Reset(rows As List(Of Dictionary(Of String, Object)))
            Items = If(rows, New List(Of Dictionary(Of String, Object)))
            If Items.Count = 0 Then Items.Add(New Dictionary(Of String, Object)(Fresh, StringComparer.OrdinalIgnoreCase))
            Cur = 0 : FromRow(Items(0))
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property

        Public Sub SetCurrentLine(LineNum As Integer)
            Keep() : Cur = LineNum : FromRow(Items(Cur))
        End Sub

        Public Overridable Sub Add()
            Keep() : Items.Add(New Dictionary(Of String, Object)(Fresh, StringComparer.OrdinalIgnoreCase))
            Cur = Items.Count - 1 : FromRow(Items(Cur))
        End Sub

        Friend Sub Keep()
            Items(Cur) = ToRow()
        End Sub

        Friend Function All() As List(Of Dictionary(Of String, Object))
            Keep()
            Return Items
        End Function
    End Class

    Public Class Documents
        Inherits DIRow
        Private Shared ReadOnly Prefixes As New Dictionary(Of Integer, String) From {
            {23, "QUT"}, {17, "RDR"}, {15, "DLN"}, {16, "RDN"}, {13, "INV"}, {14, "RIN"}, {203, "DPI"}, {540000006, "PQT"}, {22, "POR"}, {20, "PDN"},
            {21, "RPD"}, {18, "PCH"}, {19, "RPC"}, {204, "DPO"}, {1470000113, "PRQ"}, {234000032, "PRR"}, {234000031, "RRR"}, {59, "IGN"}, {60, "IGE"},
            {67, "WTR"}, {112, "DRF"}}

        ''' <summary>Table prefix of a document object type (RDR for orders ...), Nothing for other objects.</summary>
        Friend Shared Function Prefix(type As Integer) As String
            Dim p As String = Nothing
            Return If(Prefixes.TryGetValue(type, p), p, Nothing)
        End Function

        ''' <summary>Every marketing document table of a kind: "O" headers or "1" lines (user fields of OINV/INV1 land on all).</summary>
        Friend Shared Function Tables(kind As String) As IEnumerable(Of String)
            Return Prefixes.Values.Select(Function(p) If(kind = "O", "O" & p, p & kind))
        End Function

        Private ReadOnly P As String, Type As Integer
        Private Key As Integer, Loaded As New List(Of Integer)
        Public Property DocEntry As Integer
        Public Property DocNum As Integer
        Public Property DocObjectCode As BoObjectTypes
        Public Property CardCode As String = ""
        Public Property CardName As String = ""
        Public Property ContactPersonCode As Integer
        Public Property NumAtCard As String = ""
        Public Property DocDate As Date
        Public Property DocDueDate As Date
        Public Property TaxDate As Date
        Public Property Comments As String = ""
        Public Property Series As Integer
        Public Property SalesPersonCode As Integer = -1
        Public Property DocumentsOwner As Integer
        Public Property PayToCode As String = ""
        Public Property ShipToCode As String = ""
        Public Property AttachmentEntry As Integer
        Public Property ReserveInvoice As BoYesNoEnum
        Public Property DocumentStatus As BoStatus
        Public Property Cancelled As BoYesNoEnum
        Public Property DocTotal As Double
        Public Property DocCurrency As String = "EUR"
        Public Property Project As String = ""
        Public ReadOnly Property Lines As Document_Lines
        Public ReadOnly Property Expenses As New DocumentsAdditionalExpenses
        Public ReadOnly Property SpecialLines As New Document_SpecialLines

        Public Property DocObjectCodeEx As String
            Get
                Return CInt(DocObjectCode).ToString
            End Get
            Set(v As String)
                DocObjectCode = CType(CInt(v), BoObjectTypes)
            End Set
        End Property

        Friend Sub New(c As Company, type As BoObjectTypes)
            Comp = c : Me.Type = type : P = Prefix(type) : Table = "O" & P : DocObjectCode = If(P = "DRF", BoObjectTypes.oInvoices, type)
            Map = {"DocEntry=DocEntry", "DocNum=DocNum", "DocObjectCode=ObjType", "CardCode=CardCode", "CardName=CardName", "ContactPersonCode=CntctCode",
                   "NumAtCard=NumAtCard", "DocDate=DocDate", "DocDueDate=DocDueDate", "TaxDate=TaxDate", "Comments=Comments", "Series=Series",
                   "SalesPersonCode=SlpCode", "DocumentsOwner=OwnerCode", "PayToCode=PayToCode", "ShipToCode=ShipToCode", "AttachmentEntry=AtcEntry",
                   "ReserveInvoice=isIns", "DocumentStatus=DocStatus", "Cancelled=CANCELED", "DocTotal=DocTotal", "DocCurrency=DocCur", "Project=Project"}
            Lines = New Document_Lines(c, P)
            Expenses.Init(c, P & "3", {"LineNum=LineNum", "ExpenseCode=ExpnsCode", "LineTotal=LineTotal", "Status=Status", "BaseDocEntry=BaseAbsEnt",
                                       "BaseDocLine=BaseLnNum", "BaseDocType=BaseType"})
            SpecialLines.Init(c, P & "10", {"LineNum=LineSeq", "AfterLineNumber=AftLineNum", "LineType=LineType", "LineText=LineText"})
        End Sub

        Public Function GetByKey(DocEntry As Integer) As Boolean
            Dim h = Rows("O" & P, """DocEntry"" = ?", "", DocEntry)
            If h.Count = 0 Then Return NotFound("O" & P & " " & DocEntry)
            FromRow(h(0))
            Dim ls = Rows(P & "1", """DocEntry"" = ?", """VisOrder"", ""LineNum""", DocEntry), ex = Rows(P & "2", """DocEntry"" = ?", """LineNum"", ""GroupNum""", DocEntry)
            Lines.Load(ls, ex)
            Loaded = ls.Select(Function(l) CInt(l("LineNum"))).ToList
            Expenses.Reset(Rows(P & "3", """DocEntry"" = ?", """LineNum""", DocEntry))
            SpecialLines.Reset(Rows(P & "10", """DocEntry"" = ?", """LineSeq""", DocEntry))
            Key = DocEntry
            Return True
        End Function

        ''' <summary>Adds the document: numbering from its series, lines completed from their base lines (which it
        ''' consumes, closing them when fully used) or from the item, price list and VAT group.</summary>
        Public Function Add() As Integer
            Return Comp.Atomic(
                Sub()
                    Dim draft = P = "DRF", tgt = If(draft, CInt(DocObjectCode), Type)
                    DocObjectCode = CType(tgt, BoObjectTypes)
                    Dim bp = Comp.Run("SELECT ""CardName"", ""ListNum"" FROM OCRD WHERE ""CardCode"" = ?", CardCode)
                    If bp.Rows.Count = 0 AndAlso tgt <> 59 AndAlso tgt <> 60 AndAlso tgt <> 67 Then Throw New DIError(-10, "Code partenaire invalide [O" & P & ".CardCode] : '" & CardCode & "'")
                    If CardName = "" AndAlso bp.Rows.Count > 0 Then CardName = bp.Rows(0)(0).ToString
                    DocEntry = Comp.NextKey("O" & P, "DocEntry")
                    If DocDate = Date.MinValue Then DocDate = Today
                    If TaxDate = Date.MinValue Then TaxDate = DocDate
                    If DocDueDate = Date.MinValue Then DocDueDate = DocDate
                    If Series = 0 Then Series = CInt(If(Comp.Value("SELECT ""DfltSeries"" FROM ONNM WHERE ""ObjectCode"" = ?", tgt.ToString), 0))
                    Dim num = Comp.Value("SELECT ""NextNumber"" FROM NNM1 WHERE ""Series"" = ? AND ""ObjectCode"" = ?", Series, tgt.ToString)
                    If num Is Nothing Then Throw New DIError(-5002, "Série invalide pour l'objet " & tgt & " : " & Series)
                    If draft Then
                        DocNum = DocEntry
                    Else
                        DocNum = CInt(num)
                        Comp.Run("UPDATE NNM1 SET ""NextNumber"" = ""NextNumber"" + 1 WHERE ""Series"" = ?", Series)
                    End If
                    Dim ls = Lines.Filled(), ex = Lines.ExpenseRows(), total = 0D, vat = 0D, i = 0
                    If ls.Count = 0 Then Throw New DIError(-5002, "Le document ne contient aucune ligne")
                    For Each d In ls
                        Complete(d, bp, draft, tgt)
                        d("VisOrder") = i : i += 1
                        InsertRow(P & "1", d)
                        total += CDec(d("LineTotal")) : vat += CDec(d("LineTotal")) * CDec(d("VatPrcnt")) / 100
                    Next
                    For Each e In ex.Where(Function(x) ls.Any(Function(l) l("LineNum").Equals(x("LineNum"))))
                        e("DocEntry") = DocEntry : e("ObjType") = tgt.ToString
                        InsertRow(P & "2", e)
                    Next
                    total += AddExpenses(draft, tgt) + vat
                    AddTexts(tgt)
                    DocTotal = CDbl(total)
                    Dim hd = ToRow() : hd("VatSum") = vat : hd("UserSign") = Comp.UserSignature
                    InsertRow("O" & P, hd)
                    Key = DocEntry : Loaded = ls.Select(Function(l) CInt(l("LineNum"))).ToList
                    Comp.SetNewObject(DocEntry, If(draft, "112", tgt.ToString))
                End Sub)
        End Function

        ''' <summary>The loaded draft added as the document of its object type (numbered and completed as Add does, its base
        ''' lines consumed); the draft is removed.</summary>
        Friend Function SaveDraftToDocument() As Integer
            Dim doc As New Documents(Comp, DocObjectCode)
            doc.FromRow(ToRow())
            doc.Lines.Load(Lines.All(), Lines.ExpenseRows())
            doc.Expenses.Reset(Expenses.All()) : doc.SpecialLines.Reset(SpecialLines.All())
            Return Comp.Atomic(
                Sub()
                    If doc.Add() <> 0 Then Throw New DIError(Comp.GetLastErrorCode, Comp.GetLastErrorDescription)
                    For Each t In {"ODRF", "DRF1", "DRF2", "DRF3", "DRF10"}
                        Comp.Run("DELETE FROM """ & t & """ WHERE ""DocEntry"" = ?", Key)
                    Next
                End Sub)
        End Function

        ''' <summary>A new line completed as the ERP does; a based line consumes its base line.</summary>
        Private Sub Complete(d As Dictionary(Of String, Object), bp As DataTable, draft As Boolean, tgt As Integer)
            Dim bt = CInt(d("BaseType")), qty = CDec(d("Quantity"))
            d("DocEntry") = DocEntry : d("ObjType") = tgt.ToString : d("LineStatus") = "O"
            If bt >= 0 AndAlso CInt(If(IsDBNull(d("BaseEntry")), 0, d("BaseEntry"))) > 0 Then
                Dim bp2 = Prefix(bt)
                Dim b = If(bp2 Is Nothing, Nothing, Rows(bp2 & "1", """DocEntry"" = ? AND ""LineNum"" = ?", "", d("BaseEntry"), d("BaseLine")).FirstOrDefault)
                If b Is Nothing Then Throw New DIError(-5002, "Ligne de base introuvable : " & bt & "/" & d("BaseEntry").ToString & "/" & d("BaseLine").ToString)
                If b("LineStatus").ToString = "C" Then Throw New DIError(-5002, "La ligne de base " & d("BaseEntry").ToString & "/" & d("BaseLine").ToString & " est clôturée")
                For Each c In {"ItemCode", "Dscription", "Price", "Currency", "DiscPrcnt", "VatGroup", "VatPrcnt", "WhsCode", "SlpCode", "Project"}
                    If IsDBNull(d(c)) OrElse d(c).ToString = "" OrElse d(c).ToString = "0" OrElse (c = "SlpCode" AndAlso d(c).ToString = "-1") Then d(c) = b(c)
                Next
                If qty = 0 Then qty = CDec(b("OpenQty"))
                d("BaseRef") = Comp.Value("SELECT ""DocNum"" FROM ""O" & bp2 & """ WHERE ""DocEntry"" = ?", d("BaseEntry")).ToString
                If Not draft Then
                    Dim open = Math.Max(CDec(b("OpenQty")) - qty, 0D)
                    Comp.Run("UPDATE """ & bp2 & "1"" SET ""OpenQty"" = ?, ""LineStatus"" = ?, ""TargetType"" = ?, ""TrgetEntry"" = ? WHERE ""DocEntry"" = ? AND ""LineNum"" = ?",
                             open, If(open = 0, "C", "O"), tgt, DocEntry, d("BaseEntry"), d("BaseLine"))
                    Comp.Run("UPDATE ""O" & bp2 & """ SET ""DocStatus"" = 'C' WHERE ""DocEntry"" = ? AND NOT EXISTS (SELECT 1 FROM """ & bp2 & "1"" WHERE ""DocEntry"" = ? AND ""LineStatus"" = 'O')", d("BaseEntry"), d("BaseEntry"))
                End If
            End If
            If d("ItemCode").ToString <> "" Then
                Dim it = Comp.Run("SELECT ""ItemName"", ""VatGourpSa"" FROM OITM WHERE ""ItemCode"" = ?", d("ItemCode"))
                If it.Rows.Count = 0 Then Throw New DIError(-10, "Article inconnu [" & P & "1.ItemCode] : '" & d("ItemCode").ToString & "'")
                If d("Dscription").ToString = "" Then d("Dscription") = it.Rows(0)(0)
                If d("VatGroup").ToString = "" Then d("VatGroup") = it.Rows(0)(1)
                If CDec(d("Price")) = 0 AndAlso CDec(d("LineTotal")) = 0 AndAlso bp.Rows.Count > 0 Then
                    d("Price") = If(Comp.Value("SELECT ""Price"" FROM ITM1 WHERE ""ItemCode"" = ? AND ""PriceList"" = ?", d("ItemCode"), bp.Rows(0)(1)), 0D)
                End If
            End If
            If d("VatGroup").ToString <> "" Then d("VatPrcnt") = If(Comp.Value("SELECT ""Rate"" FROM OVTG WHERE ""Code"" = ?", d("VatGroup")), 0D)
            Dim price = CDec(d("Price")), disc = CDec(d("DiscPrcnt"))
            If CDec(d("LineTotal")) = 0 Then d("LineTotal") = Math.Round(price * qty * (1 - disc / 100), 6)
            If price = 0 AndAlso qty <> 0 Then d("Price") = CDec(d("LineTotal")) / qty
            d("Quantity") = qty : d("OpenQty") = qty
        End Sub

        Private Function AddExpenses(draft As Boolean, tgt As Integer) As Decimal
            Dim total = 0D, k = 0
            For Each e In Expenses.All()
                Dim bt = CInt(e("BaseType")), be = CInt(If(IsDBNull(e("BaseAbsEnt")), 0, e("BaseAbsEnt")))
                If bt >= 0 AndAlso be > 0 AndAlso Prefix(bt) IsNot Nothing Then
                    Dim b = Rows(Prefix(bt) & "3", """DocEntry"" = ? AND ""LineNum"" = ?", "", be, e("BaseLnNum")).FirstOrDefault
                    If b Is Nothing Then Throw New DIError(-5002, "Frais de base introuvables : " & bt & "/" & be)
                    If CInt(If(IsDBNull(e("ExpnsCode")), 0, e("ExpnsCode"))) = 0 Then e("ExpnsCode") = b("ExpnsCode")
                    If CDec(e("LineTotal")) = 0 Then e("LineTotal") = b("LineTotal")
                    If Not draft Then Comp.Run("UPDATE """ & Prefix(bt) & "3"" SET ""Status"" = 'C' WHERE ""DocEntry"" = ? AND ""LineNum"" = ?", be, e("BaseLnNum"))
                End If
                If CInt(If(IsDBNull(e("ExpnsCode")), 0, e("ExpnsCode"))) = 0 Then Continue For
                e("DocEntry") = DocEntry : e("LineNum") = k : e("ObjType") = tgt.ToString : e("Status") = "O" : k += 1
                InsertRow(P & "3", e)
                total += CDec(e("LineTotal"))
            Next
            Return total
        End Function

        Private Sub AddTexts(tgt As Integer)
            Dim k = 0
            For Each s In SpecialLines.All().Where(Function(x) x("LineText").ToString <> "")
                s("DocEntry") = DocEntry : s("LineSeq") = k : s("ObjType") = tgt.ToString : k += 1
                InsertRow(P & "10", s)
            Next
        End Sub

        ''' <summary>Saves the header, the lines (a line set to closed stays closed; new lines are added) and
        ''' the expenses and text lines; the document closes when no line is left open.</summary>
        Public Function Update() As Integer
            Return Comp.Atomic(
                Sub()
                    If Key = 0 Then Throw New DIError(-2028, "Document non chargé (GetByKey)")
                    DocEntry = Key
                    Dim bp = Comp.Run("SELECT ""CardName"", ""ListNum"" FROM OCRD WHERE ""CardCode"" = ?", CardCode), tgt = CInt(DocObjectCode)
                    Dim nextLine = If(Loaded.Count = 0, 0, Loaded.Max + 1)
                    For Each d In Lines.Filled()
                        If Loaded.Contains(CInt(d("LineNum"))) Then
                            d("DocEntry") = DocEntry
                            UpdateRow(P & "1", d, "DocEntry", "LineNum")
                        Else
                            d("LineNum") = nextLine : d("VisOrder") = nextLine : Loaded.Add(nextLine) : nextLine += 1
                            Complete(d, bp, P = "DRF", tgt)
                            InsertRow(P & "1", d)
                        End If
                    Next
                    For Each t In {"2", "3", "10"}
                        Comp.Run("DELETE FROM """ & P & t & """ WHERE ""DocEntry"" = ?", DocEntry)
                    Next
                    For Each e In Lines.ExpenseRows()
                        e("DocEntry") = DocEntry : e("ObjType") = tgt.ToString
                        InsertRow(P & "2", e)
                    Next
                    ' The expense total returned here is discarded, and new line totals are not
                    ' summed either, so the header written below keeps the DocTotal it was loaded
                    ' with. The DI API recalculates the document totals when Update changes lines
                    ' or expenses.
                    AddExpenses(P = "DRF", tgt)
                    AddTexts(tgt)
                    UpdateRow("O" & P, ToRow(), "DocEntry")
                    Comp.Run("UPDATE ""O" & P & """ SET ""DocStatus"" = 'C' WHERE ""DocEntry"" = ? AND NOT EXISTS (SELECT 1 FROM """ & P & "1"" WHERE ""DocEntry"" = ? AND ""LineStatus"" = 'O')", DocEntry, DocEntry)
                End Sub)
        End Function
    End Class

    Public Class Document_Lines
        Inherits DICursor
        Public Property LineNum As Integer
        Public Property ItemCode As String = ""
        Public Property ItemDescription As String = ""
        Public Property Quantity As Double
        Public Property RemainingOpenQuantity As Double
        Public Property Price As Double
        Public Property Currency As String = ""
        Public Property DiscountPercent As Double
        Public Property LineTotal As Double
        Public Property VatGroup As String = ""
        Public Property TaxPercentagePerRow As Double
        Public Property BaseType As Integer = -1
        Public Property BaseEntry As Integer
        Public Property BaseLine As Integer
        Public Property LineStatus As BoStatus
        Public Property WarehouseCode As String = ""
        Public Property SalesPersonCode As Integer = -1
        Public Property ProjectCode As String = ""
        Private Exps As New List(Of Document_LinesAdditionalExpenses)
        Private ReadOnly ExpTable As String

        Friend Sub New(c As Company, p As String)
            ExpTable = p & "2"
            Init(c, p & "1", {"LineNum=LineNum", "ItemCode=ItemCode", "ItemDescription=Dscription", "Quantity=Quantity", "RemainingOpenQuantity=OpenQty",
                              "Price=Price", "Currency=Currency", "DiscountPercent=DiscPrcnt", "LineTotal=LineTotal", "VatGroup=VatGroup",
                              "TaxPercentagePerRow=VatPrcnt", "BaseType=BaseType", "BaseEntry=BaseEntry", "BaseLine=BaseLine", "LineStatus=LineStatus",
                              "WarehouseCode=WhsCode", "SalesPersonCode=SlpCode", "ProjectCode=Project"})
        End Sub

        ''' <summary>The additional expenses of the current line.</summary>
        Public ReadOnly Property Expenses As Document_LinesAdditionalExpenses
            Get
                Return Exps(Cur)
            End Get
        End Property

        Friend Overrides Sub Reset(rows As List(Of Dictionary(Of String, Object)))
            MyBase.Reset(rows)
            Exps = Items.Select(Function(x) NewExpenses(Nothing)).ToList
        End Sub

        Friend Sub Load(rows As List(Of Dictionary(Of String, Object)), expRows As List(Of Dictionary(Of String, Object)))
            Reset(rows)
            Exps = Items.Select(Function(l) NewExpenses(expRows.Where(Function(e) e("LineNum").Equals(l("LineNum"))).ToList)).ToList
        End Sub

        Private Function NewExpenses(rows As List(Of Dictionary(Of String, Object))) As Document_LinesAdditionalExpenses
            Dim e As New Document_LinesAdditionalExpenses
            e.Init(Comp, ExpTable, {"LineNumber=LineNum", "GroupCode=GroupNum", "ExpenseCode=ExpnsCode", "LineTotal=LineTotal", "BaseGroup=BaseGroup", "Status=Status"})
            If rows IsNot Nothing Then e.Reset(rows)
            Return e
        End Function

        ''' <summary>A new line is numbered by its position.</summary>
        Public Overrides Sub Add()
            MyBase.Add()
            LineNum = Cur
            Exps.Add(NewExpenses(Nothing))
        End Sub

        ''' <summary>The lines that carry something (the empty last line is not saved).</summary>
        Friend Function Filled() As List(Of Dictionary(Of String, Object))
            Return All().Where(Function(d) d("ItemCode").ToString <> "" OrElse d("Dscription").ToString <> "" OrElse
                                   (CInt(d("BaseType")) >= 0 AndAlso Not IsDBNull(d("BaseEntry")) AndAlso CInt(d("BaseEntry")) > 0)).ToList
        End Function

        Friend Function ExpenseRows() As List(Of Dictionary(Of String, Object))
            Dim res As New List(Of Dictionary(Of String, Object))
            For i = 0 To Exps.Count - 1
                Dim k = 0
                For Each e In Exps(i).All().Where(Function(x) Not IsDBNull(x("ExpnsCode")) AndAlso CInt(x("ExpnsCode")) <> 0)
                    e("LineNum") = Items(i)("LineNum") : e("GroupNum") = k : k += 1
                    res.Add(e)
                Next
            Next
            Return res
        End Function
    End Class

    Public Class Document_LinesAdditionalExpenses
        Inherits DICursor
        Public Property LineNumber As Integer
        Public Property GroupCode As Integer
        Public Property ExpenseCode As Integer
        Public Property LineTotal As Double
        Public Property BaseGroup As Integer
        Public Property Status As BoStatus
    End Class

    Public Class DocumentsAdditionalExpenses
        Inherits DICursor
        Public Property LineNum As Integer
        Public Property ExpenseCode As Integer
        Public Property LineTotal As Double
        Public Property Status As BoStatus
        Public Property BaseDocEntry As Integer
        Public Property BaseDocLine As Integer
        Public Property BaseDocType As Integer = -1
    End Class

    Public Class Document_SpecialLines
        Inherits DICursor
        Public Property LineNum As Integer
        Public Property AfterLineNumber As Integer
        Public Property LineType As BoDocSpecialLineType
        Public Property LineText As String = ""
    End Class

    ''' <summary>Attachments (OATC/ATC1): Add copies each file into the company's attachment folder.</summary>
    Public Class Attachments2
        Private ReadOnly Comp As Company
        Public ReadOnly Property AbsoluteEntry As Integer
        Public ReadOnly Property Lines As New Attachments2_Lines

        Friend Sub New(c As Company)
            Comp = c
            Lines.Init(c, "ATC1", {"FileName=FileName", "FileExtension=FileExt", "SourcePath=srcPath", "Override=Copied"})
        End Sub

        Public Function GetByKey(AbsoluteEntry As Integer) As Boolean
            Dim r = Lines.Rows("ATC1", """AbsEntry"" = ?", """Line""", AbsoluteEntry)
            If r.Count = 0 Then Return Lines.NotFound("ATC1 " & AbsoluteEntry)
            Lines.Reset(r) : _AbsoluteEntry = AbsoluteEntry
            Return True
        End Function

        Public Function Add() As Integer
            Return Comp.Atomic(
                Sub()
                    _AbsoluteEntry = Comp.NextKey("OATC", "AbsEntry")
                    Comp.Run("INSERT INTO OATC VALUES (?)", AbsoluteEntry)
                    Dim k = 1
                    For Each d In Lines.All().Where(Function(x) x("FileName").ToString <> "")
                        Dim name = d("FileName").ToString & If(d("FileExt").ToString = "", "", "." & d("FileExt").ToString)
                        Dim src = IO.Path.Combine(d("srcPath").ToString.Replace("\"c, IO.Path.DirectorySeparatorChar), name)
                        If Not IO.File.Exists(src) Then Throw New DIError(-5002, "Fichier introuvable : " & src)
                        ' Override is mapped to a column but never read: File.Copy is always
                        ' called with overwrite set to True, so an existing file of the same name
                        ' in the attachment folder is replaced every time. In the DI API, Override
                        ' set to tNO makes Add fail when the target file already exists.
                        IO.File.Copy(src, IO.Path.Combine(Comp.AttachMentPath, name), True)
                        d("AbsEntry") = AbsoluteEntry : d("Line") = k : d("trgtPath") = Comp.AttachMentPath.TrimEnd(IO.Path.DirectorySeparatorChar)
                        d("Date") = Today : d("UsrID") = Comp.UserSignature : k += 1
                        Lines.InsertRow("ATC1", d)
                    Next
                    Comp.SetNewObject(AbsoluteEntry, "221")
                End Sub)
        End Function
    End Class

    Public Class Attachments2_Lines
        Inherits DICursor
        Public Property FileName As String = ""
        Public Property FileExtension As String = ""
        Public Property SourcePath As String = ""
        Public Property Override As BoYesNoEnum = BoYesNoEnum.tYES
    End Class
End Namespace
