' Opens a dialog from an SRF layout and, on its update button, copies each document header's
' U_IXVINOR_Dossier value down to lines of the same document that have none, for the sales,
' purchasing and stock tables the user ticks. Load builds and registers a new form instance.
' ItemEvent reacts after the button press and closes the form only when UpdateDocLines reports
' success. UpdateDocLines builds a French confirmation sentence, asks the user, shows a waiting
' window, then runs SQL per document type. With no dossier code it also blanks headers and lines
' whose header holds RAZ.
Imports System.Xml
Imports IXVINOR_ClassLib.Objets

Public Class frmUpdateLinesDoc

    ''' <summary>
    ''' Shared by every instance and never decremented, so UIDs keep growing for the whole session.
    ''' </summary>
    Private Shared MG2S_UpdateLines As Integer = 0

    Public Shared Sub Load()
        Dim IDH_FORM As String
        Dim oXmlDoc As New XmlDocument
        Dim oFP As SAPbouiCOM.FormCreationParams

        Try

            ' The shared counter gives each opened instance its own form UID, starting at
            ' IXVINOR_Upd0, so several copies can be open at once.
            IDH_FORM = "IXVINOR_Upd" & MG2S_UpdateLines.ToString
            ' Incremented before the layout is loaded, so a failed load still uses up its number.
            MG2S_UpdateLines = MG2S_UpdateLines + 1

            ' The layout is read relative to AppPath, which UpdateDocLines reassigns to the
            ' startup folder.
            oXmlDoc = IXVINOR_SBOClass.SBOTools.LoadAndCleanSRF(AppPath & "frmUpdateLinesDoc.srf")

            oFP = SBOapp.CreateObject(SAPbouiCOM.BoCreatableObjectType.cot_FormCreationParams)
            oFP.XmlData = oXmlDoc.InnerXml
            oFP.UniqueID = IDH_FORM
            SBOforms.AddEx(oFP)

            IXVINOR_SBOClass.SBOTools.FormLoadSettings("SD-One", IDH_FORM, True, False, "")

        Catch ex As Exception
            ' Errors are only logged; the caller gets no signal that the form did not open.
            LogError("frmUpdateLinesDoc.Load", ex, "")
        End Try

    End Sub

    Public Shared Sub ItemEvent(ByVal pformUid As String, ByVal pevent As SAPbouiCOM.ItemEvent)

        ' Only after-action events are handled, so the click has already been processed by the
        ' client.
        If pevent.BeforeAction = False Then
            If pevent.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED Then
                If pevent.ItemUID = "bUpdate" Then
                    ' The text of tCodeDoss becomes the dossier filter, and an empty box means
                    ' every dossier. UpdateDocLines returns Object, hence CBool. The form stays
                    ' open when the user answers Non or an exception occurs.
                    If CBool(UpdateDocLines(SBOforms.Item(pformUid).Items.Item("tCodeDoss").Specific.String, pformUid)) Then
                        SBOforms.Item(pformUid).Close()
                    End If
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns True when the updates ran, or when nothing was selected. Returns False on refusal or
    ''' error.
    ''' </summary>
    Public Shared Function UpdateDocLines(ByVal CodeDossier As String, pformUid As String)
        Dim MG2S_Rs As SAPbobsCOM.Recordset
        Dim MG2S_DocName As String
        Dim MG2S_Message As String
        ' Maps a table suffix to the label shown in the waiting window. Each key names two tables:
        ' the header "O" & key and the lines key & "1", e.g. INV gives OINV and INV1. Hashtable
        ' key order is not insertion order, so document types are processed in no fixed sequence.
        Dim MG2S_Docs As New Hashtable
        Dim MG2S_Form As Form1 = Nothing


        Try

            MG2S_Message = "Vous allez mettre à jour les dossiers des lignes de documents avec ceux renseigné dans l'entête"
            ' Counts the ticked groups so the first one gets " pour les documents de ..." and
            ' later ones only ", ...".
            Dim MG2S_nb As Integer = 0
            'Ventes
            If SBOforms.Item(pformUid).DataSources.UserDataSources.Item("Vte").ValueEx = "Y" Then
                MG2S_Message = MG2S_Message & " pour les documents de ventes"
                MG2S_nb = MG2S_nb + 1

                MG2S_Docs.Add("QUT", "Devis")
                MG2S_Docs.Add("RDR", "Commandes client")
                MG2S_Docs.Add("DLN", "Livraisons client")
                MG2S_Docs.Add("RDN", "Retours client")
                MG2S_Docs.Add("INV", "Factures client")
                MG2S_Docs.Add("RIN", "Avoirs client")
                MG2S_Docs.Add("DPI", "Acomptes client")
            End If

            If SBOforms.Item(pformUid).DataSources.UserDataSources.Item("Ach").ValueEx = "Y" Then
                If MG2S_nb = 0 Then
                    MG2S_Message = MG2S_Message & " pour les documents d'achats"
                Else
                    MG2S_Message = MG2S_Message & ", d'achats"
                End If
                MG2S_nb = MG2S_nb + 1

                MG2S_Docs.Add("POR", "Commandes fournisseur")
                MG2S_Docs.Add("PDN", "Entrées de marchandises")
                MG2S_Docs.Add("RPD", "Retours fournisseur")
                MG2S_Docs.Add("PCH", "Factures fournisseur")
                MG2S_Docs.Add("RPC", "Avoirs fournisseur")
                MG2S_Docs.Add("DPO", "Acomptes fournisseur")
                MG2S_Docs.Add("PRQ", "Demande d'achat")
            End If


            If SBOforms.Item(pformUid).DataSources.UserDataSources.Item("Sto").ValueEx = "Y" Then
                If MG2S_nb = 0 Then
                    MG2S_Message = MG2S_Message & " pour les documents de stocks"
                Else
                    MG2S_Message = MG2S_Message & ", de stocks"
                End If
                MG2S_nb = MG2S_nb + 1

                MG2S_Docs.Add("WTR", "Transferts de stock")
                MG2S_Docs.Add("IGN", "Entrées de stock")
                MG2S_Docs.Add("IGE", "Sorties de stock")
            End If

            'la dernière virgule est remplacée par " et"
            If MG2S_nb > 1 Then
                Dim MG2S_idLastComma = MG2S_Message.LastIndexOf(",")
                MG2S_Message = MG2S_Message.Insert(MG2S_idLastComma + 1, " et")
                MG2S_Message = MG2S_Message.Remove(MG2S_idLastComma, 1)
            End If

            If CodeDossier <> "" Then
                MG2S_Message = MG2S_Message & " pour le dossier " & CodeDossier
            End If

            'Confirmation de la mise à jour
            MG2S_Message = MG2S_Message & ". " & "Confirmez-vous cette mise à jour?"

            ' The return value is the 1-based index of the clicked button, so 2 is "Non".
            If SBOapp.MessageBox(MG2S_Message, 1, "Oui", "Non", "") = 2 Then
                Return False
            End If

            MG2S_Form = New Form1 'bidouille pour mettre watting devant sapbo
            MG2S_Form.ShowInTaskbar = False
            MG2S_Form.Show()
            fSplash = New IXVINOR_Waiter.clsWaiter
            fSplash.Show("Mise à jour des documents ...", "CC")


            'Pour que le watting s'affiche il faut un loop avec systhread et appDomaine.doevent
            For MG2S_i As Integer = 0 To 90 'On boucle jusqu'à 90 pour plusieurs tches qui se lance en simultanés
                System.Windows.Forms.Application.DoEvents()
                System.Threading.Thread.Sleep(10)
            Next

            'pour remettre le path par défaut
            AppPath = Application.StartupPath + "\"

            ' One recordset is reused for every query in the loop.
            MG2S_Rs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            For Each MG2S_DocName In MG2S_Docs.Keys

                ' A cheap existence check runs first, so the update and the splash message are
                ' skipped for tables with nothing to fix.
                If CodeDossier = "" Then
                    'Recherche des lignes doc qui n'ont pas de dossiers alors que l'entête en a un
                    MG2S_Rs.DoQuery("Select 1 from " & MG2S_DocName & "1 where COALESCE(""U_IXVINOR_Dossier"",'')=''" _
                           & " and ""DocEntry"" in( select ""DocEntry"" from O" & MG2S_DocName & " where  COALESCE(""U_IXVINOR_Dossier"",'')<>'' )")
                Else
                    'Recherche des lignes doc qui n'ont pas de dossiers alors que l'entête en a un
                    MG2S_Rs.DoQuery("Select 1 from " & MG2S_DocName & "1 where COALESCE(""U_IXVINOR_Dossier"",'')=''" _
                           & " and ""DocEntry"" in( select ""DocEntry"" from O" & MG2S_DocName & " where  COALESCE(""U_IXVINOR_Dossier"",'')='" & StrClean(CodeDossier, False) & "' )")
                End If

                If MG2S_Rs.EoF = False Then
                    fSplash.SetMessage("Mise à jour des documents ..." & vbCrLf & "Traitement des " & MG2S_Docs(MG2S_DocName).ToString)

                    If CodeDossier = "" Then
                        'Mise à jour des dossiers des lignes doc qui n'ont pas de dossiers alors que l'entête en à un
                        MG2S_Rs.DoQuery("UPDATE T1 Set T1.""U_IXVINOR_Dossier""=T2.""U_IXVINOR_Dossier"" from " & MG2S_DocName & "1 T1 Inner join O" & MG2S_DocName & " T2 on T1.""DocEntry""=T2.""DocEntry"" where " _
                                           & "COALESCE(T1.""U_IXVINOR_Dossier"",'')=''" _
                                           & " and  COALESCE(T2.""U_IXVINOR_Dossier"",'')<>''")
                    Else
                        'Mise à jour des dossiers des lignes doc qui n'ont pas de dossiers alors que l'entête en à un
                        MG2S_Rs.DoQuery("UPDATE T1 Set T1.""U_IXVINOR_Dossier""=T2.""U_IXVINOR_Dossier"" from " & MG2S_DocName & "1 T1 Inner join O" & MG2S_DocName & " T2 on T1.""DocEntry""=T2.""DocEntry"" where " _
                                           & "COALESCE(T1.""U_IXVINOR_Dossier"",'')=''" _
                                           & " and  COALESCE(T2.""U_IXVINOR_Dossier"",'')='" & StrClean(CodeDossier, False) & "'")
                    End If
                    ' Adds a one-second pause after each document type that was updated.
                    Threading.Thread.Sleep(1000)
                End If


                ' RAZ handling runs only when no dossier code was entered. The match is
                ' case-insensitive through UPPER, so "raz" also counts.
                If CodeDossier = "" Then
                    'Vider le dossier value si valeur RAZ sur dossier en entête
                    MG2S_Rs.DoQuery("select ""DocEntry"" from O" & MG2S_DocName & " where  UPPER(COALESCE(""U_IXVINOR_Dossier"" ,''))='RAZ' ")
                    If MG2S_Rs.EoF = False Then
                        fSplash.SetMessage("Mise à jour des documents ..." & vbCrLf & "Traitement des " & MG2S_Docs(MG2S_DocName).ToString)
                        ' Lines must be cleared before headers: the line update finds its rows
                        ' through headers still holding RAZ, and clearing the header first would
                        ' leave those lines unchanged.
                        MG2S_Rs.DoQuery("UPDATE " & MG2S_DocName & "1 Set ""U_IXVINOR_Dossier""='' where ""DocEntry"" in(select ""DocEntry"" from O" & MG2S_DocName & " where  UPPER(COALESCE(""U_IXVINOR_Dossier"" ,''))='RAZ')  ")
                        MG2S_Rs.DoQuery("UPDATE O" & MG2S_DocName & " Set ""U_IXVINOR_Dossier""='' where UPPER(COALESCE(""U_IXVINOR_Dossier"" ,''))='RAZ'  ")
                        Threading.Thread.Sleep(1000)
                    End If
                End If

            Next

            ' The helper form and waiting window are closed before the status message. If no group
            ' was ticked, the loop did nothing and no success text is shown.
            fSplash.Close()
            MG2S_Form.Close()
            If MG2S_Docs.Count > 0 Then
                'affichage du msg de confirmation
                IXVINOR_SBOClass.SBOTools.StatusBarSetText("Mise à jour des lignes de document effectuée.", SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Success)
            End If
            Return True

        Catch ex As Exception
            fSplash.Close()
            ' MG2S_Form is still Nothing when the failure happens before the helper form is
            ' created.
            If MG2S_Form IsNot Nothing Then MG2S_Form.Close()
            SBOapp.SetStatusBarMessage("Une exception s'est produite lors de la mise à jour des lignes de documents : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            Return False
        End Try

    End Function

End Class
