' Stand-in for the maker's SAP Business One library IXVINOR_SBOClass: the connection to the running
' client (UI API), the company (DI API) and its database (ADO), and helpers on them: user fields,
' tables and indexes, permissions, formatted searches, forms, menus, grids, combo boxes, transactions.
Imports System.Xml
Imports IXVINOR_ClassLib

Namespace IXVINOR_SBOClass

    Public Class FormClassBase
    End Class

    Public Class SBOFormTools
    End Class

    Public Class SBOObjectTools
    End Class

    ''' <summary>Base class of the optional extension libraries loaded by SBOTools.LoadExtension.</summary>
    Public MustInherit Class clsExtensionBase
        Public LastErrorDesc As String = ""
        Public LasrErrorSource As String = ""
        Public MustOverride Function LoadFilter() As Boolean
    End Class

    Public Class SBOTools
        Public Enum Sql_Object_Type
            SqlTable
            SqlView
            SqlSProcedure
            SqlFunction
        End Enum

        Public Class MenuStrings
        End Class

        Public Class FormStrings
        End Class

        Public Shared SBOapp As SAPbouiCOM.Application
        Public Shared SBOcomp As SAPbobsCOM.Company
        Public Shared SBOforms As SAPbouiCOM.Forms
        Private Shared ADOcnx As ADODB.Connection
        Private Shared ReadOnly LogLock As New Object

#Region "Connection"
        ''' <summary>Connects to the running client, then (unless told not to) to its company through the DI API and to the database through ADO.</summary>
        Public Shared Function Connect(pConnectionString As String, Optional pWithoutDI As Boolean = False, Optional pWithoutADO As Boolean = False) As Boolean
            Try
                SBOapp = StandIn.Client.Connect(pConnectionString)
                SBOforms = SBOapp.Forms
                If Not pWithoutDI Then SBOcomp = SBOapp.Company.GetDICompany()
                If Not pWithoutADO Then GetADOcnx()
                Return pWithoutDI OrElse SBOcomp.Connected
            Catch ex As Exception
                AddLog("Connexion impossible : " & ex.Message, 0)
                If SBOcomp Is Nothing Then SBOcomp = New SAPbobsCOM.Company()
                Return False
            End Try
        End Function

        Public Shared Function GetADOcnx() As ADODB.Connection
            If ADOcnx Is Nothing OrElse ADOcnx.State = ADODB.ObjectStateEnum.adStateClosed Then
                ADOcnx = New ADODB.Connection()
                ADOcnx.Open(StandIn.Settings.ConnectionString)
            End If
            Return ADOcnx
        End Function

        ''' <summary>Keeps the current session (company, server, user) in the local settings for the maker's other tools.</summary>
        Public Shared Sub SaveSettings(Optional pApp As String = "")
            Dim app As String = If(String.IsNullOrEmpty(pApp), "IXVINOR_SBOClass", pApp)
            Objets.LocalSaveSetting(app, "Session", "CompanyDB", SBOcomp.CompanyDB)
            Objets.LocalSaveSetting(app, "Session", "Server", SBOcomp.Server)
            Objets.LocalSaveSetting(app, "Session", "UserName", SBOcomp.UserName)
        End Sub

        ''' <summary>Loads class pClass of the extension pDll.dll beside the program; Nothing when the library is not there.</summary>
        Public Shared Function LoadExtension(pDll As String, pClass As String, pApp As String) As clsExtensionBase
            Dim file As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, pDll & ".dll")
            If Not IO.File.Exists(file) Then Return Nothing
            Dim t As Type = Reflection.Assembly.LoadFrom(file).GetTypes().FirstOrDefault(Function(x) x.Name = pClass AndAlso GetType(clsExtensionBase).IsAssignableFrom(x))
            Return If(t Is Nothing, Nothing, CType(Activator.CreateInstance(t), clsExtensionBase))
        End Function

        Public Shared Function IsB1HVersion() As Boolean
            Return SBOcomp IsNot Nothing AndAlso SBOcomp.DbServerType = SAPbobsCOM.BoDataServerTypes.dst_HANADB
        End Function

        ''' <summary>Appends a line to the log file of the local settings folder.</summary>
        Public Shared Sub AddLog(pMessage As String, Optional pType As Integer = 0)
            Try
                SyncLock LogLock
                    IO.Directory.CreateDirectory(Objets.SettingsDir())
                    IO.File.AppendAllText(IO.Path.Combine(Objets.SettingsDir(), "SBOTools.log"), Format(Now, "yyyy-MM-dd HH:mm:ss") & vbTab & pType & vbTab & If(SBOcomp Is Nothing, "", SBOcomp.UserName) & vbTab & pMessage & vbCrLf)
                End SyncLock
            Catch
            End Try
        End Sub
#End Region

#Region "SQL"
        ''' <summary>First column of the first row as text; "" when there is no row.</summary>
        Public Shared Function GetSelect(pSql As String) As String
            Dim v As Object = StandIn.Db.Scalar(pSql)
            Return If(v Is Nothing OrElse IsDBNull(v), "", v.ToString())
        End Function

        Public Shared Function SQLExec(pSql As String) As Integer
            Return StandIn.Db.Execute(pSql)
        End Function

        Public Shared Function SQL_ObjectExist(pName As String, pType As Sql_Object_Type) As Boolean
            Dim sql As String
            Select Case pType
                Case Sql_Object_Type.SqlTable, Sql_Object_Type.SqlView
                    sql = "SELECT COUNT(*) FROM information_schema.tables WHERE lower(table_name) = lower(?) AND table_type " & If(pType = Sql_Object_Type.SqlView, "=", "<>") & " 'VIEW'"
                Case Else
                    sql = "SELECT COUNT(*) FROM information_schema.routines WHERE lower(routine_name) = lower(?) AND routine_type = '" & If(pType = Sql_Object_Type.SqlSProcedure, "PROCEDURE", "FUNCTION") & "'"
            End Select
            Return CInt(StandIn.Db.Scalar(sql, pName)) > 0
        End Function
#End Region

#Region "Permissions"
        ''' <summary>The user's right on a permission: "F" full, "R" read only, "N" none. A superuser has every right.</summary>
        Public Shared Function HasAuth(pPermissionID As String) As String
            Dim v As Object = StandIn.Db.Scalar("SELECT CASE WHEN U.""SUPERUSER"" = 'Y' THEN 'F' ELSE (SELECT P.""Permission"" FROM USR3 P WHERE P.""UserLink"" = U.""USERID"" AND P.""PermId"" = ?) END FROM OUSR U WHERE U.""USER_CODE"" = ?", pPermissionID, SBOcomp.UserName)
            Return If(v Is Nothing OrElse IsDBNull(v), "N", v.ToString())
        End Function

        ''' <summary>The user's right on a user-defined table (permission named after the table).</summary>
        Public Shared Function HasAuthOnUDT(pTable As String) As String
            Return HasAuth(pTable.TrimStart("@"c))
        End Function
#End Region

#Region "User fields, tables, indexes"
        Private Shared Function FindUDF(pTable As String, pField As String) As DataRow
            Dim dt As DataTable = StandIn.Db.Query("SELECT ""TableID"", ""FieldID"", ""Descr"", ""EditSize"" FROM CUFD WHERE ""TableID"" IN (?, ?) AND ""AliasID"" = ?", pTable, "@" & pTable.TrimStart("@"c), pField)
            Return If(dt.Rows.Count = 0, Nothing, dt.Rows(0))
        End Function

        Public Shared Function UDFExists(pTable As String, pField As String) As Boolean
            Return FindUDF(pTable, pField) IsNot Nothing
        End Function

        Public Shared Function GetFieldID(pTable As String, pField As String) As Integer
            Dim r As DataRow = FindUDF(pTable, pField)
            Return If(r Is Nothing, -1, CInt(r("FieldID")))
        End Function

        Public Shared Function GetUDFDescription(pTable As String, pField As String) As String
            Dim r As DataRow = FindUDF(pTable, pField)
            Return If(r Is Nothing, "", r("Descr").ToString())
        End Function

        Public Shared Function GetUDFSize(pTable As String, pField As String) As Integer
            Dim r As DataRow = FindUDF(pTable, pField)
            Return If(r Is Nothing OrElse IsDBNull(r("EditSize")), 0, CInt(r("EditSize")))
        End Function

        Public Shared Function RenameUDF(pTable As String, pField As String, pDescription As String) As Integer
            Return ChangeUDF(pTable, pField, Sub(o) o.Description = pDescription)
        End Function

        Public Shared Function ResizeUDF(pTable As String, pField As String, pSize As Integer) As Integer
            Return ChangeUDF(pTable, pField, Sub(o) o.EditSize = pSize)
        End Function

        Public Shared Function RemoveUDF(pTable As String, pField As String) As Integer
            Return ChangeUDF(pTable, pField, Nothing)
        End Function

        ' Through the DI API (UserFieldsMD): pChange then Update, or Remove when pChange is Nothing. 0 = ok.
        Private Shared Function ChangeUDF(pTable As String, pField As String, pChange As Action(Of SAPbobsCOM.UserFieldsMD)) As Integer
            Dim r As DataRow = FindUDF(pTable, pField)
            If r Is Nothing Then Return -1
            Dim o As SAPbobsCOM.UserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            If Not o.GetByKey(r("TableID").ToString(), CInt(r("FieldID"))) Then Return -1
            If pChange Is Nothing Then Return o.Remove()
            pChange(o)
            Return o.Update()
        End Function

        Public Shared Function UDTExists(pTable As String) As Boolean
            Return CInt(StandIn.Db.Scalar("SELECT COUNT(*) FROM OUTB WHERE ""TableName"" = ?", pTable.TrimStart("@"c))) > 0
        End Function

        Public Shared Function RemoveUDT(pTable As String) As Integer
            Dim o As SAPbobsCOM.UserTablesMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
            If Not o.GetByKey(pTable.TrimStart("@"c)) Then Return -1
            Return o.Remove()
        End Function

        ' Index names are per schema in the database: the table name makes them unique.
        Private Shared Function IndexName(pTable As String, pIndex As String) As String
            Return pTable.TrimStart("@"c) & "_" & pIndex
        End Function

        Public Shared Function IndexExists(pTable As String, pIndex As String) As Boolean
            ' This stub looks up the index in PostgreSQL's pg_indexes catalog. A SAP Business One
            ' database runs on SQL Server or SAP HANA, neither of which has this catalog.
            Return CInt(StandIn.Db.Scalar("SELECT COUNT(*) FROM pg_indexes WHERE lower(tablename) = lower(?) AND lower(indexname) = lower(?)", pTable, IndexName(pTable, pIndex))) > 0
        End Function

        ''' <summary>Index pIndex on the user field pField (alias without "U_") of pTable. 0 = ok.</summary>
        Public Shared Function CreateIndex(pTable As String, pIndex As String, pField As String, pUnique As Boolean) As Integer
            Try
                Dim col As String = If(pField.StartsWith("U_"), pField, "U_" & pField)
                StandIn.Db.Execute("CREATE " & If(pUnique, "UNIQUE ", "") & "INDEX """ & IndexName(pTable, pIndex) & """ ON """ & pTable & """ (""" & col & """)")
                Return 0
            Catch ex As Exception
                AddLog("CreateIndex " & pTable & "." & pIndex & " : " & ex.Message, 0)
                Return -1
            End Try
        End Function
#End Region

#Region "Formatted searches"
        ''' <summary>
        ''' Saved query pQueryName (OUQR) in category pCategory (its ID, or its name: created when missing),
        ''' attached as formatted search (CSHS) to item pItemID / column pColID of form type pFormID, refreshed
        ''' when field pRefreshField changes (none when empty). pOverwrite replaces what exists. 0 = ok.
        ''' </summary>
        Public Shared Function CheckFormatedSearch(pCategory As String, pQueryName As String, pSql As String, pFormID As String, pItemID As String, pColID As String, pRefreshField As String, Optional pOverwrite As Boolean = False) As Integer
            Try
                Dim cat As Object = If(IsNumeric(pCategory), CInt(pCategory), StandIn.Db.Scalar("SELECT ""CategoryId"" FROM OQCN WHERE ""CatName"" = ?", pCategory))
                If cat Is Nothing Then
                    cat = NextKey("OQCN", "CategoryId")
                    StandIn.Db.Execute("INSERT INTO OQCN (""CategoryId"", ""CatName"") VALUES (?, ?)", cat, pCategory)
                End If
                Dim query As Object = StandIn.Db.Scalar("SELECT ""IntrnalKey"" FROM OUQR WHERE ""QCategory"" = ? AND ""QName"" = ?", cat, pQueryName)
                If query Is Nothing Then
                    query = NextKey("OUQR", "IntrnalKey")
                    StandIn.Db.Execute("INSERT INTO OUQR (""IntrnalKey"", ""QCategory"", ""QName"", ""QString"", ""QType"") VALUES (?, ?, ?, ?, 'W')", query, cat, pQueryName, pSql)
                ElseIf pOverwrite Then
                    StandIn.Db.Execute("UPDATE OUQR SET ""QString"" = ? WHERE ""IntrnalKey"" = ?", pSql, query)
                End If
                Dim refresh As String = If(String.IsNullOrEmpty(pRefreshField), "N", "Y")
                Dim search As Object = StandIn.Db.Scalar("SELECT ""IndexID"" FROM CSHS WHERE ""FormID"" = ? AND ""ItemID"" = ? AND ""ColID"" = ?", pFormID, pItemID, pColID)
                If search Is Nothing Then
                    StandIn.Db.Execute("INSERT INTO CSHS (""IndexID"", ""FormID"", ""ItemID"", ""ColID"", ""Action"", ""QueryId"", ""Refresh"", ""FieldID"", ""FrceRfrsh"") VALUES (?, ?, ?, ?, '2', ?, ?, ?, 'N')", NextKey("CSHS", "IndexID"), pFormID, pItemID, pColID, query, refresh, If(pRefreshField, ""))
                ElseIf pOverwrite Then
                    StandIn.Db.Execute("UPDATE CSHS SET ""Action"" = '2', ""QueryId"" = ?, ""Refresh"" = ?, ""FieldID"" = ? WHERE ""IndexID"" = ?", query, refresh, If(pRefreshField, ""), search)
                End If
                Return 0
            Catch ex As Exception
                AddLog("CheckFormatedSearch " & pQueryName & " : " & ex.Message, 0)
                Return -1
            End Try
        End Function

        Private Shared Function NextKey(pTable As String, pColumn As String) As Integer
            Return CInt(StandIn.Db.Scalar("SELECT COALESCE(MAX(""" & pColumn & """), 0) + 1 FROM " & pTable))
        End Function
#End Region

#Region "Forms, status bar"
        ''' <summary>The form description of a .srf file, without its XML declaration (often not the file's real encoding) and comments.</summary>
        Public Shared Function LoadAndCleanSRF(pPath As String) As XmlDocument
            Dim doc As New XmlDocument()
            doc.LoadXml(Text.RegularExpressions.Regex.Replace(IO.File.ReadAllText(Objets.LocalPath(pPath)), "^\s*<\?xml[^>]*\?>", ""))
            For Each n As XmlNode In doc.SelectNodes("//comment()").Cast(Of XmlNode)().ToList()
                n.ParentNode.RemoveChild(n)
            Next
            Return doc
        End Function

        Private Shared Function FormSection(pForm As SAPbouiCOM.Form, pKey As String) As String
            Return "Form." & SBOcomp.UserName & "." & pForm.TypeEx & pKey
        End Function

        ''' <summary>Puts back the size (and position) of the form saved for this user and form type.</summary>
        Public Shared Sub FormLoadSettings(pApp As String, pFormUID As String, Optional pSize As Boolean = True, Optional pPosition As Boolean = True, Optional pKey As String = "")
            Dim f As SAPbouiCOM.Form = SBOforms.Item(pFormUID)
            Dim sec As String = FormSection(f, pKey)
            Dim v As Func(Of String, Integer) = Function(k) CInt(Val(Objets.LocalGetSetting(pApp, sec, k, "-1")))
            If pPosition AndAlso v("Left") >= 0 Then
                f.Left = v("Left")
                f.Top = v("Top")
            End If
            If pSize AndAlso v("Width") > 0 Then
                f.Width = v("Width")
                f.Height = v("Height")
            End If
        End Sub

        Public Shared Sub FormSaveSettings(pApp As String, pFormUID As String, Optional pSize As Boolean = True, Optional pPosition As Boolean = True, Optional pKey As String = "")
            Dim f As SAPbouiCOM.Form = SBOforms.Item(pFormUID)
            Dim sec As String = FormSection(f, pKey)
            If pPosition Then
                Objets.LocalSaveSetting(pApp, sec, "Left", f.Left.ToString())
                Objets.LocalSaveSetting(pApp, sec, "Top", f.Top.ToString())
            End If
            If pSize Then
                Objets.LocalSaveSetting(pApp, sec, "Width", f.Width.ToString())
                Objets.LocalSaveSetting(pApp, sec, "Height", f.Height.ToString())
            End If
        End Sub

        Public Shared ReadOnly Property SboActiveForm As SAPbouiCOM.Form
            Get
                Return SBOapp.Forms.ActiveForm
            End Get
        End Property

        Public Shared Function FormExists(pFormUID As String) As Boolean
            Try
                Return SBOforms.Item(pFormUID) IsNot Nothing
            Catch
                Return False
            End Try
        End Function

        Public Shared Sub SetStatusBarMessage(pText As String, Optional pTime As SAPbouiCOM.BoMessageTime = SAPbouiCOM.BoMessageTime.bmt_Short, Optional pIsError As Boolean = False)
            SBOapp.SetStatusBarMessage(pText, pTime, pIsError)
        End Sub

        Public Shared Sub StatusBarSetText(pText As String, Optional pTime As SAPbouiCOM.BoMessageTime = SAPbouiCOM.BoMessageTime.bmt_Short, Optional pType As SAPbouiCOM.BoStatusBarMessageType = SAPbouiCOM.BoStatusBarMessageType.smt_None)
            SBOapp.StatusBar.SetText(pText, pTime, pType)
        End Sub
#End Region

#Region "Values"
        Public Shared Sub ClearComboBox(pCombo As SAPbouiCOM.ComboBox)
            While pCombo.ValidValues.Count > 0
                pCombo.ValidValues.Remove(0, SAPbouiCOM.BoSearchKey.psk_Index)
            End While
        End Sub

        ''' <summary>A date as the client's data sources hold it: yyyyMMdd.</summary>
        Public Shared Function Date2Str(pDate As Date) As String
            Return pDate.ToString("yyyyMMdd", Globalization.CultureInfo.InvariantCulture)
        End Function

        Public Shared Function DStr2Date(pDate As String) As Date
            Dim d As Date
            If Date.TryParseExact(pDate, "yyyyMMdd", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, d) Then Return d
            If Date.TryParse(pDate, Globalization.CultureInfo.GetCultureInfo("fr-FR"), Globalization.DateTimeStyles.None, d) Then Return d
            Return Date.MinValue
        End Function

        ' Header table of each document object type.
        Private Const DocTables As String = "13=OINV;14=ORIN;15=ODLN;16=ORDN;17=ORDR;18=OPCH;19=ORPC;20=OPDN;21=ORPD;22=OPOR;23=OQUT;59=OIGN;60=OIGE;67=OWTR;112=ODRF;203=ODPI;204=ODPO;540000006=OPQT;1470000113=OPRQ;234000031=ORRR;234000032=OPRR"

        ''' <summary>The DocEntry of the document of type pObjType (e.g. "17") numbered pDocNum; "" when there is none.</summary>
        Public Shared Function GetObjectKeyFromStrings(pObjType As String, pDocNum As String) As String
            Dim code As String = CLng(Val(pObjType)).ToString() & "="
            Dim entry As String = DocTables.Split(";"c).FirstOrDefault(Function(e) e.StartsWith(code))
            If entry Is Nothing Then Throw New ArgumentException("Type de document inconnu : " & pObjType)
            Dim v As Object = StandIn.Db.Scalar("SELECT ""DocEntry"" FROM " & entry.Substring(code.Length) & " WHERE ""DocNum"" = ?", CInt(Val(pDocNum)))
            Return If(v Is Nothing OrElse IsDBNull(v), "", v.ToString())
        End Function
#End Region

#Region "Grids"
        Public Shared Sub SelectGridRow(pGrid As SAPbouiCOM.Grid, pEvent As SAPbouiCOM.ItemEvent)
            If pEvent.Row < 0 OrElse pEvent.Row >= pGrid.Rows.Count Then Exit Sub
            pGrid.Rows.SelectedRows.Clear()
            pGrid.Rows.SelectedRows.Add(pEvent.Row)
        End Sub

        ''' <summary>Right-justifies the grid columns that hold numbers.</summary>
        Public Shared Sub SetRightJustifiedColumns(pGrid As SAPbouiCOM.Grid)
            For i As Integer = 0 To pGrid.DataTable.Columns.Count - 1
                Select Case pGrid.DataTable.Columns.Item(i).Type
                    Case SAPbouiCOM.BoFieldsType.ft_Integer, SAPbouiCOM.BoFieldsType.ft_ShortNumber, SAPbouiCOM.BoFieldsType.ft_Float, SAPbouiCOM.BoFieldsType.ft_Price, SAPbouiCOM.BoFieldsType.ft_Quantity,
                         SAPbouiCOM.BoFieldsType.ft_Rate, SAPbouiCOM.BoFieldsType.ft_Percent, SAPbouiCOM.BoFieldsType.ft_Sum, SAPbouiCOM.BoFieldsType.ft_Measure
                        pGrid.Columns.Item(i).RightJustified = True
                End Select
            Next
        End Sub
#End Region

#Region "Transactions"
        Public Shared Sub StartTransaction(Optional pMessage As String = "")
            If Not SBOcomp.InTransaction Then SBOcomp.StartTransaction()
            If pMessage <> "" Then SetStatusBarMessage(pMessage)
        End Sub

        Public Shared ReadOnly Property InTransaction As Boolean
            Get
                Return SBOcomp.InTransaction
            End Get
        End Property

        ''' <summary>Ends the open transaction (tried again up to pTries times when pRetry); pShowMessage shows pMessage after a rollback.</summary>
        Public Shared Sub EndTransaction(pOption As SAPbobsCOM.BoWfTransOpt, Optional pRetry As Boolean = False, Optional pTries As Integer = 1, Optional pShowMessage As Boolean = False, Optional pMessage As String = "")
            If Not SBOcomp.InTransaction Then Exit Sub
            For attempt As Integer = 1 To If(pRetry, Math.Max(1, pTries), 1)
                Try
                    SBOcomp.EndTransaction(pOption)
                    Exit For
                Catch When attempt < pTries AndAlso pRetry
                    Threading.Thread.Sleep(200)
                End Try
            Next
            If pShowMessage AndAlso pOption = SAPbobsCOM.BoWfTransOpt.wf_RollBack AndAlso pMessage <> "" Then SetStatusBarMessage(pMessage, SAPbouiCOM.BoMessageTime.bmt_Short, True)
        End Sub
#End Region

        Public Class UI
            Public Class Menus
                ''' <summary>The menu pUID of pMenus, added when missing, with the given caption and states.</summary>
                Public Shared Function Add(pMenus As SAPbouiCOM.Menus, pUID As String, pCaption As String, pType As SAPbouiCOM.BoMenuType, pPosition As Integer, pEnabled As Boolean, pChecked As Boolean, pImage As String) As SAPbouiCOM.MenuItem
                    Dim m As SAPbouiCOM.MenuItem = If(pMenus.Exists(pUID), pMenus.Item(pUID), pMenus.Add(pUID, pCaption, pType, pPosition))
                    m.String = pCaption
                    m.Enabled = pEnabled
                    m.Checked = pChecked
                    If pImage <> "" Then m.Image = pImage
                    Return m
                End Function

                Public Shared Sub Enable(pMenus As SAPbouiCOM.Menus, pUID As String, pEnabled As Boolean, Optional pSubMenus As Boolean = False)
                    If Not pMenus.Exists(pUID) Then Exit Sub
                    Dim m As SAPbouiCOM.MenuItem = pMenus.Item(pUID)
                    m.Enabled = pEnabled
                    If pSubMenus Then
                        For i As Integer = 0 To m.SubMenus.Count - 1
                            m.SubMenus.Item(i).Enabled = pEnabled
                        Next
                    End If
                End Sub

                Public Shared Sub RemoveIfExists(pMenus As SAPbouiCOM.Menus, pUID As String)
                    If pMenus.Exists(pUID) Then pMenus.RemoveEx(pUID)
                End Sub
            End Class

            Public Class Grid
                Public Shared Sub EditableAllColumns(pGrid As SAPbouiCOM.Grid, pEditable As Boolean)
                    For i As Integer = 0 To pGrid.Columns.Count - 1
                        pGrid.Columns.Item(i).Editable = pEditable
                    Next
                End Sub

                ''' <summary>The row itself when it is a leaf of the collapsed grid, else the first leaf below it.</summary>
                Public Shared Function GetLeafOfRow(pGrid As SAPbouiCOM.Grid, pRow As Integer) As Integer
                    While pRow < pGrid.Rows.Count - 1 AndAlso Not pGrid.Rows.IsLeaf(pRow)
                        pRow += 1
                    End While
                    Return pRow
                End Function
            End Class

            Public Class ComboBox
                ''' <summary>Replaces the valid values of combo pItemUID of form pFormUID by the rows of pSql.</summary>
                Public Shared Sub LoadValidValuesByXML(pFormUID As String, pItemUID As String, pSql As String, Optional pAddEmpty As Boolean = False)
                    LoadValidValuesByInLine(SBOforms.Item(pFormUID).Items.Item(pItemUID).Specific, pSql, pAddEmpty)
                End Sub

                ''' <summary>Valid values from a query: first column the value, second (if any) the description.</summary>
                Public Shared Sub LoadValidValuesByInLine(pCombo As SAPbouiCOM.ComboBox, pSql As String, Optional pAddEmpty As Boolean = False)
                    ClearComboBox(pCombo)
                    If pAddEmpty Then pCombo.ValidValues.Add("", "")
                    Dim dt As DataTable = StandIn.Db.Query(pSql)
                    For Each r As DataRow In dt.Rows
                        pCombo.ValidValues.Add(r(0).ToString(), r(If(dt.Columns.Count > 1, 1, 0)).ToString())
                    Next
                End Sub
            End Class
        End Class

        Public Class DI
            ''' <summary>Copies the user fields of one DI object (document, line, expense) to another; with pIgnoreErrors the fields the
            ''' target refuses are skipped and a value the caller already set on the target (not empty) is kept.</summary>
            Public Shared Sub UserFieldsCopy(pSource As Object, pTarget As Object, Optional pIgnoreErrors As Boolean = False)
                Dim fields As Object = pSource.UserFields.Fields
                For i As Integer = 0 To fields.Count - 1
                    Try
                        Dim target As Object = pTarget.UserFields.Fields.Item(fields.Item(i).Name)
                        If pIgnoreErrors AndAlso Not Equals(target.Value, SAPbobsCOM.Recordset.DIValue(Nothing, target.Value.GetType)) Then Continue For
                        target.Value = fields.Item(i).Value
                    Catch When pIgnoreErrors
                    End Try
                Next
            End Sub

            ''' <summary>Hands out business objects of a company (the connected one by default) and releases them all on Dispose.</summary>
            Public Class BusinessObjectManager
                Implements IDisposable
                Private ReadOnly Company As SAPbobsCOM.Company
                Private ReadOnly Objects As New List(Of Object)

                Public Sub New(pCompany As SAPbobsCOM.Company)
                    Company = If(pCompany, SBOcomp)
                End Sub

                Public Function GetBusinessObject(pType As SAPbobsCOM.BoObjectTypes) As Object
                    Dim o As Object = Company.GetBusinessObject(pType)
                    Objects.Add(o)
                    Return o
                End Function

                Public Sub Dispose() Implements IDisposable.Dispose
                    For Each o As Object In Objects
                        TryCast(o, IDisposable)?.Dispose()
                    Next
                    Objects.Clear()
                End Sub
            End Class
        End Class
    End Class
End Namespace
