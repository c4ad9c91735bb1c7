' Creates an SAP Business One activity (Contacts object) tied to the purchase order open in a
' form. It reads the order by document number and series and requires a dossier on it. It asks
' before adding a second activity for the same document entry, then fills partner, contact,
' dossier, ship-to address and the current user's rate, and adds it. On success it opens a form
' and, when its type is "651", searches it for the new key so the created record shows.
Imports IXVINOR_SBOClass

Public Class frmCommandeAchat
    Public Shared Sub CreateActivity(pFormUID As String)
        Dim oForm As SAPbouiCOM.Form
        oForm = SBOforms.Item(pFormUID)
        ' OK mode means the form holds no unsaved edits, so the values read from it match the
        ' stored order.
        If oForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
            SBOapp.MessageBox("Mode ok requis")
            Exit Sub
        End If


        Dim oRs As SAPbobsCOM.Recordset
        oRs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim oContacts As SAPbobsCOM.Contacts


        'pour résoudre problème avec article sorti de réception
        oRs.DoQuery("Select POR1.""DocEntry"", POR1.""U_IXVINOR_Dossier"", POR1.""LineStatus"",OPOR.""DocDueDate"" from POR1 inner join OPOR on POR1.""DocEntry""=OPOR.""DocEntry"" where ""DocNum""=" & CType(oForm.Items.Item("8").Specific, SAPbouiCOM.EditText).Value & " and ""Series""=" & oForm.DataSources.DBDataSources.Item("OPOR").GetValue("Series", 0) & " group by POR1.""DocEntry"", POR1.""U_IXVINOR_Dossier"", POR1.""LineStatus"",OPOR.""DocDueDate""")
        ' Only the first grouped row is checked: an empty dossier there rejects the order even if
        ' other lines have one. With no matching order the form closes without a message.
        If oRs.EoF OrElse oRs.Fields.Item(1).Value.ToString.Length = 0 Then
            oForm.Close()
            If Not oRs.EoF Then
                SBOapp.MessageBox("Action Impossible : La commande n'a pas de dossier associé")
            End If
        Else
            oContacts = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oContacts)
            oContacts.Activity = SAPbobsCOM.BoActivities.cn_Other
            ' The document entry comes from field 0 and the recontact date from the order's due
            ' date in field 3.
            oContacts.DocEntry = oRs.Fields.Item(0).Value.ToString
            oContacts.DocType = 22
            oContacts.Recontact = CDate(oRs.Fields.Item(3).Value)
            ' oRs is reused here, which drops the order rows; the values needed from them are
            ' already copied.
            oRs.DoQuery("Select '1' from OCLG where ""DocType""='22' and ""DocEntry""='" & oContacts.DocEntry.Replace("'", "''") & "'")
            ' MessageBox returns 1 for "Oui". The prompt only appears when an activity already
            ' points at this purchase order.
            If oRs.EoF OrElse SBOapp.MessageBox("Une activité a déjà été créée pour cette commande, voulez-vous en créer une autre?", , "Oui", "Non") = 1 Then
                oContacts.CardCode = CType(oForm.Items.Item("4").Specific, SAPbouiCOM.EditText).Value.ToString
                ' CInt expects a numeric contact code in the order's header.
                oContacts.ContactPersonCode = CInt(oForm.DataSources.DBDataSources.Item("OPOR").GetValue("CntctCode", 0))

                oContacts.UserFields.Fields.Item("U_IXVINOR_Dossier").Value = oForm.DataSources.DBDataSources.Item("OPOR").GetValue("U_IXVINOR_Dossier", 0)

                ' Any failure in the address lookup is swallowed, so the activity is still added,
                ' just without an address.
                Try

                    ' Both the address name and the card code come from the dossier row; only a
                    ' ship-to ('S') address matches.
                    oRs.DoQuery("Select * from CRD1 where ""Address""=(select ""U_CodeAdresse"" from ""@IXVINOR_DOSSIER"" where Code='" & oForm.DataSources.DBDataSources.Item("OPOR").GetValue("U_IXVINOR_Dossier", 0).Replace("'", "''") & "') and ""CardCode""=(select ""U_CardCode"" from ""@IXVINOR_DOSSIER"" where ""Code""='" & oForm.DataSources.DBDataSources.Item("OPOR").GetValue("U_IXVINOR_Dossier", 0).Replace("'", "''") & "') and ""AdresType""='S'")
                    If Not oRs.EoF Then
                        oContacts.Street = oRs.Fields.Item("Street").Value.ToString
                        oContacts.City = oRs.Fields.Item("City").Value.ToString
                        oContacts.Country = oRs.Fields.Item("Country").Value.ToString
                    End If
                Catch

                End Try

                ' The login code maps to OUSR's USERID and then to the employee record; with no
                ' employee the rate stays unset.
                oRs.DoQuery("Select * from OHEM where ""userId""=(select ""USERID"" from OUSR where ""USER_CODE""='" & SBOcomp.UserName.Replace("'", "''") & "')")
                If Not oRs.EoF Then
                    oContacts.UserFields.Fields.Item("U_IXVINOR_Taux").Value = oRs.Fields.Item("U_IXVINOR_Taux").Value.ToString
                End If

                ' Add returns nonzero on failure, and the error text is read right after it,
                ' before any other API call.
                If oContacts.Add <> 0 Then
                    SBOapp.MessageBox("La création de l'activité a échoué : " & SBOcomp.GetLastErrorDescription)
                Else
                    SBOapp.ActivateMenuItem("2563")

                    If SBOTools.SboActiveForm.TypeEx = "651" Then
                        SBOTools.SboActiveForm.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE
                        ' GetNewObjectKey gives the key of the activity just added; the click on
                        ' item "1" runs the search in find mode.
                        CType(SBOTools.SboActiveForm.Items.Item("5").Specific, SAPbouiCOM.EditText).Value = SBOcomp.GetNewObjectKey
                        SBOTools.SboActiveForm.Items.Item("1").Click()
                    End If

                End If
            End If
        End If
    End Sub


End Class
