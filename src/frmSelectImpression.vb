' Offers the print layouts available for the calling form and passes the chosen one to
' ClsImpressions.FrmParamEtat_load. The constructor first asks SD_One_Tools for a report bound to
' the caller's form type. If one is found it goes straight to the parameter form and shows no
' dialog; otherwise it loads the SRF under a unique UID and lists only the reports whose file
' exists in the configured report folder. The shared ItemEvent, which has no Handles clause,
' passes after-action events to the instance whose FormUID matches, where printing or
' double-clicking prints the selected row and closes the dialog.
Option Strict Off
Option Explicit On
Imports SAPbobsCOM
Imports SAPbouiCOM

Public Class frmSelectImpression

    Public FormUID As String
    Private ParentFormUID As String
    Private ParentDossier As String  'Code du dossier associé au formulaire appelant


    ''' <summary>
    ''' Every instance is added without a key, including those that opened no dialog and so have no
    ''' FormUID.
    ''' </summary>
    Private Shared colForms As New Collection
    Private Shared IXVINOR_SelectImp As Integer = 0


    'Variables qui vont contenir les Ctrl et UIDs
    Private SBOForm As SAPbouiCOM.Form
    'Variables qui vont Contenir les controles
    Private Zegrid As SAPbouiCOM.Grid
    Public Shared Sub frmSelectImpression_load(ByVal pformUid As String)


        colForms.Add(New frmSelectImpression(pformUid))


    End Sub

    ''' <summary>
    ''' Scans every stored instance; those created on the direct-report path never match because
    ''' their FormUID is empty.
    ''' </summary>
    Public Shared Sub ItemEvent(ByVal pformUID As String, ByVal pEvent As SAPbouiCOM.ItemEvent, ByRef pbubbleEvent As Boolean)
        If pEvent.BeforeAction = False Then


            Dim g As frmSelectImpression
            For Each g In colForms
                If g.FormUID = pformUID Then
                    g.DoItemEvent(pEvent)
                End If
            Next

        End If


    End Sub

    Private Sub New(ByVal pformUid As String)
        Dim Oxml As Xml.XmlDocument = New Xml.XmlDocument
        Dim RepName As String = ""
        Dim CheminRPT As String
        Dim Nblignes As Integer
        Try


            ParentFormUID = pformUid
            ' A case code is passed on only when the caller is an IXVINOR_Dossier form; for any
            ' other caller the parameter form receives Nothing.
            If SBOforms.Item(pformUid).TypeEx = "IXVINOR_Dossier" Then
                ParentDossier = SBOforms.Item(pformUid).DataSources.UserDataSources.Item("CodeDos").ValueEx
            Else
                ParentDossier = Nothing
            End If


            Dim Rapport As SD_One_Tools.clsSDImpr = SD_One_Tools.clsSDImpr.GetSDImprWithFormTypeEx(SBOforms.Item(ParentFormUID).TypeEx, True)

            If Not Rapport Is Nothing Then


                Call ClsImpressions.FrmParamEtat_load(Rapport.RptFile, Rapport.ParamFile, Rapport.MenuName, ParentDossier)
                ' Leaving here keeps FormUID, SBOForm and Zegrid unset, since no dialog is opened
                ' on this path.
                Exit Sub
            Else
                ' The counter gives each dialog its own UID (IXVINOR_SelImp0, IXVINOR_SelImp1,
                ' ...). The UID is written into the SRF before loading, so several dialogs can be
                ' open at once.
                FormUID = "IXVINOR_SelImp" & IXVINOR_SelectImp.ToString()
                IXVINOR_SelectImp += 1

                Oxml = IXVINOR_SBOClass.SBOTools.LoadAndCleanSRF(AppPath & "frmSelectImpr.srf")
                Oxml.SelectSingleNode("/Application/forms/action/form/@uid").Value = FormUID
                SBOapp.LoadBatchActions(Oxml.InnerXml)

                SBOforms.Item(FormUID).EnableMenu("1292", False) 'Ajouter une ligne
                SBOforms.Item(FormUID).EnableMenu("1293", False) 'supprimer une ligne
                SBOforms.Item(FormUID).EnableMenu("1281", False) 'chercher un enregistrement
                SBOforms.Item(FormUID).EnableMenu("1291", False) 'Enreg dernier
                SBOforms.Item(FormUID).EnableMenu("1282", False) 'Nouvel enr
                SBOforms.Item(FormUID).EnableMenu("1289", False) 'Enreg Preced
                SBOforms.Item(FormUID).EnableMenu("1290", False) 'Enreg premier
                SBOforms.Item(FormUID).EnableMenu("1288", False) 'Enreg Suivant

                SBOForm = SBOforms.Item(FormUID)
                CheminRPT = SD_One_Tools.clsParamGeneraux.CheminRPT
                RepName = ""
                ' An empty report folder leaves RepName empty, and the loop below then removes
                ' every row.
                If CheminRPT <> "" Then
                    RepName = CheminRPT
                End If

                Zegrid = SBOForm.Items.Item("ZeGrid").Specific

                SD_One_Tools.clsSDImpr.SDImpressionsToGridSAP(Zegrid, SBOforms.Item(pformUid).TypeEx)


                ' Suppression des lignes ou le template n'existe pas
                For Nblignes = Zegrid.DataTable.Rows.Count - 1 To 0 Step -1
                    ' The loop runs backwards so a removal does not shift rows not yet checked.
                    ' With rows 0 to 2 and row 1 removed, a forward loop would move row 2 into
                    ' index 1 and skip it.
                    If RepName = "" OrElse Not IO.File.Exists(RepName & "\" & Zegrid.DataTable.GetValue("Nom Fichier", Nblignes)) Then
                        ' Pas de Repertoire parametre ou template suporimé pas d'edition. Dommage
                        Zegrid.DataTable.Rows.Remove(Nblignes)
                    End If
                Next

                ' The first two columns are hidden and the third is shown read-only; automatic
                ' selection lets the user pick a single row.
                Zegrid.Columns.Item(0).Visible = False
                Zegrid.Columns.Item(1).Visible = False
                Zegrid.Columns.Item(2).Editable = False
                Zegrid.SelectionMode = BoMatrixSelect.ms_Auto


            End If

        Catch ex As Exception
            LogError("frmSelectImpression.New", ex, "")

        End Try

    End Sub

    Private Sub DoItemEvent(ByVal pevent As SAPbouiCOM.ItemEvent)

        If pevent.EventType = BoEventTypes.et_ITEM_PRESSED Then
            If pevent.ItemUID = "bImprime" Then
                ' Without a selection, a message is shown and the dialog stays open.
                If Zegrid.Rows.SelectedRows.Count > 0 Then
                    Print()
                    SBOForm.Close()
                Else
                    SBOapp.MessageBox("Veuillez sélectionner une impression.")
                End If
            End If
        End If

        If pevent.EventType = BoEventTypes.et_DOUBLE_CLICK Then
            If pevent.ItemUID = "ZeGrid" Then
                ' A negative row, as on a column-header double-click, is ignored.
                If pevent.Row >= 0 Then
                    Zegrid.Rows.SelectedRows.Clear()
                    ' The selection is replaced by the clicked row because Print reads only the
                    ' first selected row.
                    Zegrid.Rows.SelectedRows.Add(pevent.Row)
                    Print()

                    SBOForm.Close()
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Reads the "Code" of the first selected row in row order and builds a clsSDImpr from it. It
    ''' then passes that report's file, parameter file, menu name and the caller's case code to the
    ''' parameter form. Errors are only logged, so the caller still closes the dialog.
    ''' </summary>
    Private Sub Print()
        Dim ParamList As New Hashtable
        Dim Rapport As SD_One_Tools.clsSDImpr
        Try


            SBOforms.Item(ParentFormUID)
            Rapport = New SD_One_Tools.clsSDImpr(Zegrid.DataTable.GetValue("Code", Zegrid.GetDataTableRowIndex(Zegrid.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder))))

            If Not Rapport Is Nothing Then
                ClsImpressions.FrmParamEtat_load(Rapport.RptFile, Rapport.ParamFile, Rapport.MenuName, ParentDossier)

            End If
        Catch ex As Exception
            LogError("frmSelectImpression.Print", ex, "")
        End Try
    End Sub

End Class
