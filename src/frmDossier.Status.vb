' Validates a status picked in the dossier form's status combo against the status stored in
' @IXVINOR_DOSSIER, then either saves it or puts the combo back. The stored status is read first.
' Permission checks then run for cancel, close and user-defined "U" statuses. A transition table
' keyed on the first letter of the old and new status then decides confirmations, the end-date
' field and the form mode. Each path that reaches the transition table ends in SaveDossier, whose
' failure restores the old value, and UpdateFormByStatus runs after every exit from the Try,
' including logged errors.
Imports SAPbouiCOM
Imports IXVINOR_SBOClass
Imports IXVINOR_SBOClass.SBOTools
Imports IXVINOR_ClassLib
Imports SD_One.modSDOne

Partial Public Class frmDossier


    ''' <summary>
    ''' Rejections are done by reselecting a status in the combo rather than by throwing. Once the
    ''' transition table is reached, execution always continues to the save and the form refresh.
    ''' </summary>
    Private Sub StateDossierModifier()

        ' A Static local in an instance method is kept per form instance, so the guard only covers
        ' re-entry on the same form; it is cleared at the very end, after UpdateFormByStatus.
        Static isRunningStateDossierModifier As Boolean = False

        Try
            'Protection against recursive call
            If isRunningStateDossierModifier Then Exit Sub

            ' Set before any combo reselection below, so if a reselection comes back into this
            ' method it returns at once instead of re-running the checks.
            isRunningStateDossierModifier = True

            ' RsLister is reused for several queries in turn (stored status, open quotations, open
            ' documents, generated documents); RsItem only serves the status-authorization lookup.
            Dim RsLister As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Dim RsItem As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' Length is an Integer used as a Boolean here, so an empty code (length 0) skips all
            ' processing; single quotes in the code are doubled before it is put into the SQL
            ' text.
            If SboForm.Mode <> BoFormMode.fm_FIND_MODE AndAlso CType(SboFormItems.Item("tCodeDos").Specific, SAPbouiCOM.EditText).Value.ToString.Length Then
                'Verif existance du dossier dans la base
                RsLister.DoQuery("Select ""U_Status"" from ""@IXVINOR_DOSSIER"" where ""Code""='" & Replace(CType(SboFormItems.Item("tCodeDos").Specific, SAPbouiCOM.EditText).Value, "'", "''") & "'")
                ' Runs on every pass with a non-empty code, before the stored status is checked,
                ' so it also runs when the status has not changed.
                Exec_PrepareListDocDossier(CType(SboFormItems.Item("tCodeDos").Specific, SAPbouiCOM.EditText).Value)
                ' No row means the dossier is not stored yet; nothing is checked or saved then.
                If Not RsLister.EoF Then
                    ' Kept because RsLister is overwritten by later queries; used to restore the
                    ' combo if SaveDossier fails.
                    Dim AncienStatut As String = RsLister.Fields.Item(0).Value.ToString
                    'Si le statut de la liste est inchangé, on ne fait rien
                    If RsLister.Fields.Item(0).Value.ToString = CType(SboFormItems.Item("cStatDos").Specific, SAPbouiCOM.ComboBox).Selected.Value Then
                        ' Exit Try still lets the form refresh and the guard reset below run.
                        Exit Try
                    End If

                    ' HasAuth must return "F" to allow the change; any other value blocks a new
                    ' status beginning with "A", and the combo is set back to the stored value by
                    ' value match.
                    If Not SBOTools.HasAuth("IXVINOR_CancelDos") = "F" AndAlso Left(CType(SboFormItems.Item("cStatDos").Specific, SAPbouiCOM.ComboBox).Selected.Value, 1) = "A" Then
                        SBOTools.SetStatusBarMessage("Vous n'avez pas l'autorisation d'annuler le dossier")
                        CType(SboFormItems.Item("cStatDos").Specific, SAPbouiCOM.ComboBox).SelectExclusive(RsLister.Fields.Item(0).Value.ToString(), BoSearchKey.psk_ByValue)
                        Exit Try
                    End If

                    ' Same rule for new statuses beginning with "C", under their own authorization
                    ' name.
                    If Not SBOTools.HasAuth("IXVINOR_CloseDos") = "F" AndAlso Left(CType(SboFormItems.Item("cStatDos").Specific, SAPbouiCOM.ComboBox).Selected.Value, 1) = "C" Then
                        SBOTools.SetStatusBarMessage("Vous n'avez pas l'autorisation de cloturer le dossier")
                        CType(SboFormItems.Item("cStatDos").Specific, SAPbouiCOM.ComboBox).SelectExclusive(RsLister.Fields.Item(0).Value.ToString(), BoSearchKey.psk_ByValue)
                        Exit Try
                    End If

                    ' Statuses starting with U carry their own authorization name in
                    ' @IXVINOR_DOSSIERSTATUS.
                    If Left(CType(SboFormItems.Item("cStatDos").Specific, SAPbouiCOM.ComboBox).Selected.Value, 1) = "U" Then
                        Dim AccesOk As Boolean

                        ' Combo values for these statuses are "U" followed by the table Code, so
                        ' the key is rebuilt in SQL: a selected value "U5" matches the row whose
                        ' Code is "5". The concatenation operator is || when IsB1HVersion is set
                        ' and + otherwise.
                        RsItem.DoQuery("SELECT ""U_AuthStatus"", ""Name""  from ""@IXVINOR_DOSSIERSTATUS"" where 'U'" + IIf(IsB1HVersion, "||", "+") + _
                                        """Code""='" + Objets.StrClean(CType(SboFormItems.Item("cStatDos").Specific, SAPbouiCOM.ComboBox).Selected.Value, False) + "'")
                        If Not RsItem.EoF Then
                            ' An empty authorization name means the status needs no permission; a
                            ' missing row also lets the change through.
                            If Not RsItem.Fields.Item(0).Value.ToString = "" Then
                                AccesOk = False
                                ' If HasAuth throws, its message is shown and AccesOk stays False,
                                ' so an error denies the change.
                                Try
                                    AccesOk = (SBOTools.HasAuth(RsItem.Fields.Item(0).Value.ToString) = "F")
                                Catch ex As Exception
                                    SetStatusBarMessage(ex.Message)
                                End Try
                                If Not AccesOk Then
                                    SetStatusBarMessage("Vous n'avez pas l'autorisation de changer le statut du dossier en " & CType(SboFormItems.Item("cStatDos").Specific, SAPbouiCOM.ComboBox).Selected.Description)
                                    CType(SboFormItems.Item("cStatDos").Specific, SAPbouiCOM.ComboBox).SelectExclusive(RsLister.Fields.Item(0).Value.ToString(), BoSearchKey.psk_ByValue)
                                    Exit Try
                                End If
                            End If
                        End If
                    End If

                    ' Branches on the first letter of the stored status; each inner Select Case
                    ' branches on the first letter of the newly selected status. Pairs with no
                    ' matching Case go straight on to the save.
                    Select Case Left(RsLister.Fields.Item(0).Value.ToString, 1)
                        ' From W, an open, non-cancelled quotation blocks moving to O or U;
                        ' ordering by date ascending puts the oldest open quotation first, which
                        ' the messages cite.
                        Case "W"
                            'Verif qu'il existe pas deja un devis en cours.
                            RsLister.DoQuery("Select ""DocNum"", ""DocDate"" from OQUT where ""U_IXVINOR_Dossier""='" & Replace(CType(SboFormItems.Item("tCodeDos").Specific, SAPbouiCOM.EditText).Value, "'", "''") & "' and ""DocStatus""='O' and ""CANCELED""='N' order by 2 asc ")

                            Select Case Left(CType(SboFormItems.Item("cStatDos").Specific, SAPbouiCOM.ComboBox).Selected.Value, 1)
                                Case "O", "U"
                                    'Si un devis existe encore, on peut pas remetre le dossier "en cours"
                                    If Not RsLister.EoF Then
                                        ' The combo goes back to W, but execution still reaches
                                        ' SaveDossier below.
                                        SBOapp.MessageBox("Vous ne pouvez pas passer ce dossier ""En cours"". Vous devez pour cela utiliser l'assistant de validation de commande sur le devis n°" & RsLister.Fields.Item(0).Value.ToString & " du " & Format(RsLister.Fields.Item(1).Value, "dd/MM/yyyy"))
                                        CType(SboFormItems.Item("cStatDos").Specific, SAPbouiCOM.ComboBox).SelectExclusive("W")
                                    End If
                                Case "A" 'Annuler
                                    If SBOapp.MessageBox("Annuler un dossier est irréversible. Confirmer?", 1, "Oui", "Non") = 1 Then
                                        ' FinDos gets today's date as an eight-character yyyyMMdd
                                        ' string, and the form is switched to update mode before
                                        ' the save.
                                        SboUserDataSources.Item("FinDos").ValueEx = Format(Now(), "yyyyMMdd")
                                        SboForm.Mode = BoFormMode.fm_UPDATE_MODE
                                    Else
                                        CType(SboFormItems.Item("cStatDos").Specific, SAPbouiCOM.ComboBox).SelectExclusive("W")
                                    End If
                                ' Closing is not blocked here; an open quotation only produces a
                                ' warning before SetEndDate is called.
                                Case "C"
                                    'Si y a un devis en cours, on propose de cloturer manuellement les devis
                                    If Not RsLister.EoF Then
                                        SBOapp.MessageBox("ATTENTION, il existe un devis en cours pour ce dossier, vous devriez également le cloturé. (n°" & RsLister.Fields.Item(0).Value.ToString & " du " & Format(RsLister.Fields.Item(1).Value, "dd/MM/yyyy") & ")")
                                    End If
                                    SetEndDate()
                            End Select
                        ' The open-lines result only feeds the C warning; the A branch replaces it
                        ' with its own query.
                        Case "O", "U"
                            'Verif si le dossier est vide (ne contient aucune saisie)
                            RsLister.DoQuery("Select '1' from ""IXVINOR_SD1_ListeDocs"" where ""U_IXVINOR_Dossier""='" & Replace(CType(SboFormItems.Item("tCodeDos").Specific, SAPbouiCOM.EditText).Value, "'", "''") & "' and ""LineStatus""='O' and ""ObjType"" in(" & SQLFiltre_SalesDocs & "," & SQLFiltre_PurDocs & "," & SQLFiltre_StockDocs & ")")

                            Select Case Left(CType(SboFormItems.Item("cStatDos").Specific, SAPbouiCOM.ComboBox).Selected.Value, 1)
                                Case "W"
                                    SBOapp.MessageBox("Vous ne pouvez pas passer ce dossier ""Non accepté"".")
                                    CType(SboFormItems.Item("cStatDos").Specific, SAPbouiCOM.ComboBox).SelectExclusive("O")

                                Case "C" 'C'est à dire Cloturer
                                    'Si y a des documents en cours, on propose de les cloturer manuellement
                                    If Not RsLister.EoF Then
                                        SBOapp.MessageBox("ATTENTION, il existe des document en cours pour ce dossier, vous devriez également les clôturer.")
                                    End If
                                    SetEndDate()
                                Case "A" 'annuler
                                    If SBOapp.MessageBox("Annuler un dossier est irréversible. Confirmer?", 1, "Oui", "Non") = 1 Then
                                        ' Unlike the open-lines check, this counts any linked
                                        ' document of these object types whatever its line status,
                                        ' and cancellation is refused if even one row exists.
                                        RsLister.DoQuery("Select '1' from ""IXVINOR_SD1_ListeDocs""  where ""U_IXVINOR_Dossier""='" & Replace(CType(SboFormItems.Item("tCodeDos").Specific, SAPbouiCOM.EditText).Value, "'", "''") &
                                        "' and ""ObjType"" in('24','18','204','15','13','203')")
                                        If Not RsLister.EoF Then
                                            SBOapp.MessageBox("Impossible d'annuler ce dossier, des factures et/ou des BL ont été générés")
                                            CType(SboFormItems.Item("cStatDos").Specific, SAPbouiCOM.ComboBox).SelectExclusive("O")
                                        Else
                                            SboUserDataSources.Item("FinDos").ValueEx = Format(Now(), "yyyyMMdd")
                                            SboForm.Mode = BoFormMode.fm_UPDATE_MODE
                                        End If
                                    Else
                                        CType(SboFormItems.Item("cStatDos").Specific, SAPbouiCOM.ComboBox).SelectExclusive("O")
                                    End If
                            End Select
                        ' A closed dossier can be reopened to O or U, which empties the end date;
                        ' going back to W is refused.
                        Case "C"
                            Select Case Left(CType(SboFormItems.Item("cStatDos").Specific, SAPbouiCOM.ComboBox).Selected.Value, 1)
                                Case "W"
                                    SBOapp.MessageBox("Vous ne pouvez pas passer ce dossier ""Non accepté"".")
                                    CType(SboFormItems.Item("cStatDos").Specific, SAPbouiCOM.ComboBox).SelectExclusive("C")
                                    ' After reverting, the form returns to view mode, as for an
                                    ' unchanged closed dossier.
                                    SboForm.Mode = BoFormMode.fm_VIEW_MODE
                                Case "O", "U"
                                    ' Setting ValueEx to Nothing empties the end date when the
                                    ' dossier is reopened.
                                    SboUserDataSources.Item("FinDos").ValueEx = Nothing
                                    SboForm.Mode = BoFormMode.fm_UPDATE_MODE
                                Case "A"
                                    If SBOapp.MessageBox("Annuler un dossier est irréversible. Confirmer?", 1, "Oui", "Non") = 1 Then
                                        RsLister.DoQuery("Select '1' from ""IXVINOR_SD1_ListeDocs""  where ""U_IXVINOR_Dossier""='" & Replace(CType(SboFormItems.Item("tCodeDos").Specific, SAPbouiCOM.EditText).Value, "'", "''") & "' and ""ObjType"" in('24','18','204','15','13','203')")
                                        If Not RsLister.EoF Then
                                            SBOapp.MessageBox("Impossible d'annuler ce dossier, des factures et/ou des BL ont été générés")
                                            CType(SboFormItems.Item("cStatDos").Specific, SAPbouiCOM.ComboBox).SelectExclusive("C")
                                        Else
                                            SboUserDataSources.Item("FinDos").ValueEx = Format(Now(), "yyyyMMdd")
                                            SboForm.Mode = BoFormMode.fm_UPDATE_MODE
                                        End If
                                    Else
                                        CType(SboFormItems.Item("cStatDos").Specific, SAPbouiCOM.ComboBox).SelectExclusive("C")
                                        SboForm.Mode = BoFormMode.fm_VIEW_MODE
                                    End If
                            End Select
                        ' From a cancelled dossier only O or U are accepted, emptying the end
                        ' date; W and C are refused and the form returns to view mode.
                        Case "A"
                            Select Case Left(CType(SboFormItems.Item("cStatDos").Specific, SAPbouiCOM.ComboBox).Selected.Value, 1)
                                Case "W"
                                    SBOapp.MessageBox("Vous ne pouvez pas passer ce dossier ""Non accepté"".")
                                    CType(SboFormItems.Item("cStatDos").Specific, SAPbouiCOM.ComboBox).SelectExclusive("A")
                                    SboForm.Mode = BoFormMode.fm_VIEW_MODE
                                Case "C"
                                    SBOapp.MessageBox("Vous ne pouvez pas passer ce dossier ""Cloturé"".")
                                    CType(SboFormItems.Item("cStatDos").Specific, SAPbouiCOM.ComboBox).SelectExclusive("A")
                                    SboForm.Mode = BoFormMode.fm_VIEW_MODE
                                Case "O", "U"
                                    SboUserDataSources.Item("FinDos").ValueEx = Nothing
                                    SboForm.Mode = BoFormMode.fm_UPDATE_MODE
                            End Select

                    End Select
                    ' Reached by every branch, including those that just reverted the combo; on
                    ' failure the combo is restored to the status read at the start.
                    If Not SaveDossier() Then
                        CType(SboFormItems.Item("cStatDos").Specific, SAPbouiCOM.ComboBox).SelectExclusive(AncienStatut, BoSearchKey.psk_ByValue)
                    End If
                End If
            End If

        Catch ex As Exception
            ' Errors are only logged, not rethrown, so the form refresh and guard reset below
            ' still run.
            LogError("frmDossier.StateDossierModifier", ex, "")
        End Try

        ' Runs after an early Exit Try or a logged error as well, so the form's state follows the
        ' combo's final value.
        UpdateFormByStatus(SboForm)
        ' Cleared only after the refresh, so any re-entry raised while UpdateFormByStatus runs is
        ' also ignored.
        isRunningStateDossierModifier = False
    End Sub
End Class
