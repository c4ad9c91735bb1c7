' Stand-in for the SAP Business One DI API (SAPbobsCOM): user-field and user-table metadata. A user field is a
' column U_<Name> plus its CUFD row and UFD1 valid values; as in the ERP, a field of OINV/INV1 lands on every
' marketing document header/line table (drafts included) and one of ORCT on ORCT and OVPM. A user table is a
' table "@NAME" (Code, Name) plus its OUTB row.
Namespace SAPbobsCOM
    Public Class ValidValuesMD
        Friend ReadOnly List As New List(Of ValidValue) From {New ValidValue}
        Private Cur As Integer
        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property
        Public Property Value As String
            Get
                Return List(Cur).Value
            End Get
            Set(v As String)
                List(Cur).Value = v
            End Set
        End Property
        Public Property Description As String
            Get
                Return List(Cur).Description
            End Get
            Set(v As String)
                List(Cur).Description = v
            End Set
        End Property
        Public Sub Add()
            List.Add(New ValidValue) : Cur = List.Count - 1
        End Sub
        Public Sub SetCurrentLine(LineNum As Integer)
            Cur = LineNum
        End Sub
        Public Sub Delete()
            List.RemoveAt(Cur) : If List.Count = 0 Then List.Add(New ValidValue)
            Cur = Math.Min(Cur, List.Count - 1)
        End Sub
        Friend Sub Load(vals As IEnumerable(Of ValidValue))
            List.Clear() : List.AddRange(vals) : If List.Count = 0 Then List.Add(New ValidValue)
            Cur = List.Count - 1
        End Sub
    End Class

    Public Class UserFieldsMD
        Private ReadOnly Comp As Company
        Private Loaded As Boolean
        Public Property TableName As String = ""
        Public Property Name As String = ""
        Public Property Description As String = ""
        Public Property Type As BoFieldTypes = BoFieldTypes.db_Alpha
        Public Property SubType As BoFldSubTypes = BoFldSubTypes.st_None
        Public Property EditSize As Integer
        Public Property DefaultValue As String = ""
        Public Property Mandatory As BoYesNoEnum = BoYesNoEnum.tNO
        Public Property LinkedTable As String = ""
        Public ReadOnly Property FieldID As Integer = -1
        Public ReadOnly Property ValidValues As New ValidValuesMD

        Friend Sub New(c As Company)
            Comp = c
        End Sub

        ''' <summary>Size of an alpha field: the same as EditSize here.</summary>
        Public Property Size As Integer
            Get
                Return EditSize
            End Get
            Set(v As Integer)
                EditSize = v
            End Set
        End Property

        ''' <summary>The table under which CUFD keeps a field of table t (OINV / INV1 / ORCT for the shared ones).</summary>
        Friend Shared Function CufdTable(t As String) As String
            If Documents.Tables("O").Contains(t, StringComparer.OrdinalIgnoreCase) Then Return "OINV"
            If Documents.Tables("1").Contains(t, StringComparer.OrdinalIgnoreCase) Then Return "INV1"
            If t.Equals("OVPM", StringComparison.OrdinalIgnoreCase) Then Return "ORCT"
            Return t
        End Function

        ''' <summary>The table name as given, "@" added for a user table; and the tables that carry its column.</summary>
        Private Function Targets(ByRef cufd As String) As String()
            cufd = CufdTable(TableName)
            If Not cufd.StartsWith("@") AndAlso Comp.Value("SELECT 1 FROM OUTB WHERE upper(""TableName"") = upper(?)", cufd) IsNot Nothing Then cufd = "@" & cufd
            If cufd = "OINV" Then Return Documents.Tables("O").ToArray
            If cufd = "INV1" Then Return Documents.Tables("1").ToArray
            If cufd = "ORCT" Then Return {"ORCT", "OVPM"}
            Return {cufd}
        End Function

        Private Function SqlType() As String
            Select Case Type
                Case BoFieldTypes.db_Memo : Return "TEXT"
                Case BoFieldTypes.db_Numeric : Return "INTEGER"
                Case BoFieldTypes.db_Date : Return If(SubType = BoFldSubTypes.st_Time, "INTEGER", "TIMESTAMP")
                Case BoFieldTypes.db_Float : Return "NUMERIC(19,6)"
                Case Else : Return "VARCHAR(" & If(EditSize > 0, EditSize, 10) & ")"
            End Select
        End Function

        Private Function Values() As List(Of ValidValue)
            Return ValidValues.List.Where(Function(v) v.Value <> "").ToList
        End Function

        Private Function Lit(v As String) As String
            Return "'" & v.Replace("'", "''") & "'"
        End Function

        ''' <summary>
        ''' The checks below set no upper limit on EditSize, so an alphanumeric field of any length
        ''' gets a VARCHAR column of that size in this stub, unlike the DI API, where an
        ''' alphanumeric user field holds at most 254 characters.
        ''' </summary>
        Private Sub Check()
            If Name = "" OrElse Description = "" Then Throw New DIError(-5002, "Nom et description du champ obligatoires")
            If Type = BoFieldTypes.db_Numeric AndAlso SubType <> BoFldSubTypes.st_None Then Throw New DIError(-5002, "Un champ numérique n'a pas de sous-type : " & Name)
            If DefaultValue <> "" AndAlso Values.Count > 0 AndAlso Not Values.Any(Function(v) v.Value = DefaultValue) Then
                Throw New DIError(-5002, "La valeur par défaut '" & DefaultValue & "' n'est pas une valeur valide du champ " & Name)
            End If
            If Mandatory = BoYesNoEnum.tYES AndAlso DefaultValue = "" Then Throw New DIError(-5002, "Un champ obligatoire demande une valeur par défaut : " & Name)
        End Sub

        Private Sub SaveValues(cufd As String)
            Comp.Run("DELETE FROM UFD1 WHERE ""TableID"" = ? AND ""FieldID"" = ?", cufd, FieldID)
            Dim i = 0
            For Each v In Values()
                Comp.Run("INSERT INTO UFD1 (""TableID"", ""FieldID"", ""IndexID"", ""FldValue"", ""Descr"") VALUES (?, ?, ?, ?, ?)", cufd, FieldID, i, v.Value, v.Description)
                i += 1
            Next
        End Sub

        Public Function Add() As Integer
            Return Comp.Atomic(
                Sub()
                    Dim cufd As String = Nothing, tables = Targets(cufd)
                    Check()
                    If Comp.Value("SELECT 1 FROM information_schema.tables WHERE table_name = lower(?)", tables(0)) Is Nothing Then Throw New DIError(-1120, "Table inconnue : " & TableName)
                    If Comp.Value("SELECT 1 FROM CUFD WHERE ""TableID"" = ? AND upper(""AliasID"") = upper(?)", cufd, Name) IsNot Nothing Then
                        Throw New DIError(-2035, "Le champ " & Name & " existe déjà dans la table " & cufd)
                    End If
                    For Each t In tables
                        Comp.Run("ALTER TABLE """ & t & """ ADD ""U_" & Name & """ " & SqlType() & If(Mandatory = BoYesNoEnum.tYES, " DEFAULT " & Lit(DefaultValue), ""))
                        If DefaultValue <> "" Then Comp.Run("ALTER TABLE """ & t & """ ALTER ""U_" & Name & """ SET DEFAULT " & Lit(DefaultValue))
                    Next
                    _FieldID = CInt(Comp.Value("SELECT COALESCE(MAX(""FieldID"") + 1, 0) FROM CUFD WHERE ""TableID"" = ?", cufd))
                    Comp.Run("INSERT INTO CUFD (""TableID"", ""FieldID"", ""AliasID"", ""Descr"", ""TypeID"", ""EditType"", ""SizeID"", ""EditSize"", ""Dflt"", ""NotNull"", ""RTable"") VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)",
                             cufd, FieldID, Name, Description, "AMNDB".Substring(CInt(Type), 1), If(SubType = BoFldSubTypes.st_None, "", ChrW(SubType).ToString),
                             If(EditSize > 0, EditSize, 10), If(EditSize > 0, EditSize, 10), DefaultValue, If(Mandatory = BoYesNoEnum.tYES, "Y", "N"), LinkedTable)
                    SaveValues(cufd)
                    StandIn.Dialect.Known("u_" & Name.ToLowerInvariant) = "U_" & Name
                    Company.Schemas.Clear()
                    Comp.SetNewObject(cufd & "," & FieldID, "152")
                End Sub)
        End Function

        Public Function GetByKey(TableName As String, FieldID As Integer) As Boolean
            Dim r = Comp.Run("SELECT * FROM CUFD WHERE ""TableID"" = ? AND ""FieldID"" = ?", TableName, FieldID)
            If r.Rows.Count = 0 Then
                Comp.SetError(-2028, "Champ utilisateur introuvable : " & TableName & " " & FieldID)
                Return False
            End If
            Dim c = r.Rows(0), s = c("EditType").ToString
            Me.TableName = TableName : _FieldID = FieldID : Name = c("AliasID").ToString : Description = c("Descr").ToString
            Type = CType("AMNDB".IndexOf(c("TypeID").ToString), BoFieldTypes) : SubType = CType(If(s = "", 0, AscW(s)), BoFldSubTypes)
            EditSize = CInt(If(IsDBNull(c("EditSize")), 0, c("EditSize"))) : DefaultValue = c("Dflt").ToString
            Mandatory = If(c("NotNull").ToString = "Y", BoYesNoEnum.tYES, BoYesNoEnum.tNO) : LinkedTable = c("RTable").ToString
            ValidValues.Load(Comp.Run("SELECT ""FldValue"", ""Descr"" FROM UFD1 WHERE ""TableID"" = ? AND ""FieldID"" = ? ORDER BY ""IndexID""", TableName, FieldID).Rows.
                             Cast(Of DataRow).Select(Function(x) New ValidValue With {.Value = x(0).ToString, .Description = x(1).ToString}))
            Loaded = True
            Return True
        End Function

        ''' <summary>Saves description, size (only larger), default, mandatory flag, linked table and valid values.</summary>
        Public Function Update() As Integer
            Return Comp.Atomic(
                Sub()
                    If Not Loaded Then Throw New DIError(-2028, "Champ non chargé (GetByKey)")
                    Dim cufd As String = Nothing, tables = Targets(cufd), old = CInt(If(Comp.Value("SELECT ""EditSize"" FROM CUFD WHERE ""TableID"" = ? AND ""FieldID"" = ?", cufd, FieldID), 0))
                    Check()
                    If Type = BoFieldTypes.db_Alpha AndAlso EditSize < old Then Throw New DIError(-5002, "La taille du champ " & Name & " ne peut pas diminuer")
                    For Each t In tables
                        If Type = BoFieldTypes.db_Alpha AndAlso EditSize > old Then Comp.Run("ALTER TABLE """ & t & """ ALTER ""U_" & Name & """ TYPE " & SqlType())
                        Comp.Run("ALTER TABLE """ & t & """ ALTER ""U_" & Name & """ " & If(DefaultValue = "", "DROP DEFAULT", "SET DEFAULT " & Lit(DefaultValue)))
                    Next
                    Comp.Run("UPDATE CUFD SET ""Descr"" = ?, ""EditSize"" = ?, ""SizeID"" = ?, ""Dflt"" = ?, ""NotNull"" = ?, ""RTable"" = ? WHERE ""TableID"" = ? AND ""FieldID"" = ?",
                             Description, EditSize, EditSize, DefaultValue, If(Mandatory = BoYesNoEnum.tYES, "Y", "N"), LinkedTable, cufd, FieldID)
                    SaveValues(cufd)
                    Company.Schemas.Clear()
                End Sub)
        End Function

        Public Function Remove() As Integer
            Return Comp.Atomic(
                Sub()
                    If Not Loaded Then Throw New DIError(-2028, "Champ non chargé (GetByKey)")
                    Dim cufd As String = Nothing
                    For Each t In Targets(cufd)
                        Comp.Run("ALTER TABLE """ & t & """ DROP COLUMN IF EXISTS ""U_" & Name & """ CASCADE")
                    Next
                    Comp.Run("DELETE FROM UFD1 WHERE ""TableID"" = ? AND ""FieldID"" = ?", cufd, FieldID)
                    Comp.Run("DELETE FROM CUFD WHERE ""TableID"" = ? AND ""FieldID"" = ?", cufd, FieldID)
                    Company.Schemas.Clear()
                    Loaded = False
                End Sub)
        End Function
    End Class

    Public Class UserTablesMD
        Private ReadOnly Comp As Company
        Private Loaded As Boolean
        Public Property TableName As String = ""
        Public Property TableDescription As String = ""
        Public Property TableType As BoUTBTableType = BoUTBTableType.bott_NoObject

        Friend Sub New(c As Company)
            Comp = c
        End Sub

        Private Function Q() As String
            Return """@" & TableName.TrimStart("@"c) & """"
        End Function

        ''' <summary>Creates "@NAME": Code/Name for tables without object or master data (plus DocEntry for the
        ''' latter), DocEntry/DocNum for documents, Code or DocEntry with LineId for line tables.</summary>
        Public Function Add() As Integer
            Return Comp.Atomic(
                Sub()
                    TableName = TableName.TrimStart("@"c)
                    If TableName = "" OrElse TableDescription = "" Then Throw New DIError(-5002, "Nom et description de la table obligatoires")
                    If Comp.Value("SELECT 1 FROM OUTB WHERE upper(""TableName"") = upper(?)", TableName) IsNot Nothing Then Throw New DIError(-2035, "La table @" & TableName & " existe déjà")
                    Dim cols As String
                    Select Case TableType
                        Case BoUTBTableType.bott_Document
                            cols = """DocEntry"" INTEGER PRIMARY KEY, ""DocNum"" INTEGER, ""Canceled"" CHAR(1) DEFAULT 'N', ""Object"" VARCHAR(20), ""Status"" CHAR(1) DEFAULT 'O', ""UserSign"" INTEGER, ""CreateDate"" TIMESTAMP, ""UpdateDate"" TIMESTAMP, ""Remark"" TEXT"
                        Case BoUTBTableType.bott_DocumentLines
                            cols = """DocEntry"" INTEGER, ""LineId"" INTEGER, ""VisOrder"" INTEGER, ""Object"" VARCHAR(20), PRIMARY KEY (""DocEntry"", ""LineId"")"
                        Case BoUTBTableType.bott_MasterDataLines
                            cols = """Code"" VARCHAR(50), ""LineId"" INTEGER, ""VisOrder"" INTEGER, ""Object"" VARCHAR(20), PRIMARY KEY (""Code"", ""LineId"")"
                        Case BoUTBTableType.bott_MasterData
                            cols = """Code"" VARCHAR(50) PRIMARY KEY, ""Name"" VARCHAR(100), ""DocEntry"" INTEGER, ""Canceled"" CHAR(1) DEFAULT 'N', ""Object"" VARCHAR(20), ""UserSign"" INTEGER, ""CreateDate"" TIMESTAMP, ""UpdateDate"" TIMESTAMP"
                        Case Else
                            cols = """Code"" VARCHAR(50) PRIMARY KEY, ""Name"" VARCHAR(100)"
                    End Select
                    Comp.Run("CREATE TABLE " & Q() & " (" & cols & ")")
                    Comp.Run("INSERT INTO OUTB (""TableName"", ""Descr"", ""TblNum"", ""ObjectType"") VALUES (?, ?, (SELECT COALESCE(MAX(""TblNum""), 0) + 1 FROM OUTB), ?)",
                             TableName, TableDescription, CInt(TableType))
                    StandIn.Dialect.Known("@" & TableName.ToLowerInvariant) = "@" & TableName
                    Comp.SetNewObject(TableName, "153")
                End Sub)
        End Function

        Public Function GetByKey(TableName As String) As Boolean
            Dim r = Comp.Run("SELECT * FROM OUTB WHERE upper(""TableName"") = upper(?)", TableName.TrimStart("@"c))
            If r.Rows.Count = 0 Then
                Comp.SetError(-2028, "Table utilisateur introuvable : " & TableName)
                Return False
            End If
            Me.TableName = r.Rows(0)("TableName").ToString : TableDescription = r.Rows(0)("Descr").ToString
            TableType = CType(CInt(r.Rows(0)("ObjectType")), BoUTBTableType) : Loaded = True
            Return True
        End Function

        Public Function Update() As Integer
            Return Comp.Atomic(Sub()
                                   If Not Loaded Then Throw New DIError(-2028, "Table non chargée (GetByKey)")
                                   Comp.Run("UPDATE OUTB SET ""Descr"" = ? WHERE ""TableName"" = ?", TableDescription, TableName)
                               End Sub)
        End Function

        ''' <summary>Drops the table with its user fields (CUFD/UFD1 rows).</summary>
        Public Function Remove() As Integer
            Return Comp.Atomic(
                Sub()
                    If Not Loaded Then Throw New DIError(-2028, "Table non chargée (GetByKey)")
                    Comp.Run("DROP TABLE IF EXISTS " & Q() & " CASCADE")
                    Comp.Run("DELETE FROM UFD1 WHERE ""TableID"" = ?", "@" & TableName)
                    Comp.Run("DELETE FROM CUFD WHERE ""TableID"" = ?", "@" & TableName)
                    Comp.Run("DELETE FROM OUTB WHERE ""TableName"" = ?", TableName)
                    Company.Schemas.Clear()
                    Loaded = False
                End Sub)
        End Function
    End Class
End Namespace
