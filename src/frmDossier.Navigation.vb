' Moves the dossier form between records and fills its contact list and end date, all through the
' form's user data sources. Navigate asks the database which dossier code comes before or after
' the one held in CodeDos, or which is the lowest or highest, and loads it with LoadDossier.
' LoadContacts rebuilds the cContact combo from the customer in CodeCli and keeps the chosen
' contact when it can. SetEndDate fills an empty FinDos. Shared_LoadSuivi lets code without the
' form instance reach LoadSuivi through its form UID.
#Region "Imports"

Imports System.Collections.Generic
Imports SAPbobsCOM
Imports SAPbouiCOM
Imports Microsoft.VisualBasic.DateAndTime
Imports IXVINOR_SBOClass
Imports IXVINOR_ClassLib
#End Region


Partial Public Class frmDossier
    Inherits FormClassBase


#Region "PARTIE FENETRE"

    ''' <summary>
    ''' Picks the target code with one SQL aggregate per menu UID, then reloads the form only when
    ''' that code differs from the current one.
    ''' </summary>
    Private Sub Navigate(ByVal pMenuUID As String)
        Try



            Dim oRecSet As SAPbobsCOM.Recordset
            oRecSet = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            Select Case pMenuUID
                Case "1291"
                    ' Only records whose U_Service matches the user's department count, unless
                    ' U_IXVINOR_AllDossier is 'Y'. Quotes in the name are doubled for the SQL
                    ' literal.
                    oRecSet.DoQuery("select max(""Code"")  from ""@IXVINOR_DOSSIER"" inner join OUSR on OUSR.""USER_CODE""='" & Replace(SBOcomp.UserName, "'", "''") & "' where (OUSR.""Department""=""@IXVINOR_DOSSIER"".""U_Service"" or OUSR.""U_IXVINOR_AllDossier""='Y')")
                Case "1289"
                    ' Takes the highest code below the current one. When CodeDos is empty the
                    ' length test is true, so this returns the overall highest code. LENGTH is
                    ' used when SBOTools.IsB1HVersion is true, and LEN otherwise.
                    oRecSet.DoQuery("select Max(""Code"")  from ""@IXVINOR_DOSSIER"" inner join OUSR on OUSR.""USER_CODE""='" & Replace(SBOcomp.UserName, "'", "''") & "' where (OUSR.""Department""=""@IXVINOR_DOSSIER"".""U_Service"" or OUSR.""U_IXVINOR_AllDossier""='Y')and (""Code""<'" & Replace(SboUserDataSources.Item("CodeDos").ValueEx, "'", "''") & "' or " & IIf(SBOTools.IsB1HVersion, "LENGTH", "LEN") & "('" & Replace(SboUserDataSources.Item("CodeDos").ValueEx, "'", "''") & "')=0)")
                Case "1288"
                    ' Mirror of the case above: it takes the lowest code above the current one, or
                    ' the overall lowest when CodeDos is empty.
                    oRecSet.DoQuery("select min(""Code"")  from ""@IXVINOR_DOSSIER"" inner join OUSR on OUSR.""USER_CODE""='" & Replace(SBOcomp.UserName, "'", "''") & "' where (OUSR.""Department""=""@IXVINOR_DOSSIER"".""U_Service"" or OUSR.""U_IXVINOR_AllDossier""='Y') and (""Code"">'" & Replace(SboUserDataSources.Item("CodeDos").ValueEx, "'", "''") & "' or " & IIf(SBOTools.IsB1HVersion, "LENGTH", "LEN") & "('" & Replace(SboUserDataSources.Item("CodeDos").ValueEx, "'", "''") & "')=0)")

                Case "1290"

                    oRecSet.DoQuery("select min(""Code"")  from ""@IXVINOR_DOSSIER"" inner join OUSR on OUSR.""USER_CODE""='" & Replace(SBOcomp.UserName, "'", "''") & "' where (OUSR.""Department""=""@IXVINOR_DOSSIER"".""U_Service"" or OUSR.""U_IXVINOR_AllDossier""='Y')")


            End Select

            ' An empty result, or the code already shown, leaves the form as it is.
            If Not oRecSet.EoF _
            AndAlso oRecSet.Fields.Item(0).Value.ToString.Length > 0 _
            AndAlso oRecSet.Fields.Item(0).Value.ToString <> SboUserDataSources.Item("CodeDos").ValueEx Then

                If SboForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE OrElse SboForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                    ' Unsaved edits are dropped only when the user answers button 1 ("Oui"). Any
                    ' other answer exits before the form is frozen.
                    If CType(SboFormItems.Item("tCodeDos").Specific, SAPbouiCOM.EditText).Value.ToString.Length > 0 _
                    AndAlso SBOapp.MessageBox("Attention, les données modifié ne seront pas enregistrées. Continuer ?", 1, "Oui", "Non") <> 1 Then
                        Exit Sub
                    End If
                End If


                SboForm.Freeze(True)
                ' The form is switched to find mode before CodeDos is changed and LoadDossier is
                ' called.
                SboForm.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE



                SboFormItems.Item("cManDoss").Enabled = False
                SboFormItems.Item("cManDoss").Visible = False

                SboUserDataSources.Item("CodeDos").ValueEx = oRecSet.Fields.Item(0).Value.ToString

                Call LoadDossier(Nothing, False)

                SboForm.Freeze(False)
            End If

        Catch ex As Exception
            ' The freeze may already be on when an error happens, so it is released here as well.
            SboForm.Freeze(False)
            Call LogError("frmDossier.Navigate", ex, "")
        End Try

    End Sub


    ''' <summary>
    ''' Clears the combo, then refills it with the customer's contacts, using CntctCode as the value
    ''' and Name as the description.
    ''' </summary>
    Private Sub LoadContacts()

        Try
            SboForm.Freeze(True)

            With SboUserDataSources

                ' The current choice is saved first because the data source is blanked next.
                Dim sCodeCont As String = .Item("Contact").ValueEx

                Dim CBContact As SAPbouiCOM.ComboBox = SboFormItems.Item("cContact").Specific
                SboFormItems.Item("cContact").DisplayDesc = True
                Dim dCont As New Hashtable

                .Item("Contact").ValueEx = ""

                Dim cVV As SAPbouiCOM.ValidValues = CBContact.ValidValues
                ' Deleting index 0 until Count is zero empties the list whatever its size.
                While cVV.Count > 0
                    cVV.Remove(0, SAPbouiCOM.BoSearchKey.psk_Index)
                End While

                Dim oRecSet As SAPbobsCOM.Recordset
                Dim sQ As String

                oRecSet = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

                sQ = "SELECT T1.""Name"",  T0.""CntctPrsn"", T1.""CntctCode"" FROM OCRD T0 " & _
                     " INNER JOIN OCPR T1 ON T0.""CardCode"" = T1.""CardCode""" & _
                     " where T0.""CardCode""='" & Objets.StrClean(.Item("CodeCli").ValueEx, False) & "' "
                oRecSet.DoQuery(sQ)

                While Not oRecSet.EoF
                    cVV.Add(oRecSet.Fields.Item(2).Value.ToString, oRecSet.Fields.Item(0).Value.ToString)
                    dCont.Add(oRecSet.Fields.Item(2).Value.ToString, oRecSet.Fields.Item(0).Value.ToString)

                    ' Only when no contact was chosen before, the contact whose Name equals the
                    ' customer's CntctPrsn becomes the default.
                    If sCodeCont = "" AndAlso oRecSet.Fields.Item(0).Value.ToString = oRecSet.Fields.Item(1).Value.ToString Then
                        .Item("Contact").ValueEx = oRecSet.Fields.Item(2).Value.ToString
                    End If

                    oRecSet.MoveNext()
                End While

                ' A saved code is put back only if it belongs to this customer. For example, a
                ' saved "12" that is missing from the new list leaves Contact empty.
                If sCodeCont <> "" AndAlso dCont.ContainsKey(sCodeCont) Then
                    .Item("Contact").ValueEx = sCodeCont
                End If

                cVV = Nothing

            End With


        Catch ex As Exception
            Call LogError("FrmDossier.LoadContacts", ex, "")
        End Try

        ' Sits outside the Try block, so the form is unfrozen even after a logged error.
        SboForm.Freeze(False)

    End Sub

    Private Sub SetEndDate()
        ' Sets today's date as yyyyMMdd only when no end date is present, so an existing date is
        ' never overwritten.
        If SboUserDataSources.Item("FinDos").ValueEx = "" Then
            SboUserDataSources.Item("FinDos").ValueEx = Format(DateAndTime.Now(), "yyyyMMdd")
        End If
    End Sub

#End Region


    Public Shared Sub Shared_LoadSuivi(ByVal pformUid As String, ByVal sCodeTache As String)
        ' A UID that is not in ColForms is ignored silently. DirectCast throws if the stored form
        ' is not a frmDossier.
        If ColForms.ContainsKey(pformUid) Then
            DirectCast(ColForms(pformUid), frmDossier).LoadSuivi(sCodeTache)
        End If
    End Sub


End Class
