Partial Class frmAskForParams

    ''' <summary>
    ''' Width of the prompt: labels (120) and fields (120) from the left edge of Select0, then the
    ''' print button beside the first field. The height is made again from the parameter rows.
    ''' </summary>
    Private Shared Width_for_Calc As Integer = 370
    Private Shared Height_for_Calc As Integer = 80

    ''' <summary>
    ''' Batch XML of an empty prompt: the hidden item Select0 gives the left edge and the base UID of
    ''' the parameter fields, bImprime prints, and the user data source RPT holds the report file.
    ''' </summary>
    Private Shared Function CreateFormFP_XML(ByVal formType As String, ByVal formUID As String, ByVal width As Double, ByVal height As Integer, ByVal title As String) As String
        Dim sItem As String = "<item uid=""{0}"" type=""{1}"" left=""{2}"" top=""8"" width=""{3}"" height=""{4}"" visible=""{5}"" enabled=""1"" from_pane=""0"" to_pane=""0"" disp_desc=""0"" right_just=""0"" description="""" linkto="""" forecolor=""-1"" backcolor=""-1"" text_style=""0"" font_size=""-1"" supp_zeros=""0"" AffectsFormMode=""1""><AutoManagedAttribute/><specific caption=""{6}""/></item>"
        Return "<Application><forms><action type=""add"">" & _
            "<form appformnumber=""" & Security.SecurityElement.Escape(formType) & """ FormType=""" & Security.SecurityElement.Escape(formType) & """ type=""0"" BorderStyle=""0"" uid=""" & formUID & """ title=""" & Security.SecurityElement.Escape(title) & """ visible=""1"" default_button=""bImprime"" pane=""0"" color=""0"" left=""300"" top=""100"" width=""" & CInt(width) & """ height=""" & height & """ client_width=""" & CInt(width) - 10 & """ client_height=""" & height - 30 & """ AutoManaged=""0"" SupportedModes=""15"" ObjectType="""">" & _
            "<datasources><dbdatasources><action type=""add""/></dbdatasources><userdatasources><action type=""add""><datasource uid=""RPT"" type=""9"" size=""254""/></action></userdatasources></datasources>" & _
            "<Menus/><items><action type=""add"">" & _
            String.Format(sItem, "Select0", 8, 8, 120, 14, 0, "") & _
            String.Format(sItem, "bImprime", 4, CInt(width) - 82, 65, 19, 1, "Imprimer") & _
            "</action></items><DataBrowser/><Settings Enabled=""0"" MatrixUID="""" EnableRowFormat=""1""/></form></action></forms></Application>"
    End Function

    ''' <summary>
    ''' The prompt's form type is made of the company, the user and the report, so no filter file
    ''' can name it: it is added to the item-press filter of the add-on when the prompt opens.
    ''' </summary>
    Private Shared Sub ListenItemPressed(ByVal formType As String)
        Dim oFilters As SAPbouiCOM.EventFilters = SBOapp.GetFilter
        For i As Integer = 0 To oFilters.Count - 1
            If oFilters.Item(i).EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED Then oFilters.Item(i).AddEx(formType)
        Next
        SBOapp.SetFilter(oFilters)
    End Sub

End Class
