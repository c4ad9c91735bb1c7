' Builds and runs a dialog that asks for report parameters before printing. The constructor
' creates the form from generated XML. It reads a semicolon-separated parameter file for each
' parameter's data type and label, then adds one labelled edit field per parameter, bound to a
' user data source named after it. Each instance is kept in a shared collection, so the shared
' ItemEvent can route events by form UID. On the print button, Print gathers the filled values,
' warns if some are empty, starts the report on an STA thread and closes the form.
Option Explicit On


Imports System
Imports System.IO
Imports System.Text
Imports System.Threading

Imports SAPbobsCOM
Imports SAPbouiCOM
Imports System.Collections


Imports IXVINOR_ClassLib 'Classes générale

Imports IXVINOR_SBOClass 'Classes SAP

Imports IXVINOR_CrystalInterface 'Classe pour gérer les impressions
Imports SD_One_Tools

Class frmAskForParams

    ''' <summary>
    ''' One counter feeds both form UIDs and field UIDs, so the numbers interleave: the first form
    ''' is IXVINOR_FP0 and its two fields are Select01 and Select02, leaving the counter at 3.
    ''' </summary>
    Private Shared IXVINOR_ParamForImp As Integer = 0

    'Suivi des instances des impressions
    Private Shared colForms As New Collection

    Public FormUID As String
    Private ParamList As Hashtable         'liste des paramétres
    ''' <summary>
    ''' Keyed by upper-cased parameter name; each text value is converted to BoDataType with CType
    ''' in the constructor.
    ''' </summary>
    Private ParamDataTypes As Hashtable  'Types des paramètres
    Private SBOForm As SAPbouiCOM.Form
    ''' <summary>
    ''' Passed to the report as CodeDos, but only when not empty.
    ''' </summary>
    Private CodeDossier As String           'Dossier de la fiche appelante, passé en CodeDos

    ''' <summary>
    ''' Adding the instance to colForms is what lets ItemEvent find it later by its FormUID.
    ''' </summary>
    Public Shared Sub frmAskForParams_load(ByVal title As String, ByVal rptFile As String, ByVal paramFile As String, ByVal params As Collection, ByVal paramType As Hashtable, Optional ByVal dossier As String = "")
        colForms.Add(New frmAskForParams(title, rptFile, paramFile, params, paramType, dossier))
    End Sub

    Public Sub New(ByVal title As String, ByVal rptFile As String, ByVal paramFile As String, ByVal params As Collection, ByVal paramType As Hashtable, Optional ByVal dossier As String = "")
        ' The UID takes the counter value before the increment.
        FormUID = "IXVINOR_FP" & IXVINOR_ParamForImp.ToString
        IXVINOR_ParamForImp += 1

        ' The first argument joins company database, user signature and report file name.
        SBOapp.LoadBatchActions(CreateFormFP_XML(SBOcomp.CompanyDB & "_" & SBOcomp.UserSignature & "_" & rptFile, FormUID, CDbl(Width_for_Calc), Height_for_Calc, title))
        SBOForm = SBOforms.Item(FormUID)
        ' Stored on the form so Print can rebuild the report path when the button is pressed.
        SBOForm.DataSources.UserDataSources.Item("RPT").ValueEx = rptFile
        CodeDossier = dossier
        ListenItemPressed(SBOForm.TypeEx)
        'Stockage de la liste des paramétres
        ' Keyed by the UID of each parameter field, with the report parameter name as value.
        ParamList = New Hashtable
        ' Both loaders read the same "name;type;label" file and upper-case the names, so lookups
        ' below must use _param.ToUpper; a name absent from the file yields Nothing.
        ParamDataTypes = LoadParamDataTypes(paramFile)
        Dim ParamLabelList As Hashtable = LoadEtiquettes(paramFile)
        ' Labels sit at the template item's left, edits 150 units to the right, rows 16 apart
        ' starting at 8.
        Dim leftposcombo As Integer = SBOForm.Items.Item("Select0").Left
        Dim leftposedit As Integer = leftposcombo + 150
        Dim toppos As Integer = 8
        Dim BaseName As String = SBOForm.Items.Item("Select0").UniqueID

        ' Two parameters give rows at tops 8 and 24, and the form height ends at 40 + 24 = 64.
        For Each _param As String In params
            Dim newitem As SAPbouiCOM.Item = SBOForm.Items.Add(BaseName & IXVINOR_ParamForImp, SAPbouiCOM.BoFormItemTypes.it_EDIT)
            IXVINOR_ParamForImp += 1
            'STATIC TEXT
            Dim newStatic As SAPbouiCOM.Item = SBOForm.Items.Add("Static" & newitem.UniqueID, SAPbouiCOM.BoFormItemTypes.it_STATIC)
            CType(newStatic.Specific, StaticText).Caption = StrClean(ParamLabelList.Item(_param.ToUpper), False)
            newStatic.Width = 120
            newStatic.Left = leftposcombo
            newStatic.Top = toppos
            'EDIT
            newitem.Left = leftposedit
            newitem.Top = toppos
            newitem.Width = 120
            ' The data source UID is the parameter name; Print reads it back through
            ' DataBind.Alias to pick how to convert the value.
            SBOForm.DataSources.UserDataSources.Add(_param, CType(ParamDataTypes.Item(_param.ToUpper), SAPbouiCOM.BoDataType))
            CType(newitem.Specific, EditText).DataBind.SetBound(True, "", _param)
            ParamList.Add(newitem.UniqueID, _param)

            newitem.DisplayDesc = True

            toppos += 16

            ' Set on every pass, so the last row decides the final height.
            SBOForm.Height = toppos + 24
            ' Focus ends on the last field created.
            SBOForm.ActiveItem = newitem.UniqueID
        Next

    End Sub

    ''' <summary>
    ''' Acts on after-action events only, handing them to each instance whose FormUID matches.
    ''' </summary>
    Public Shared Sub ItemEvent(ByVal pformUID As String, ByVal pEvent As SAPbouiCOM.ItemEvent, ByRef pbubbleEvent As Boolean)
        If Not pEvent.BeforeAction Then
            For Each _Form As frmAskForParams In colForms
                If _Form.FormUID = pformUID Then
                    _Form.Print(pEvent)
                End If
            Next
        End If
    End Sub


    ''' <summary>
    ''' Prints a report without asking for parameters: the path is CheminRPT plus the file name,
    ''' CodeDos is sent only if given, and nothing runs when CheminRPT is empty.
    ''' </summary>
    Private Shared Sub ForcePrint(ByVal pdossier As String, ByVal prptFile As String)
        Try
            Dim ParamList As New Hashtable         'liste des paramétres
            Dim rptFile As String = clsParamGeneraux.CheminRPT
            If rptFile <> "" Then
                If pdossier <> "" Then
                    ParamList.Add("CodeDos", pdossier)
                End If

                Dim Cri As New ClsImpressions
                Cri.Rpt = rptFile & "\" & prptFile
                Cri.Params = ParamList
                Cri.setAllParams = False
                ' The print runs on its own STA thread, so this method returns without waiting for
                ' it.
                Dim myThread As New Thread(AddressOf Cri.Print)
                myThread.SetApartmentState(ApartmentState.STA)
                myThread.Start()
            End If

        Catch ex As Exception
            LogError("frmAskForParams.Print", ex)
        End Try
    End Sub

    Private Sub Print(ByVal pEvent As SAPbouiCOM.ItemEvent)
        Try
            ' Every other event or item is ignored.
            If pEvent.EventType = BoEventTypes.et_ITEM_PRESSED AndAlso pEvent.ItemUID = "bImprime" Then
                Dim _ParamList As New Hashtable         'liste des paramétres
                ' Used only to turn the displayed date text into a date value.
                Dim oBob As SAPbobsCOM.SBObob = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoBridge), SAPbobsCOM.SBObob)
                For Each _Item As SAPbouiCOM.Item In SBOForm.Items
                    ' Skips every item not created as a parameter field, such as the template and
                    ' buttons.
                    If ParamList.ContainsKey(_Item.UniqueID) Then
                        Select Case SBOForm.DataSources.UserDataSources.Item(_Item.Specific.DataBind.Alias).DataType
                            Case BoDataType.dt_SUM
                                ' A zero or empty amount counts as not filled and is omitted.
                                ' Commas become dots for Val, so "12,5" gives 12.5.
                                If Val(CType(_Item.Specific, EditText).Value.Replace(",", ".")) <> 0 Then _ParamList.Add(ParamList(_Item.UniqueID), Val(CType(_Item.Specific, EditText).Value.Replace(",", ".")))
                            Case BoDataType.dt_DATE
                                If CType(_Item.Specific, EditText).String <> "" Then
                                    ' Format_StringToDate returns a recordset; the first field of
                                    ' it holds the converted date.
                                    _ParamList.Add(ParamList(_Item.UniqueID), oBob.Format_StringToDate(CType(_Item.Specific, EditText).String).Fields.Item(0).Value)
                                End If
                            Case BoDataType.dt_SHORT_TEXT
                                If _Item.Type = SAPbouiCOM.BoFormItemTypes.it_EDIT Then
                                    'Traitement saisie libre
                                    If CType(_Item.Specific, EditText).String <> "" Then
                                        _ParamList.Add(ParamList(_Item.UniqueID), CType(_Item.Specific, EditText).Value)
                                    End If
                                Else
                                    If CType(_Item.Specific, ComboBox).Selected IsNot Nothing AndAlso CType(_Item.Specific, ComboBox).Selected.Value <> "" Then
                                        _ParamList.Add(ParamList(_Item.UniqueID), CType(_Item.Specific, ComboBox).Selected.Value)
                                    End If
                                End If
                        End Select
                    End If
                Next
                Dim rptFile As String = clsParamGeneraux.CheminRPT
                If rptFile <> "" Then
                    ' With 3 fields and 2 filled, the counts differ and the message appears;
                    ' answer 1 ("Oui") prints anyway.
                    If ParamList.Count = _ParamList.Count OrElse SBOapp.MessageBox("Attention, tous les paramètres ne sont pas renseigné. l'impression peut ne pas fonctionner. Confirmer?", 1, "Oui", "Non") = 1 Then
                        Dim Cri As New ClsImpressions
                        Cri.Rpt = rptFile & "\" & SBOForm.DataSources.UserDataSources.Item("RPT").ValueEx
                        Cri.Params = _ParamList
                        ' CodeDos is added after the count check, so it never affects the warning.
                        If CodeDossier <> "" Then Cri.Params.Add("CodeDos", CodeDossier)
                        Dim myThread As New Thread(AddressOf Cri.Print)
                        myThread.SetApartmentState(ApartmentState.STA)
                        myThread.Start()
                        ' The form closes as soon as the thread starts, whatever the print's
                        ' outcome.
                        SBOForm.Close()
                    End If
                End If
            End If
        Catch ex As Exception
            LogError("frmAskForParams.Print", ex)
        End Try
    End Sub

    'Traitement de chargement des types des paramètres
    Private Function LoadParamDataTypes(ByVal paramFile As String) As Hashtable
        Dim tmpReturn As New Hashtable
        Dim sr As StreamReader
        Try
            Dim _path As String = clsParamGeneraux.CheminRPT
            If _path <> "" Then
                sr = New StreamReader(_path & "\" & paramFile, Encoding.UTF8)
                Dim line As String = sr.ReadLine
                Dim ParamName As String
                Dim ParamType As String
                While Not line Is Nothing
                    ' Lines without ";" are skipped as non-data lines.
                    If line.Contains(";") Then      'Si la ligne contient des données
                        ' A line with fewer than two fields, or a repeated name, throws here; the
                        ' catch then returns the entries read so far.
                        ParamName = line.Split(";"c)(0).Trim.ToUpper
                        ParamType = line.Split(";"c)(1).Trim
                        tmpReturn.Add(ParamName, ParamType)
                    End If
                    line = sr.ReadLine()
                End While
                'code fin de traitement
                sr.Close()

            End If
        Catch ex As Exception
            ' On error the reader is closed and the partial table returned; an empty CheminRPT
            ' gives an empty table.
            If sr IsNot Nothing Then sr.Close()
        End Try
        Return tmpReturn
    End Function

    'Traitement de chargement des étiquettes
    Private Function LoadEtiquettes(ByVal paramFile As String) As Hashtable
        Dim tmpReturn As New Hashtable
        Dim sr As StreamReader
        Try
            Dim _path As String = clsParamGeneraux.CheminRPT
            If _path <> "" Then
                sr = New StreamReader(_path & "\" & paramFile, Encoding.UTF8)
                Dim line As String = sr.ReadLine
                Dim ParamName As String
                Dim ParamLib As String
                While Not line Is Nothing
                    If line.Contains(";") Then      'Si la ligne contient des données
                        ParamName = line.Split(";"c)(0).Trim.ToUpper
                        ' The label is the third field, so a data line with only two fields ends
                        ' the read at that line.
                        ParamLib = line.Split(";"c)(2).Trim
                        tmpReturn.Add(ParamName, ParamLib)
                    End If
                    line = sr.ReadLine()
                End While
                'code fin de traitement
                sr.Close()

            End If
        Catch ex As Exception
            If sr IsNot Nothing Then sr.Close()
        End Try
        Return tmpReturn
    End Function

End Class
