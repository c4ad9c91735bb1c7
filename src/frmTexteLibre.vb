' Opens a small form where the user edits a free text for a field of another form, and writes the
' text back when an item is pressed. load builds the form from its SRF with a fresh UID and stores
' the calling form, item, column and row in the new form's user data sources. It then fills the
' label and text through remplissage. itemEvent calls save, which uses those stored values to find
' the target. With a column, the text goes into that cell of the caller's grid; without one, it
' goes into the data source bound to the caller's edit text.
Imports IXVINOR_SBOClass
Imports IXVINOR_SBOClass.SBOTools
Imports IXVINOR_SBOClass.SBOObjectTools
Imports IXVINOR_SBOClass.SBOFormTools
Imports SAPbobsCOM
Imports SAPbouiCOM

Public Class frmTexteLibre

    ''' <summary>
    ''' Suffix for form UIDs; each load takes the next number, "IXVINOR_TL0", then "IXVINOR_TL1".
    ''' </summary>
    Private Shared IXVINOR_TexteLibre As Integer = 0

    ''' <summary>
    ''' An empty ColUID means the target is an edit text, and row is then not used.
    ''' </summary>
    Public Shared Sub load(ByVal sFormAppelUID As String, _
                           ByVal itemUID As String, _
                           ByVal ColUID As String, _
                           ByVal row As Integer, _
                           ByVal txt As String)

        Dim modalXML As New Xml.XmlDocument
        Try
            Dim FormID As String = "IXVINOR_TL" & IXVINOR_TexteLibre.ToString
            ' The counter moves on before the form loads, so a failed load still uses up its
            ' number.
            IXVINOR_TexteLibre += 1

            modalXML = SBOTools.LoadAndCleanSRF(AppPath & "frmTexteLibre.srf")
            modalXML.SelectSingleNode("/Application/forms/action/form/@uid").Value = FormID
            If ColUID <> "" Then
                ' For a grid cell, the column name is added to the form title.
                modalXML.SelectSingleNode("/Application/forms/action/form/@title").Value &= " " & ColUID
            End If
            SBOapp.LoadBatchActions(modalXML.InnerXml)

            SBOforms.Item(FormID).DataSources.UserDataSources.Item("FAUID").ValueEx = sFormAppelUID
            SBOforms.Item(FormID).DataSources.UserDataSources.Item("itemUID").ValueEx = itemUID
            SBOforms.Item(FormID).DataSources.UserDataSources.Item("colUID").ValueEx = ColUID
            SBOforms.Item(FormID).DataSources.UserDataSources.Item("row").ValueEx = row
            remplissage(FormID, txt)

        Catch ex As Exception
            SetStatusBarMessage("SD-One : frmTexteLibre.Load : " & ex.Message & _
                                " (Stacktrace=" & ex.StackTrace & ")", BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    Public Shared Sub itemEvent(ByVal sFormUID As String, ByRef pEvent As ItemEvent)

        ' Any item-pressed event on this form, whatever the item, saves the text and closes the
        ' form.
        If pEvent.EventType = BoEventTypes.et_ITEM_PRESSED Then
            save(sFormUID)
            SBOforms.Item(sFormUID).Close()
        End If

    End Sub

    Private Shared Sub remplissage(ByVal sFormUID As String, ByVal txt As String)
        With SBOforms.Item(sFormUID)
            ' The label shows the column name for a grid cell, otherwise a default caption.
            If .DataSources.UserDataSources.Item("colUID").ValueEx <> "" Then
                .Items.Item("sTexte").Specific.Caption = .DataSources.UserDataSources.Item("colUID").ValueEx
            Else
                .Items.Item("sTexte").Specific.Caption = "Texte à saisir"
            End If
            .Items.Item("texte").Specific.String = txt
        End With
    End Sub

    Private Shared Sub save(ByVal sFormUID As String)
        With SBOforms.Item(sFormUID)
            If .DataSources.UserDataSources.Item("colUID").ValueEx <> "" Then
                ' Writes the text into the caller's grid at the stored column and row.
                CType(SBOforms.Item(.DataSources.UserDataSources.Item("FAUID").ValueEx).Items.Item(.DataSources.UserDataSources.Item("itemUID").ValueEx).Specific, Grid).DataTable.SetValue(.DataSources.UserDataSources.Item("colUID").ValueEx, _
                                      .DataSources.UserDataSources.Item("row").ValueEx, _
                                      .Items.Item("texte").Specific.value.ToString)

            Else
                ' The text goes into the user data source the edit text is bound to, found through
                ' DataBind.Alias. The caller form is then refreshed so the control shows it.
                Dim oEdit As EditText = SBOforms.Item(.DataSources.UserDataSources.Item("FAUID").ValueEx).Items.Item(.DataSources.UserDataSources.Item("itemUID").ValueEx).Specific
                SBOforms.Item(.DataSources.UserDataSources.Item("FAUID").ValueEx).DataSources.UserDataSources.Item(oEdit.DataBind.Alias).ValueEx = .Items.Item("texte").Specific.Value.ToString
                SBOforms.Item(.DataSources.UserDataSources.Item("FAUID").ValueEx).Refresh()
            End If
        End With
    End Sub
End Class
