Imports IXVINOR_SBOClass
Imports IXVINOR_ClassLib
Imports SD_One_Tools

Partial Public Class frmAssistantFacturation
    '******************************************************************************
    '*** MACRO Afin de Pouvoir facturer automatiquement suivant des ratios     ***
    '******************************************************************************
    '*** Un formulaire avec une liste d'Activités                               ***
    '*** Temps Passé & Unités suivant un ratio définie                          ***
    '******************************************************************************


#Region "Déclaration des Variables"
    ''' <summary>
    ''' Counter appended to "IXVINOR_AF" so each opening of the form gets its own UID; it is shared
    ''' by all instances and only ever increases.
    ''' </summary>
    Private Shared IXVINOR_AssFactu As Integer = 0
    ''' <summary>
    ''' Shared scratch holder for SBO return codes, reused by load (record count), itemEvent
    ''' (MessageBox answer), creationDocument and fermetureLignes, so its value is only meaningful
    ''' right after the call that set it.
    ''' </summary>
    Private Shared lRetCode As Integer = 0       'Retour d'utilisation des fonctions SBO
    ''' <summary>
    ''' Filled by SBOcomp.GetLastError in creationDocument just before the text is shown in the
    ''' status bar.
    ''' </summary>
    Private Shared sErr As String = ""           'Message d'Erreur SBO

    'gestion du re-dimensionnement du formulaire
    Private Shared resizable As Boolean = False

    'Objets du formulaire
    Private Shared sCHRegroup As String = "chRegroup"               'CheckBox de regroupement des lignes
    ''' <summary>
    ''' Its selected value ("Factures" or "Bons de livraison") decides in creationDocument which
    ''' kind of draft object is created.
    ''' </summary>
    Private Shared sCBDoc As String = "cbDoc"                       'ComboBox du type de document
    ''' <summary>
    ''' Grid whose DataTable columns are read by their French headers ("Document", "Ligne",
    ''' "Article", "Activité", "Qté à facturer", "Facturation HT", "Qté Doc", "Qté restante",
    ''' "Traité par", "Date", "Type de document", "Commande", "Dossier"), so the resource queries
    ''' feeding it must keep those column names.
    ''' </summary>
    Private Shared sGActivites As String = "gActivites"             'Grid de la liste des activités
    Private Shared sBAnnuler As String = "bAnnuler"                 'Bouton annuler
    ''' <summary>
    ''' Only acts on pane levels 1 and 3; on any other pane itemEvent reports that the button is out
    ''' of place.
    ''' </summary>
    Private Shared sBCreation As String = "bCreation"               'Bouton création document
    ''' <summary>
    ''' Filled by loadGLineModel; fermetureLignes reads its "Clôturer la ligne", "Commande Modèle +
    ''' Client" and "Ligne" columns.
    ''' </summary>
    Private Shared sGLineModel As String = "gLineModel"             'Grid de la liste des lignes de commande modèle
    ''' <summary>
    ''' Only acts on pane level 2, where it closes the ticked template lines and then the form.
    ''' </summary>
    Private Shared sBCloture As String = "bCloture"                 'Bouton de Cloture des lignes de commandes modèles
    ''' <summary>
    ''' Only moves from pane 3 back to pane 1; any other pane gives a status bar error.
    ''' </summary>
    Private Shared sBPrec As String = "bPrec"                       'Bouton in vue précédente
    Private Shared sBSuiv As String = "bSuiv"                       'Bouton in vue suivante
    ''' <summary>
    ''' Clicks on this grid are handled by GridSelect, which toggles leaf rows in and out of the
    ''' selection.
    ''' </summary>
    Private Shared sGTexte As String = "gTexte"                     'Liste du texte descriptif
    ''' <summary>
    ''' Shown instead of the activity grid when the form opens from the menu, and hidden again by
    ''' filtrer once the grid is loaded.
    ''' </summary>
    Private Shared sSVisu As String = "sVisu"                       'Sous formulaire de visualisation des documents créés
    Private Shared sBDev As String = "bDeveloppe"                   'Bouton pour développer Tout
    Private Shared sBRed As String = "bReduire"                     'Bouton pour réduire Tout
    ''' <summary>
    ''' The filter code reads the user data sources DateDeb and DateFin, and the date condition is
    ''' applied only when both are filled.
    ''' </summary>
    Private Shared sTDateInf As String = "tDateInf"                 'Date de début d'activité à filtrer
    Private Shared sTDateSup As String = "tDateSup"                 'Date de début d'activité à filtrer
    ''' <summary>
    ''' Filled by loadChampsFiltre with the dossier code as value and its label as description; the
    ''' code is what the filter compares to U_IXVINOR_Dossier.
    ''' </summary>
    Private Shared sTDossier As String = "cbDossier"                'ComboBox de dossier
    Private Shared sTResp As String = "cbResp"                      'Champ de la personne en charge d'un dossier
    Private Shared sTClient As String = "cbClient"                  'Champ du client
    ''' <summary>
    ''' Pressing it calls filtrer, which only does something when the form was opened from the menu
    ''' and is on pane 1.
    ''' </summary>
    Private Shared sBFiltrer As String = "bFiltrer"                 'Bouton de filtrage

    'Positionnement des objets sur le formulaire
    Private Shared bord As Integer = 15

    'Paramètres de positionnement de la sous fiche de visualisation
    Private Shared lSVisu As Double = 48.5
    ''' <summary>
    ''' lSVisu and tSVisu are percentages of the form width and height used by resizeForm to place
    ''' the sub form; a form 800 wide puts the sub form's centre at 388, and one 600 high puts its
    ''' top at CInt(302.4) = 302.
    ''' </summary>
    Private Shared tSVisu As Double = 50.4
    Private Shared wSVisu As Double = 51.7

#End Region

#Region "Fonctions Associées au Formulaire"

    ''' <summary>
    ''' Entry point that opens a new copy of the form; sPointEntree ("menu" or "clg") is stored on
    ''' the form so later handlers such as filtrer know how it was opened.
    ''' </summary>
    Public Shared Sub load(ByVal sPointEntree As String)
        ' Stops before anything is built when SBOTools reports the B1H version, so no form or
        ' counter change happens in that case.
        If SBOTools.IsB1HVersion Then
            SBOTools.SetStatusBarMessage("Cette fonctionalité n'est pas disponible sur cette version", SAPbouiCOM.BoMessageTime.bmt_Short, True)
            Exit Sub
        End If

        ' Replaced by the document returned from LoadAndCleanSRF; the initial empty instance is
        ' never used.
        Dim oXMLDoc As New Xml.XmlDocument  'Chargement du formulaire sur le XML
        Dim sNewUID As String = ""      'Nouvel UID du formulaire pour le multi-copy

        ' Any exception inside is reported in the status bar with its stack trace and the method
        ' simply returns, possibly leaving a partly set-up form open.
        Try
            'Vérification Présence lignes à facturer
            lRetCode = activitesExistant()
            ' activitesExistant returns the record count of the existence query, so zero means
            ' nothing to bill and the form is never created.
            If lRetCode = 0 Then
                'Aucune ligne à facturer
                Call SBOapp.MessageBox("Il n'y a pas d'activités liée à des lignes de commandes non-clôturées.", 1, "Ok")
            Else
                '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
                'Initialisation des variables
                resizable = False

                '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
                'Définition et chargement de l'XML sur le formulaire
                sNewUID = "IXVINOR_AF" & IXVINOR_AssFactu.ToString
                ' The increment comes after the UID is built, so the first form is "IXVINOR_AF0".
                IXVINOR_AssFactu += 1
                ' The SRF is read from AppPath and its form uid attribute is rewritten below
                ' before LoadBatchActions, which is what lets several copies of the form coexist.
                oXMLDoc = SBOTools.LoadAndCleanSRF(AppPath & "frmAssistantFacturation.srf")
                'Changement du FormUID
                oXMLDoc.SelectSingleNode("/Application/forms/action/form/@uid").Value = sNewUID
                'Appel du formulaire
                SBOapp.LoadBatchActions(oXMLDoc.InnerXml)

                'Chargement du Formulaire
                Dim oForm As SAPbouiCOM.Form = SBOforms.Item(sNewUID)
                '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
                'Ajout des UserDatasource
                oForm.DataSources.UserDataSources.Add("ptEntree", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 20)

                'Affectation du point d'entrée
                oForm.DataSources.UserDataSources.Item("ptEntree").ValueEx = sPointEntree


                '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
                '*** Chargement des ComboBox
                Dim oCBDoc As SAPbouiCOM.ComboBox = oForm.Items.Item(sCBDoc).Specific
                ' The expand type is only set when the company version string compares at or above
                ' "882000".
                If SBOcomp.Version >= "882000" Then oCBDoc.ExpandType = SAPbouiCOM.BoExpandType.et_DescriptionOnly
                ' These values are the exact strings tested in creationDocument's Select Case, so
                ' renaming them here requires changing that method too.
                oCBDoc.ValidValues.Add("Bons de livraison", "Bons de Livraison")
                oCBDoc.ValidValues.Add("Factures", "Factures")

                'Sélection du premier
                oCBDoc.Select("Factures", SAPbouiCOM.BoSearchKey.psk_ByValue)

                '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
                '*** désactivation du menu système
                oForm.EnableMenu("1281", False)
                ' Each EnableMenu call switches one system menu entry off for this form only, by
                ' its menu ID.
                oForm.EnableMenu("1291", False)
                oForm.EnableMenu("1282", False)
                oForm.EnableMenu("1289", False)
                oForm.EnableMenu("1290", False)
                oForm.EnableMenu("1288", False)

                '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
                'Redimensionnement et chargement de la liste des activités
                resizable = True

                'Chargement de la liste des activités
                Select Case sPointEntree
                    ' From the menu the activity grid stays hidden behind the sub form until the
                    ' user presses the filter button, so no activities are queried here.
                    Case "menu"
                        'Affichage la grille de visualisation et filtre
                        Dim oWait As New IXVINOR_Waiter.clsWaiter
                        ' The wait window is closed at the end of this branch only; an exception
                        ' inside the branch leaves it to the catch block, which does not close it.
                        oWait.Show("Liste des activités en cours." & vbNewLine & "Merci de bien vouloir patienter...", "CC")

                        'on se positionne sur la première vue
                        SBOforms.Item(sNewUID).Freeze(True)
                        ' Pane 1 holds the filters and activity grid; setting it under Freeze
                        ' avoids redrawing each visibility change below.
                        SBOforms.Item(sNewUID).PaneLevel = 1

                        'Chargement des listes déroulantes de filtrage
                        Call loadChampsFiltre(sNewUID)

                        'la grille des activités
                        oForm.Items.Item(sGActivites).Visible = False

                        'Affichage de la sous fiche + des boutons
                        oForm.Items.Item(sSVisu).Visible = True
                        ' The expand and collapse buttons are only useful once the grid is
                        ' visible, so they appear together with it in filtrer.
                        oForm.Items.Item(sBDev).Visible = False
                        oForm.Items.Item(sBRed).Visible = False

                        ' Unfreeze must come after all visibility changes so the form repaints
                        ' once with the final layout.
                        SBOforms.Item(sNewUID).Freeze(False)
                        oWait.Close()
                    ' Nothing is loaded for "clg": the filter combos stay empty and filtrer
                    ' ignores this entry point, so the form keeps the layout defined in the SRF.
                    Case "clg"
                        'rien à faire, le formulaire reste sans filtrage.
                End Select

                '*** Libération de l'objet formulaire
                oForm = Nothing

                'Réglage d'Origine du Formulaire
                Call SBOTools.FormLoadSettings("SD-One", sNewUID, True, False, "")
            End If
        Catch ex As Exception
            ' The message includes the stack trace so the status bar shows where the load failed.
            Call SBOTools.SetStatusBarMessage("SD-One : frmAssistantFacturation.Load : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Long, True)
        End Try
    End Sub


#End Region

#Region "Gestion des Évènements"

    ''' <summary>
    ''' After-event handler that dispatches button presses by item UID and pane level, recalculates
    ''' remaining quantities when the quantity column loses focus, reacts to resizes once load has
    ''' finished, and forwards clicks on the text grid.
    ''' </summary>
    Public Shared Sub itemEvent(ByVal sFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent)
        With pEvent
            ' The form is looked up once per event and reused by every branch below.
            Dim oForm As SAPbouiCOM.Form = SBOforms.Item(sFormUID)
            Select Case .EventType
                Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                    Select Case .ItemUID
                        Case sBFiltrer
                            Call filtrer(sFormUID)
                        Case sBAnnuler
                            Call oForm.Close()
                        Case sBCreation
                            Select Case oForm.PaneLevel
                                ' On panes 1 and 3 the create button builds the drafts; the
                                ' returned table only lists lines from template-series documents,
                                ' keyed "DocNum,LineNum".
                                Case 1, 3
                                    'boutton de création lance deux actions suivant la vue sur laquelle il est
                                    Dim htDoc As Hashtable = creationDocument(sFormUID)
                                    ' An empty table (no template-series line billed, or a failed
                                    ' Add that cleared it) closes the form straight away, even if
                                    ' drafts for other documents were created.
                                    If htDoc.Count > 0 Then
                                        '*** Création du document OK pour au moins un document => Affiche de la vue 'Gestion des Lignes de commandes Modèles'

                                        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
                                        'Affichage de la question pour la gestion ou non des lignes de commandes modèles
                                        lRetCode = SBOapp.MessageBox("Voulez-vous clôturer des lignes de commandes 'Modèles' ?", 1, "Oui", "Non")

                                        '*** Si Oui, changement de vue + chargement des lignes de commandes modèles
                                        If lRetCode = 1 Then
                                            ' The template lines just billed are loaded before
                                            ' switching panes, so pane 2 opens already filled.
                                            Call loadGLineModel(sFormUID, htDoc)

                                            ' Pane 2 shows the template order line grid with the
                                            ' close button; Select brings the form to the front
                                            ' after the MessageBox.
                                            oForm.PaneLevel = 2
                                            oForm.Select()
                                        Else
                                            'on ferme
                                            oForm.Close()
                                        End If
                                    Else
                                        Call oForm.Close()
                                    End If
                                ' Reaching this branch means the create button was pressed on a
                                ' pane where it has no action.
                                Case Else
                                    Call SBOTools.SetStatusBarMessage("ERREUR --> Le bouton " & sBCreation & " n'est pas à sa place.", SAPbouiCOM.BoMessageTime.bmt_Long, True)
                            End Select
                        ' Closing template lines is only done on pane 2, and the form is closed
                        ' afterwards whether or not each line update succeeded.
                        Case sBCloture
                            Select Case oForm.PaneLevel
                                Case 2
                                    Call fermetureLignes(sFormUID)
                                    Call oForm.Close()
                                Case Else
                                    Call SBOTools.SetStatusBarMessage("ERREUR --> Le bouton " & sBCloture & " n'est pas à sa place.", SAPbouiCOM.BoMessageTime.bmt_Long, True)
                            End Select
                        ' Only pane 3 has a previous view; it goes back to the activity pane.
                        Case sBPrec
                            Select Case oForm.PaneLevel
                                Case 3
                                    oForm.PaneLevel = 1
                                    oForm.Select()
                                Case Else
                                    Call SBOTools.SetStatusBarMessage("ERREUR --> Le bouton " & sBPrec & " n'est pas à sa place.", SAPbouiCOM.BoMessageTime.bmt_Long, True)
                            End Select
                        Case sBDev
                            ' Expand and collapse only act when the activity grid is both on pane
                            ' 1 and visible, that is after a filter has loaded it.
                            If oForm.PaneLevel = 1 And oForm.Items.Item(sGActivites).Visible Then
                                CType(oForm.Items.Item(sGActivites).Specific, SAPbouiCOM.Grid).Rows.ExpandAll()
                            Else
                                Call SBOTools.SetStatusBarMessage("ERREUR --> Le bouton " & sBDev & " n'est pas à sa place.", SAPbouiCOM.BoMessageTime.bmt_Long, True)
                            End If
                        Case sBRed
                            If oForm.PaneLevel = 1 And oForm.Items.Item(sGActivites).Visible Then
                                CType(oForm.Items.Item(sGActivites).Specific, SAPbouiCOM.Grid).Rows.CollapseAll()
                            Else
                                Call SBOTools.SetStatusBarMessage("ERREUR --> Le bouton " & sBRed & " n'est pas à sa place.", SAPbouiCOM.BoMessageTime.bmt_Long, True)
                            End If
                    End Select
                ' The event is matched by column UID only; any grid column named "Qté à facturer"
                ' losing focus triggers the recalculation of remaining quantities.
                Case SAPbouiCOM.BoEventTypes.et_LOST_FOCUS
                    Select Case .ColUID
                        Case "Qté à facturer"
                            ' Freezing around MAJQuantite keeps the grid from repainting once per
                            ' updated cell.
                            oForm.Freeze(True)
                            Call MAJQuantite(sFormUID, pEvent)
                            oForm.Freeze(False)
                    End Select

                ' resizable is false until load has finished setting up the form, so resize events
                ' fired during loading do not touch items that are not ready.
                Case SAPbouiCOM.BoEventTypes.et_FORM_RESIZE
                    If resizable = True Then
                        Call resizeForm(sFormUID)
                    End If

                ' Only clicks on the text grid are handled; other clicks keep their default
                ' behaviour.
                Case SAPbouiCOM.BoEventTypes.et_CLICK
                    Select Case .ItemUID
                        Case sGTexte
                            Call GridSelect(sFormUID, pEvent)
                    End Select
            End Select
        End With
    End Sub

    ''' <summary>
    ''' Before-event handler: it replaces the default link arrow behaviour of the activity grid's
    ''' "Document" column and saves the form layout when the form closes.
    ''' </summary>
    Public Shared Sub beforeItemEvent(ByVal sFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
        With pEvent
            Select Case .EventType
                ' Only link presses on the activity grid's "Document" column are intercepted;
                ' other link columns keep their default behaviour.
                Case SAPbouiCOM.BoEventTypes.et_MATRIX_LINK_PRESSED
                    Select Case .ItemUID
                        Case sGActivites
                            Dim oGrille As SAPbouiCOM.Grid = SBOforms.Item(sFormUID).Items.Item(sGActivites).Specific
                            Select Case .ColUID
                                Case "Document"
                                    Dim iIndex As Integer, sTypeDoc As String, sDocMKey As String 'Clé primaire du document
                                    ' Setting the bubble flag to False cancels the default link
                                    ' action, so only the form opened below appears.
                                    pBubbleEvent = False

                                    'récupération de l'index de la ligne en cours grâce à un GridTools
                                    iIndex = oGrille.GetDataTableRowIndex(SBOTools.UI.Grid.GetLeafOfRow(oGrille, .Row))

                                    'Ouvrir le formulaire du document en question
                                    sTypeDoc = oGrille.DataTable.GetValue("Type de document", iIndex)
                                    ' The document type and number of the same DataTable row are
                                    ' combined by GetObjectKeyFromStrings into the key OpenForm
                                    ' expects.
                                    sDocMKey = oGrille.DataTable.GetValue("Document", iIndex)

                                    SBOapp.OpenForm(sTypeDoc, "", SBOTools.GetObjectKeyFromStrings(sTypeDoc, sDocMKey))
                            End Select
                    End Select
                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    ' Saves the layout under the same settings key that load restores with
                    ' FormLoadSettings, so position and size persist between openings.
                    Call SBOTools.FormSaveSettings("SD-One", sFormUID, True, False, "")
            End Select

        End With

    End Sub

    ''' <summary>
    ''' Runs when another form adds a business object; only form types "140" and "133" are handled,
    ''' and for them the new document's DocEntry is extracted and passed to MAJActivites.
    ''' </summary>
    Public Shared Sub formDataEvent(ByVal sFormUID As String, ByRef pBusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef pBubbleEvent As Boolean)
        With pBusinessObjectInfo
            Select Case .EventType
                Case SAPbouiCOM.BoEventTypes.et_FORM_DATA_ADD
                    Select Case .FormTypeEx
                        ' MAJActivites maps "133" to an invoice and "140" to a delivery note; any
                        ' other form type never reaches it.
                        Case "140", "133"
                            'Récupération de la clé objet
                            Dim oXML As New Xml.XmlDocument
                            Dim sDocEntry As String = ""
                            Try
                                ' ObjectKey is an XML string, from which the DocEntry node under
                                ' DocumentParams is read.
                                oXML.InnerXml = .ObjectKey

                                sDocEntry = oXML.SelectSingleNode("//DocumentParams//DocEntry").InnerText
                                ' An empty DocEntry leaves the event untouched, so the document is
                                ' saved without any activity update.
                                If sDocEntry = "" Then
                                    Exit Sub
                                End If
                            Catch exc As Exception
                                SBOTools.SetStatusBarMessage("SD-One : ERREUR lors de la récupération du DocEntry du XML dans l'évènement de création d'un document : " & exc.Message, SAPbouiCOM.BoMessageTime.bmt_Long, True)
                                ' When the key cannot be parsed the bubble flag is cleared and the
                                ' event is cancelled.
                                pBubbleEvent = False
                                Exit Sub
                            End Try

                            ' If any activity cannot be read or updated MAJActivites returns
                            ' False, and the event is cancelled.
                            If MAJActivites(.FormTypeEx, sFormUID, sDocEntry) = False Then
                                pBubbleEvent = False
                            End If

                    End Select

            End Select
        End With
    End Sub

#End Region

#Region "Fonctions Spécifique au formulaire"

    ''' <summary>
    ''' Builds one draft per distinct source document found in the activity grid and returns a table
    ''' of the template-series lines billed, keyed and valued "DocNum,LineNum"; itemEvent uses that
    ''' table to decide whether to offer closing template order lines.
    ''' </summary>
    Private Shared Function creationDocument(ByVal sFormUID As String) As Hashtable
        Dim oWait As New IXVINOR_Waiter.clsWaiter
        oWait.Show("Création des documents en cours." & vbNewLine & "Merci de bien vouloir patienter...", "CC")

        ' Only template-series lines (SeriesName equal to clsParamGeneraux.SerieModele) are
        ' recorded here; it is cleared when a draft fails to be added.
        Dim htDoc As New Hashtable 'Documents, Lignes créés pour une facture

        Try
            Dim oForm As SAPbouiCOM.Form = SBOforms.Item(sFormUID)

            '***
            Dim oGActivites As SAPbouiCOM.Grid = oForm.Items.Item(sGActivites).Specific
            Dim sSQL As String = ""

            'Déclaration du code de définition de la série de facture comptable
            Dim sSerieDownPay As String = clsParamGeneraux.SerieModele

            ' Key and value are the same string, such as "CC-1250" for a grid row whose "Type de
            ' document" is "17" or "FPP-880" for any other type, so each source document appears
            ' once.
            Dim htDocClient As New Hashtable 'Documents Distincts selon SerieDownPay + Commande de Vente modèle
            Dim iCpt As Integer = 0
            Dim sDocClient As String = ""
            For iCpt = 0 To oGActivites.DataTable.Rows.Count - 1
                ' Rows with type "17" get the "CC" prefix and all others "FPP"; the prefix later
                ' chooses the order tables and base type versus the invoice tables.
                sDocClient = IIf(oGActivites.DataTable.GetValue("Type de document", iCpt).ToString = "17", "CC", "FPP") + "-" + oGActivites.DataTable.GetValue("Document", iCpt).ToString

                ' Rows whose quantity to bill is zero or negative are skipped, so a document with
                ' no positive quantity gets no draft.
                If htDocClient.ContainsValue(sDocClient) = False And oGActivites.DataTable.GetValue("Qté à facturer", iCpt) > 0 Then
                    htDocClient.Add(sDocClient, sDocClient)
                End If
            Next iCpt

            Dim oDocument As SAPbobsCOM.Documents
            ' This first draft object is discarded; a fresh object is taken at the top of each
            ' loop pass below so every document gets its own draft.
            oDocument = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oDrafts)
            'boucle pour créer les factures
            For Each Doc As String In htDocClient.Values
                ' A new draft object per source document keeps the header and lines of one
                ' document from carrying over to the next.
                oDocument = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oDrafts)
                ' The document number is the text after the first "-"; the prefix is "CC" or
                ' "FPP", neither containing a dash.
                Dim sTypeDocCli As String = Doc.Split("-")(0)
                Dim sQueryDocCli As String = Doc.Split("-")(1)

                'Récupérer les données de la des contrats entretien à partir de l'objet Sl_Read
                sSQL = "SELECT DISTINCT T0.""DocEntry"", T0.""DocNum"", T0.""CardCode"", T0.""CardName"", T0.""CntctCode"", T0.""NumAtCard"", T0.""DocDueDate"", T2.""SeriesName"", T1.""LineNum"", T1.""ItemCode"", T1.""Price"", T1.""VatGroup"", T1.""DiscPrcnt"", T1.""U_IXVINOR_Dossier"", CAST(T1.""U_IXVINOR_LinkAct"" AS NVARCHAR(4000)) AS ""U_IXVINOR_LinkAct"", T1.""VisOrder"" FROM OINV T0 INNER JOIN INV1 T1 ON T1.""DocEntry"" = T0.""DocEntry"" AND T0.""isIns"" = 'Y' INNER JOIN NNM1 T2 ON T0.""Series"" = T2.""Series"" INNER JOIN OCLG T3 ON T3.""U_IXVINOR_LinkOrdrL"" = T1.""LineNum"" WHERE T0.""DocNum"" = " & sQueryDocCli & " AND T3.""U_IXVINOR_LinkedOrder"" = T0.""DocNum"" ORDER BY T1.""VisOrder"""
                ' For "CC" documents every "INV" substring is replaced by "RDR", turning OINV/INV1
                ' into ORDR/RDR1, and the isIns = 'Y' condition is removed; "FPP" documents keep
                ' the invoice tables and the isIns filter.
                If Doc.Contains("FPP") = False Then sSQL = sSQL.Replace("INV", "RDR").Replace(" AND T0.""isIns"" = 'Y'", "")

                ' One row per line of the source document linked to activities, ordered by
                ' VisOrder; the first row also provides the header values.
                Dim oData As DataTable = ADOTools.QueryToDataTable(ADOcnSBO, sSQL, "")

                ' If the query returns no rows this indexing throws, and the catch at the end of
                ' the method ends the whole creation run.
                Dim oRow As DataRow = oData.Rows(0)

                oDocument.CardCode = oRow.Item("CardCode")
                ' "Factures" gives an invoice draft for "CC" documents but a delivery note draft
                ' for "FPP" ones; "Bons de livraison" always gives a delivery note draft.
                Select Case CType(oForm.Items.Item(sCBDoc).Specific, SAPbouiCOM.ComboBox).Value
                    Case "Factures"
                        Select Case sTypeDocCli
                            Case "FPP"
                                oDocument.DocObjectCode = SAPbobsCOM.BoObjectTypes.oDeliveryNotes
                                oDocument.DocObjectCodeEx = "15"
                            Case Else
                                oDocument.DocObjectCode = SAPbobsCOM.BoObjectTypes.oInvoices
                                oDocument.DocObjectCodeEx = "13"
                        End Select
                    Case "Bons de livraison"
                        oDocument.DocObjectCode = SAPbobsCOM.BoObjectTypes.oDeliveryNotes
                        oDocument.DocObjectCodeEx = "15"
                    Case Else
                        ' The loop continues after this message with the object type left as the
                        ' drafts object returned by GetBusinessObject.
                        Call SBOTools.SetStatusBarMessage("ERREUR --> Pas possible", SAPbouiCOM.BoMessageTime.bmt_Long, True)
                End Select

                '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
                'Création de l'entête de la facture
                If oRow.Item("SeriesName") = sSerieDownPay And sTypeDocCli = "CC" Then

                    ' Header fields are copied from the source only for "CC" documents of the
                    ' template series; other drafts get their header user fields copied from the
                    ' base document further down.
                    oDocument.CardName = oRow.Item("CardName")
                    oDocument.ContactPersonCode = oRow.Item("CntctCode")
                    oDocument.NumAtCard = oRow.Item("NumAtCard")
                    oDocument.DocDueDate = oRow.Item("DocDueDate")
                    oDocument.UserFields.Fields.Item("U_IXVINOR_Dossier").Value = oRow.Item("U_IXVINOR_Dossier").ToString
                    oDocument.Comments = "Basé sur Commandes modèles clients " & oRow.Item("DocNum").ToString & "."
                End If
                ' Maps each filled draft line index to the source LineNum it came from.
                Dim htLignes As New Hashtable 'Lignes créées pour le document en cours

                ' Every source line is processed, but a draft line is only added when
                ' generationTxt finds at least one activity row with a positive quantity for it.
                For Each oRow In oData.Rows
                    Dim dQuantiteLigneFacture As Double = 0
                    Dim dMontantLigneFacture As Double = 0
                    Dim sCommentaireLigne As String = ""
                    ' Reset for each source line, so the base document is read again with GetByKey
                    ' for every line that is billed.
                    Dim oCurrentDocument As SAPbobsCOM.Documents = Nothing
                    ' Lines is the cursor on the draft's current empty line; generationTxt writes
                    ' the activity codes into it and the code below fills the rest before Add.
                    Dim oCurrentLine As SAPbobsCOM.Document_Lines = oDocument.Lines
                    ' generationTxt adds to the two totals ByRef, so they must start at zero here;
                    ' for activities of 2 and 1.5 units at 60 each it returns quantity 3.5 and
                    ' amount 210.
                    sCommentaireLigne = generationTxt(oGActivites, dQuantiteLigneFacture, dMontantLigneFacture, oRow.Item("ItemCode"), oRow.Item("DocNum"), oRow.Item("LineNum"), oCurrentLine, oWait)

                    ' A line needs both a non-empty text and a non-zero total quantity; otherwise
                    ' the source line is skipped entirely.
                    If sCommentaireLigne <> "" And dQuantiteLigneFacture <> 0 Then
                        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
                        'Création des lignes de la facture
                        '*** Cas de la création d'une facture maison
                        If oRow.Item("SeriesName") = sSerieDownPay Then

                            oCurrentLine.ItemCode = oRow.Item("ItemCode")
                            oCurrentLine.VatGroup = oRow.Item("VatGroup")
                            oCurrentLine.DiscountPercent = oRow.Item("DiscPrcnt")
                            oCurrentLine.UserFields.Fields.Item("U_IXVINOR_Dossier").Value = oRow.Item("U_IXVINOR_Dossier")
                            ' Key and value are both "DocNum,LineNum", such as "1250,3", which
                            ' loadGLineModel splits back on the comma to build its WHERE clause.
                            htDoc.Add(oRow.Item("DocNum").ToString & "," & oRow.Item("LineNum").ToString, oRow.Item("DocNum").ToString & "," & oRow.Item("LineNum").ToString)
                        Else
                            '*** Cas de la facturation sur base de document
                            Select Case sTypeDocCli
                                ' "FPP" lines are linked to the source invoice as their base
                                ' document.
                                Case "FPP"
                                    oCurrentLine.BaseType = SAPbobsCOM.BoObjectTypes.oInvoices
                                    If oCurrentDocument Is Nothing Then
                                        oCurrentDocument = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oInvoices)
                                        ' The base document is read so its header user fields can
                                        ' be copied onto the draft; failure to read it aborts the
                                        ' creation run through the catch below.
                                        If oCurrentDocument.GetByKey(oRow.Item("DocEntry")) = False Then Throw New Exception("Impossible d'acceder au document de base")
                                        SBOTools.DI.UserFieldsCopy(oCurrentDocument, oDocument, True)
                                    End If
                                ' "CC" lines of a non-template series are linked to the source
                                ' order as their base document.
                                Case Else
                                    oCurrentLine.BaseType = SAPbobsCOM.BoObjectTypes.oOrders
                                    If oCurrentDocument Is Nothing Then
                                        oCurrentDocument = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oOrders)
                                        If oCurrentDocument.GetByKey(oRow.Item("DocEntry")) = False Then Throw New Exception("Impossible d'acceder au document de base")
                                        SBOTools.DI.UserFieldsCopy(oCurrentDocument, oDocument, True)
                                    End If
                            End Select
                            ' BaseEntry uses the source DocEntry while BaseLine uses its LineNum,
                            ' which is how the draft line is tied to the exact source line.
                            oCurrentLine.BaseEntry = oRow.Item("DocEntry")
                            oCurrentLine.BaseLine = oRow.Item("LineNum")

                            ' The base document's lines are scanned for the one whose LineNum
                            ' matches, and only its user fields are copied onto the draft line.
                            If oCurrentDocument IsNot Nothing Then
                                For i As Integer = 0 To oCurrentDocument.Lines.Count - 1
                                    oCurrentDocument.Lines.SetCurrentLine(i)
                                    If oCurrentDocument.Lines.LineNum = oRow.Item("LineNum") Then
                                        SBOTools.DI.UserFieldsCopy(oCurrentDocument.Lines, oCurrentLine, True)
                                    End If
                                Next
                            End If
                        End If

                        ' Quantity and line total come from generationTxt's sums; LineTotal is the
                        ' sum of price times quantity over the matching activities, not a unit
                        ' price.
                        oCurrentLine.Quantity = dQuantiteLigneFacture
                        oCurrentLine.LineTotal = dMontantLigneFacture
                        ' Add appends a new empty line and moves the cursor to it, so after the
                        ' first line Count becomes 2 and Count - 2 = 0 is the index of the line
                        ' just filled.
                        oCurrentLine.Add()
                        htLignes.Add(oCurrentLine.Count - 2, oRow.Item("LineNum"))

                        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
                        'Création du texte avant l'article facturé sur base du document d'intervention
                        Dim oSL As SAPbobsCOM.Document_SpecialLines = oDocument.SpecialLines
                        ' A text special line holding the activity list is added for each billed
                        ' line.
                        oSL.LineType = SAPbobsCOM.BoDocSpecialLineType.dslt_Text
                        oSL.LineText = sCommentaireLigne
                        ' The position is taken from the cursor's LineNum minus one, the cursor
                        ' having already moved to the new empty line after Add.
                        oSL.AfterLineNumber = oCurrentLine.LineNum - 1
                        oSL.Add()
                    End If
                Next oRow

                ' Only drafts with lines are added; a document whose lines were all skipped leaves
                ' nothing behind.
                If oDocument.Lines.Count > 0 Then
                    'Ajout de la facture 
                    lRetCode = oDocument.Add()
                    ' A failed Add stops the whole run: the error is shown, the table is cleared
                    ' and returned empty, so itemEvent closes the form; drafts already added for
                    ' earlier documents remain.
                    If lRetCode <> 0 Then
                        'Message d'Erreur
                        SBOcomp.GetLastError(lRetCode, sErr)
                        SBOTools.SetStatusBarMessage(sErr, SAPbouiCOM.BoMessageTime.bmt_Long, True)
                        oWait.Close()
                        htDoc.Clear()
                        Return htDoc
                    Else
                        ' GetNewObjectKey gives the key of the draft just added, which is opened
                        ' in the drafts form for review.
                        Dim new_key As String = SBOcomp.GetNewObjectKey()
                        SBOapp.OpenForm(SAPbouiCOM.BoFormObjectEnum.fo_Drafts, "", new_key)
                    End If
                End If
            Next

        Catch ex As Exception
            ' On exception the table is returned with whatever template lines were recorded before
            ' the failure.
            Call SBOTools.SetStatusBarMessage("SD-One : frmAssistantFacturation.creationDocument : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Long, True)
        End Try
        oWait.Close()
        Return htDoc
    End Function

    ''' <summary>
    ''' Scans every row of the activity grid for the given item, document number and line, adds each
    ''' positive quantity and its price times quantity to the two ByRef totals, and returns one text
    ''' line per activity; it also appends each activity code to the draft line's U_IXVINOR_LinkAct
    ''' field.
    ''' </summary>
    Private Shared Function generationTxt(ByRef gActivites As SAPbouiCOM.Grid, ByRef totalQuantite As Double, ByRef totalPrix As Double, ByVal sItemCode As String, ByVal iNumCommande As Integer, ByVal iNumLigne As Integer, ByRef line As SAPbobsCOM.Document_Lines, ByRef waiter As IXVINOR_Waiter.clsWaiter) As String
        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        'Création du texte pour la ligne de facture avec les résumés associés

        Dim sLignes As String = "" 'Reprend la liste des lignes pour l'article et le dossier en cours

        Dim iCpt As Integer = 0
        Dim iNbLignes As Integer = 0

        For iCpt = 0 To gActivites.DataTable.Rows.Count - 1
            Dim sItem As String = gActivites.DataTable.GetValue("Article", iCpt)
            Dim iDoc As Integer = gActivites.DataTable.GetValue("Document", iCpt)
            Dim iLigne As Integer = gActivites.DataTable.GetValue("Ligne", iCpt)
            Dim iClgCode As Integer = gActivites.DataTable.GetValue("Activité", iCpt)

            ' A row belongs to the draft line only when item code, document number and line number
            ' all match.
            If sItemCode = sItem And iNumCommande = iDoc And iNumLigne = iLigne Then
                Dim dQuantite As Double = gActivites.DataTable.GetValue("Qté à facturer", iCpt)
                Dim dPrix As Double = gActivites.DataTable.GetValue("Facturation HT", iCpt)
                If dQuantite > 0 Then
                    '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
                    'Chargement du recordset
                    iNbLignes += 1
                    totalQuantite += dQuantite
                    ' The price column is a unit price, so the amount grows by price times
                    ' quantity: 1.5 at 60 adds 90.
                    totalPrix += dPrix * dQuantite

                    Dim rsetTmp As SAPbobsCOM.Recordset
                    rsetTmp = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                    ' The city is only returned when the activity's Location equals -2; for any
                    ' other location Ville is null and no place is appended.
                    Dim sSQL As String = "SELECT T0.""ClgCode"", T0.""BeginTime"", T0.""ENDTime"", T0.""Details"", CASE WHEN COALESCE(T0.""Location"", -1) = -2 THEN CAST(COALESCE(T0.""City"", '') AS NVARCHAR(50)) END AS ""Ville"" FROM OCLG T0 LEFT JOIN OCLO T1 ON T0.""Location"" = T1.""Code"" INNER JOIN OCRD T2 ON T0.""CardCode"" = T2.""CardCode"" WHERE T0.""ClgCode"" = " & iClgCode.ToString

                    rsetTmp.DoQuery(sSQL)
                    ' Activities are separated by a line break, giving one "- Intervention n°..."
                    ' line each.
                    If sLignes <> "" Then
                        sLignes &= vbNewLine
                    End If
                    '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
                    'Rédaction de la ligne Intervention N° xxx de XXXX le xx/xx/xxxx de xxhxx à xxhxx détails

                    'Intervention N° xxx
                    sLignes &= "- Intervention n°" & rsetTmp.Fields.Item("ClgCode").Value.ToString

                    'de xxxx (Nom en full) (Attention Nom Existe => Assistant Facturation)
                    sLignes &= " de " & gActivites.DataTable.GetValue("Traité par", iCpt).ToString

                    'le xx/xx/xxxx
                    Dim dDate As Date = gActivites.DataTable.GetValue("Date", iCpt)
                    ' Day and month are written without leading zeros, so the fifth of March gives
                    ' "5/3/" followed by the year.
                    sLignes &= " le " & dDate.Day.ToString & "/" & dDate.Month.ToString & "/" & dDate.Year.ToString

                    'à xxhxx et de xxhxx
                    Dim iHeureTmp As Integer = CInt(Math.Truncate(rsetTmp.Fields.Item("BeginTime").Value / 100))
                    ' BeginTime is read as an HHMM number: 1405 gives hour 14 and minutes 5,
                    ' written "14h05", and 930 gives "9h30".
                    Dim iMinutesTmp As Integer = rsetTmp.Fields.Item("BeginTime").Value - (iHeureTmp * 100)
                    If iMinutesTmp = 0 Then
                        sLignes &= " de " & iHeureTmp.ToString & "h00"
                    ElseIf iMinutesTmp < 10 Then
                        sLignes &= " de " & iHeureTmp.ToString & "h0" & iMinutesTmp.ToString
                    Else
                        sLignes &= " de " & iHeureTmp.ToString & "h" & iMinutesTmp.ToString
                    End If

                    ' EndTime uses the same HHMM split, so 1700 is written "à 17h00".
                    iHeureTmp = CInt(Math.Truncate(rsetTmp.Fields.Item("ENDTime").Value / 100))
                    iMinutesTmp = rsetTmp.Fields.Item("ENDTime").Value - (iHeureTmp * 100)
                    If iMinutesTmp = 0 Then
                        sLignes &= " à " & iHeureTmp.ToString & "h00"
                    ElseIf iMinutesTmp < 10 Then
                        sLignes &= " à " & iHeureTmp.ToString & "h0" & iMinutesTmp.ToString
                    Else
                        sLignes &= " à " & iHeureTmp.ToString & "h" & iMinutesTmp.ToString
                    End If

                    'détails (si détails)
                    If rsetTmp.Fields.Item("Ville").Value.ToString <> "" Then
                        ' The place is appended after the times only when the query returned a
                        ' non-empty city.
                        sLignes += " à " + rsetTmp.Fields.Item("Ville").Value

                    End If
                    ' Codes accumulate as "101 - 102 - 115"; MAJActivites splits this on "-" and
                    ' CInt ignores the surrounding spaces, so the format must stay digits
                    ' separated by dashes.
                    If line.UserFields.Fields.Item("U_IXVINOR_LinkAct").Value = "" Then
                        line.UserFields.Fields.Item("U_IXVINOR_LinkAct").Value = rsetTmp.Fields.Item("ClgCode").Value.ToString
                    Else
                        line.UserFields.Fields.Item("U_IXVINOR_LinkAct").Value += " - " & rsetTmp.Fields.Item("ClgCode").Value.ToString
                    End If
                End If
            End If
        Next iCpt
        ' An empty result tells creationDocument that no activity with a positive quantity
        ' matched, so the source line is skipped.
        Return sLignes
    End Function

    ''' <summary>
    ''' Lays out the search box, the sub form and the collapse button from the current form size; it
    ''' runs only once resizable has been set by load.
    ''' </summary>
    Private Shared Sub resizeForm(ByVal sFormUID As String)
        Dim oForm As SAPbouiCOM.Form = SBOforms.Item(sFormUID)

        Dim dHeight As Integer = oForm.Height
        Dim dWidth As Integer = oForm.Width

        Dim oItem As SAPbouiCOM.Item

        'BOX Activités
        oItem = oForm.Items.Item("Recherche")
        oItem.Left = bord
        oItem.Top = bord
        ' The search box stretches from the top margin down to 3 points above the document type
        ' combo and fills the width between the two margins.
        oItem.Height = oForm.Items.Item(sCBDoc).Top - bord - 3
        oItem.Width = dWidth - (2 * bord)

        'SBO_Visu
        oItem = oForm.Items.Item(sSVisu)
        ' The sub form is centred on lSVisu percent of the width: for a width of 800 and an item
        ' 200 wide, Left = 388 - 100 = 288.
        oItem.Left = CInt((lSVisu * dWidth / 100)) - CInt(oItem.Width / 2)
        oItem.Top = CInt((tSVisu * dHeight / 100))
        oItem = Nothing

        'bouton
        oItem = oForm.Items.Item(sBRed)
        ' The collapse button sits 5 points to the left of the expand button, whatever the form
        ' width.
        oItem.Left = oForm.Items.Item(sBDev).Left - 5 - oItem.Width
        oItem = Nothing
    End Sub

    ''' <summary>
    ''' Links every activity code stored in the new document's lines to that document and closes it,
    ''' returning False on the first failure so formDataEvent can cancel the add.
    ''' </summary>
    Private Shared Function MAJActivites(ByVal formType As String, ByVal sFormUID As String, ByVal docEntry As String) As Boolean
        '************************************************************************************************
        '*** MAJ de la fiche activités avec document
        Try
            'Pour une FPP => Mettre à jour l'intervention avec le type de document, le numéro du document, la clôture
            Dim oForm As SAPbouiCOM.Form = SBOforms.Item(sFormUID)
            Dim iDocType As Integer = 0
            Dim oDoc As SAPbobsCOM.Documents
            Dim sMsg As String = ""
            'récupération de la clé primaire du formulaire (Docentry) 
            Select Case formType
                ' Form type "133" reads the document as an invoice and stamps activities with type
                ' 13; "140" reads a delivery note and uses type 15.
                Case "133"
                    oDoc = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oInvoices)
                    iDocType = 13
                    sMsg = "La facture "
                Case "140"
                    oDoc = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oDeliveryNotes)
                    iDocType = 15
                    sMsg = "Le BL "
                ' Any other form type ends here with False before the document object is used.
                Case Else
                    Call SBOTools.SetStatusBarMessage("Il n'y a pas le bon type de formulaire", SAPbouiCOM.BoMessageTime.bmt_Long, True)
                    Return False
            End Select


            'Récupérer la liste des lignes dans les user fields
            If oDoc.GetByKey(docEntry) = False Then
                'message d'erreur
                Throw (New Exception(sMsg & "avec le DocEntry n°" & docEntry.ToString & " n'est pas accessible : " & SBOTools.SBOcomp.GetLastErrorDescription))
            End If

            ' Lines is a cursor, so SetCurrentLine must be called before each read of the user
            ' field.
            Dim oLine As SAPbobsCOM.Document_Lines = oDoc.Lines

            'Parcours des lignes pour lier les activités
            For i As Integer = 0 To oLine.Count - 1
                oLine.SetCurrentLine(i)
                Dim sActivites As String = oLine.UserFields.Fields.Item("U_IXVINOR_LinkAct").Value
                If sActivites <> "" Then
                    ' Each dash-separated part is one activity code; "101 - 102" gives "101 " and
                    ' " 102", both accepted by CInt.
                    For Each sClgCode As String In sActivites.Split("-")
                        Dim oActivite As SAPbobsCOM.Contacts = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oContacts)
                        ' Activities are read one at a time; the first missing activity stops the
                        ' loop, leaving earlier ones already updated.
                        If oActivite.GetByKey(CInt(sClgCode)) = False Then Throw New Exception("L'activité n°" & sClgCode & " n'est pas accessible : " & SBOTools.SBOcomp.GetLastErrorDescription)

                        ' The activity receives the document type and DocEntry of the new document
                        ' and is marked closed, so it no longer counts as unbilled.
                        oActivite.DocType = iDocType
                        oActivite.DocEntry = docEntry
                        oActivite.Closed = SAPbobsCOM.BoYesNoEnum.tYES
                        If oActivite.Update <> 0 Then
                            Throw (New Exception("L'activité n°" & sClgCode & " ne peut pas être mis à jour pour la raison suivante : " & SBOTools.SBOcomp.GetLastErrorDescription))
                        End If

                    Next sClgCode
                End If
            Next i
            ' True is only reached when every listed activity on every line was updated, including
            ' when no line has any code.
            Return True
        Catch ex As Exception
            Call SBOTools.SetStatusBarMessage("ERREUR sur la mise à jour des activités : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Long, True)
            ' The error is shown and False returned, which makes formDataEvent cancel the document
            ' add.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Toggles the clicked leaf row in the grid's selection: it is added if not selected and
    ''' removed if already selected; clicks on group rows are ignored.
    ''' </summary>
    Private Shared Sub GridSelect(ByVal sFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent)

        Dim oGrille As SAPbouiCOM.Grid = SBOforms.Item(sFormUID).Items.Item(pEvent.ItemUID).Specific

        ' With nothing selected, a leaf row is simply added.
        If oGrille.Rows.SelectedRows.Count = 0 Then
            If oGrille.Rows.IsLeaf(pEvent.Row) Then
                oGrille.Rows.SelectedRows.Add(pEvent.Row)
            End If
        ElseIf oGrille.Rows.IsLeaf(pEvent.Row) Then
            Dim Cpt As Integer = 0
            Dim Ligne As Object
            Ligne = oGrille.Rows.SelectedRows.Item(Cpt, SAPbouiCOM.BoOrderType.ot_RowOrder)
            ' Linear search through the selection in row order for the clicked row, stopping at
            ' the last entry.
            Do While Ligne <> pEvent.Row And Cpt < oGrille.Rows.SelectedRows.Count - 1
                Cpt += 1
                Ligne = oGrille.Rows.SelectedRows.Item(Cpt, SAPbouiCOM.BoOrderType.ot_RowOrder)
            Loop

            ' The last value read decides: a match means the row was selected and is removed,
            ' otherwise it is added.
            If Ligne = pEvent.Row Then
                oGrille.Rows.SelectedRows.Remove(Ligne)
            Else
                oGrille.Rows.SelectedRows.Add(pEvent.Row)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Shows the activity grid in place of the sub form and loads it, with the filter only when
    ''' estFiltrable finds a usable criterion; nothing happens unless the form was opened from the
    ''' menu and is on pane 1.
    ''' </summary>
    Private Shared Sub filtrer(ByVal sFormUID As String)
        Dim oForm As SAPbouiCOM.Form = SBOforms.Item(sFormUID)
        Dim sPtEntree As String = oForm.DataSources.UserDataSources.Item("ptEntree").ValueEx

        If sPtEntree = "menu" Then
            'Affichage de la grille de visualisation et filtre
            Select Case oForm.PaneLevel
                Case 1

                    SBOforms.Item(sFormUID).Items.Item(sGActivites).Visible = True
                    SBOforms.Item(sFormUID).Items.Item(sSVisu).Visible = False

                    'Affichage des boutons
                    SBOforms.Item(sFormUID).Items.Item(sBDev).Visible = True
                    SBOforms.Item(sFormUID).Items.Item(sBRed).Visible = True

                    'Chargement des lignes et affichage des nouveaux résultats
                    loadGActivites(sFormUID, estFiltrable(sFormUID))

            End Select
        End If
    End Sub

    ''' <summary>
    ''' Returns True when the date range has both ends filled or any of dossier, responsible or
    ''' client is set; a start date alone with nothing else gives False.
    ''' </summary>
    Private Shared Function estFiltrable(ByVal sFormUID As String) As Boolean
        Dim oUserDataSources As SAPbouiCOM.UserDataSources = SBOforms.Item(sFormUID).DataSources.UserDataSources
        Dim sDDeb As Object = oUserDataSources.Item("DateDeb").ValueEx
        Dim sDFin As Object = oUserDataSources.Item("DateFin").ValueEx
        Dim sDos As Object = oUserDataSources.Item("Dossier").ValueEx
        Dim sResp As Object = oUserDataSources.Item("Resp").ValueEx
        Dim sCli As Object = oUserDataSources.Item("Client").ValueEx

        'vérification s'il reste un champ de recherche renseigné
        Return (sDDeb <> "" And sDFin <> "") Or (sDos <> "") Or (sResp <> "") Or (sCli <> "")

    End Function

    ''' <summary>
    ''' Clears all five filter data sources; loadGActivites calls it when a filtered query returns
    ''' nothing.
    ''' </summary>
    Private Shared Sub initFiltre(ByVal sFormUID As String)
        Dim oUserDataSources As SAPbouiCOM.UserDataSources = SBOforms.Item(sFormUID).DataSources.UserDataSources
        oUserDataSources.Item("DateDeb").ValueEx = ""
        oUserDataSources.Item("DateFin").ValueEx = ""
        oUserDataSources.Item("Dossier").ValueEx = ""
        oUserDataSources.Item("Resp").ValueEx = ""
        oUserDataSources.Item("Client").ValueEx = ""
    End Sub

    ''' <summary>
    ''' Fills the dossier, responsible and client combos from the shared activity query with a
    ''' replaced select clause, each with a blank first entry for "no filter" and entries sorted by
    ''' label.
    ''' </summary>
    Private Shared Sub loadChampsFiltre(ByVal sFormUID As String)
        Try
            'Ajout de la clé libellé sur les 3 listes déroulantes de filtrages
            '*** Chargement de la SQL commune des activités
            '*** Chargement des 2 listes déroulantes de filtre
            'Création du box Dossier
            SBOforms.Item(sFormUID).Items.Item(sTDossier).DisplayDesc = True
            Dim oCodBDossier As SAPbouiCOM.ComboBox
            oCodBDossier = SBOforms.Item(sFormUID).Items.Item(sTDossier).Specific
            If SBOcomp.Version >= "882000" Then oCodBDossier.ExpandType = SAPbouiCOM.BoExpandType.et_DescriptionOnly
            ' The blank entry lets the user return a combo to an empty value, which estFiltrable
            ' treats as not filtering.
            oCodBDossier.ValidValues.Add("", "")
            Dim htDos As New Generic.SortedList(Of String, String) 'tableau de hashage code-nom dossiers
            'Création du box Responsable
            SBOforms.Item(sFormUID).Items.Item(sTResp).DisplayDesc = True
            Dim oCodBRes As SAPbouiCOM.ComboBox
            oCodBRes = SBOforms.Item(sFormUID).Items.Item(sTResp).Specific
            If SBOcomp.Version >= "882000" Then oCodBRes.ExpandType = SAPbouiCOM.BoExpandType.et_DescriptionOnly
            oCodBRes.ValidValues.Add("", "")
            Dim htRes As New Generic.SortedList(Of String, String)
            'création du box clients
            SBOforms.Item(sFormUID).Items.Item(sTClient).DisplayDesc = True
            Dim oCodBClient As SAPbouiCOM.ComboBox
            oCodBClient = SBOforms.Item(sFormUID).Items.Item(sTClient).Specific
            If SBOcomp.Version >= "882000" Then oCodBClient.ExpandType = SAPbouiCOM.BoExpandType.et_DescriptionOnly
            oCodBClient.ValidValues.Add("", "")
            Dim htCli As New Generic.SortedList(Of String, String)

            'Chargement de la liste pour trouver tous les dossiers, responsables et clients
            Dim sSQL As String = TransformReqForCompatibility(My.Resources.res_AssistantFacturation.Req_LoadActivites.Replace(My.Resources.res_AssistantFacturation.StrRemplace_Select, My.Resources.res_AssistantFacturation.StrSelect_LoadChampFiltre), True, False, False)

            ' The query comes from Req_LoadActivites with its select placeholder swapped for the
            ' filter-field select, so the combos show only values that occur in billable
            ' activities.
            Dim oData As DataTable = ADOTools.QueryToDataTable(ADOcnSBO, sSQL, "")
            Dim oRow As DataRow
            Dim sLib As String
            Dim sResp As String
            Dim sCardName As String
            Dim sDossier As String
            Dim sEmpId As String
            Dim sCardCode As String
            For Each oRow In oData.Rows
                ' The SortedList is keyed by the displayed label, so duplicates are dropped and
                ' only the first code seen for a label is kept.
                sLib = oRow.Item("Libelle")
                If htDos.ContainsKey(sLib) = False Then
                    sDossier = oRow.Item("Dossier")
                    htDos.Add(sLib, sDossier)
                End If
                sResp = oRow.Item("Responsable")
                If htRes.ContainsKey(sResp) = False Then
                    sEmpId = oRow.Item("empId")
                    htRes.Add(sResp, sEmpId)
                End If
                sCardName = oRow.Item("CardName")
                If htCli.ContainsKey(sCardName) = False Then
                    sCardCode = oRow.Item("CardCode")
                    htCli.Add(sCardName, sCardCode)
                End If

            Next

            'Affectation des valeurs à la ComboBox des dossiers
            For Each sLib In htDos.Keys
                ' The code becomes the combo value, which loadGActivites compares against, and the
                ' label its description.
                oCodBDossier.ValidValues.Add(htDos.Item(sLib), sLib)
            Next

            'Affectation des valeurs à la ComboBox des responsables
            For Each sResp In htRes.Keys
                oCodBRes.ValidValues.Add(htRes.Item(sResp), sResp)
            Next

            'Affectation des valeurs à la ComboBox des clients
            For Each sCardName In htCli.Keys
                oCodBClient.ValidValues.Add(htCli.Item(sCardName), sCardName)
            Next

        Catch ex As Exception
            Call SBOTools.SetStatusBarMessage("SD-One : frmAssistantFacturation.loadChampsFiltre : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Long, True)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the activity grid and returns 0 when no activity is billable, 1 when the filter found
    ''' nothing and was reset, or 2 when the requested list loaded; the catch path has no Return, so
    ''' it yields the Integer default 0.
    ''' </summary>
    Private Shared Function loadGActivites(ByVal sFormUID As String, ByVal estFiltrer As Boolean) As Integer
        '***************************************************************************************************************
        'Chargement de la liste des activités à facturer
        '***************************************************************************************************************
        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        'Req_LoadActivites
        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        '*** Chargement de la SQL commune des activités
        SBOforms.Item(sFormUID).Freeze(True)
        ' The same Req_LoadActivites resource as loadChampsFiltre is used, with the placeholder
        ' replaced by the grid's select list.
        Try
            Dim sSQL As String = TransformReqForCompatibility(My.Resources.res_AssistantFacturation.Req_LoadActivites.Replace(My.Resources.res_AssistantFacturation.StrRemplace_Select, My.Resources.res_AssistantFacturation.StrSelect_LoadGRActivites), True, False, False)

            '*** Test de l'existance de lignes à facturer sur base des activités
            Dim rsetTmp As SAPbobsCOM.Recordset
            rsetTmp = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' The unfiltered query is run once first only to check that at least one billable
            ' activity exists.
            rsetTmp.DoQuery(sSQL)
            If rsetTmp.RecordCount = 0 Then
                SBOforms.Item(sFormUID).Freeze(False)
                Return 0 'Aucune ligne à facturer, Erreur
            End If

            ' The unfiltered text is kept so it can be reloaded if the filter conditions give an
            ' empty result.
            Dim sSQLDef As String = sSQL

            'Grille des activités
            Dim oGActivites As SAPbouiCOM.Grid

            'Choix de la requête de chargement de la grille des activités
            If estFiltrer = True Then
                '*** Dans le cas d'un filtrage, chargement de la condition SQL supplémentaire en fonction de la saisie des paramètres de filtrage
                Dim oUserDataSources As SAPbouiCOM.UserDataSources = SBOforms.Item(sFormUID).DataSources.UserDataSources
                ' Both dates are parsed even when empty; they are only used when both data sources
                ' are filled.
                Dim dDDeb As Date = SBOTools.DStr2Date(oUserDataSources.Item("DateDeb").ValueEx)
                Dim dDFin As Date = SBOTools.DStr2Date(oUserDataSources.Item("DateFin").ValueEx)
                'vérification date de début informée
                If oUserDataSources.Item("DateDeb").ValueEx <> "" And oUserDataSources.Item("DateFin").ValueEx <> "" Then
                    ' The date range applies to the activity's Recontact column, inclusive at both
                    ' ends through BETWEEN.
                    sSQL &= " AND ""Act"".""Recontact"" BETWEEN '" & SBOTools.Date2Str(dDDeb) & "' AND '" & SBOTools.Date2Str(dDFin) & "'"
                End If
                Dim sDos As String = SBOforms.Item(sFormUID).DataSources.UserDataSources.Item("Dossier").ValueEx
                If sDos <> "" Then
                    ' Single quotes in the value are doubled before it is placed inside the SQL
                    ' literal.
                    sSQL &= " AND ""Act"".""U_IXVINOR_Dossier"" = '" & sDos.Replace("'", "''") & "'"
                End If
                Dim sResp As String = SBOforms.Item(sFormUID).DataSources.UserDataSources.Item("Resp").ValueEx
                If sResp <> "" Then
                    ' The responsible value is the employee ID from the combo, converted to an
                    ' integer before being appended.
                    sSQL &= " AND ""Per"".""empID"" = " & CInt(sResp).ToString
                End If

                Dim sClient As String = SBOforms.Item(sFormUID).DataSources.UserDataSources.Item("Client").ValueEx

                If sClient <> "" Then
                    sSQL &= " AND ""Par"".""CardCode"" = '" & sClient.Replace("'", "''") & "'"
                End If

                oUserDataSources = Nothing
            End If

            oGActivites = SBOforms.Item(sFormUID).Items.Item(sGActivites).Specific
            ' Row selection is switched off so clicks on this grid do not select rows.
            oGActivites.SelectionMode = SAPbouiCOM.BoMatrixSelect.ms_None

            '*** Chargement de la table avec le bon type de Select
            oGActivites.DataTable.ExecuteQuery(sSQL & vbNewLine & "ORDER BY 1, 2, 3, 4, 5, 9")

            ' An empty "Dossier" in the first row is taken as an empty result set.
            If oGActivites.DataTable.GetValue("Dossier", 0) = "" Then
                'Aucun résultat
                initFiltre(sFormUID)
                SBOapp.MessageBox("Le filtre a été désactivé car il n'y a pas de résultat", 1, "Ok")

                'Rechargement de la liste sans filtre
                oGActivites.DataTable.ExecuteQuery(sSQLDef & vbNewLine & "ORDER BY 1, 2, 3, 4, 5, 9")

                'Initialisation des icones de lecture & Couleuts & Dates
                initGridColonne(sFormUID, sGActivites)

                '*** Libération de l'objet formulaire
                SBOforms.Item(sFormUID).Freeze(False)
                Return 1 'Pas de résultats
            End If

            'Reformatage des colonnes
            initGridColonne(sFormUID, sGActivites)

            '*** Libération de l'objet formulaire
            SBOforms.Item(sFormUID).Freeze(False)
            Return 2 'OK

        Catch ex As Exception
            LogError("frmAssistantFacturation.loadGActivites", ex, "")
            SBOforms.Item(sFormUID).Freeze(False)
        End Try
    End Function

    ''' <summary>
    ''' Recomputes "Qté restante" for every grid row sharing the edited row's document and line: the
    ''' document quantity minus the sum of all their quantities to bill, floored at zero.
    ''' </summary>
    Private Shared Sub MAJQuantite(ByVal sFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent)
        Try
            Dim oGrille As SAPbouiCOM.Grid = SBOforms.Item(sFormUID).Items.Item(sGActivites).Specific

            ' The edited row is identified by document number and line number, and all rows with
            ' the same pair share one remaining quantity.
            Dim iDoc As Integer = oGrille.DataTable.GetValue("Document", oGrille.GetDataTableRowIndex(pEvent.Row))
            Dim iLigne As Integer = oGrille.DataTable.GetValue("Ligne", oGrille.GetDataTableRowIndex(pEvent.Row))

            Dim iCpt As Integer = 0
            Dim dQteAFacturer As Double = 0

            For iCpt = 0 To oGrille.DataTable.Rows.Count - 1
                If oGrille.DataTable.GetValue("Document", iCpt) = iDoc And oGrille.DataTable.GetValue("Ligne", iCpt) = iLigne Then
                    ' Sums the quantities to bill across all activities of that document line,
                    ' including the one just edited.
                    dQteAFacturer += oGrille.DataTable.GetValue("Qté à facturer", iCpt)
                End If
            Next iCpt

            For iCpt = 0 To oGrille.DataTable.Rows.Count - 1
                If oGrille.DataTable.GetValue("Document", iCpt) = iDoc And oGrille.DataTable.GetValue("Ligne", iCpt) = iLigne Then
                    ' With "Qté Doc" 10 and quantities 3 and 4 the remaining is 3; with 6 and 7 it
                    ' would be -3 and is stored as 0.
                    Dim dRestant As Double = oGrille.DataTable.GetValue("Qté Doc", iCpt) - dQteAFacturer
                    If dRestant < 0 Then
                        oGrille.DataTable.SetValue("Qté restante", iCpt, 0)
                    Else
                        oGrille.DataTable.SetValue("Qté restante", iCpt, dRestant)
                    End If
                End If
            Next iCpt

            'Libération des ressources
            oGrille = Nothing
        Catch ex As Exception
            Call SBOTools.SetStatusBarMessage("SD-One : frmAssistantFacturation.MAJQuantite : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Long, True)
        End Try
    End Sub

#Region "Vue Création 1"

    ''' <summary>
    ''' Returns the row count of Req_ActivitesExistantes, one row per open document line linked to
    ''' activities; load treats zero as nothing to bill.
    ''' </summary>
    Private Shared Function activitesExistant() As Integer
        '***************************************************************************************************************
        'Existence des lignes à facturer
        '***************************************************************************************************************

        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        'Req_ActivitesExistant est une requête spéciale qui rend 1 ligne pour chaque ligne de document non clôturée
        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        Dim sSQL As String = TransformReqForCompatibility(My.Resources.res_AssistantFacturation.Req_ActivitesExistantes, True, False, False)

        Dim rtmp As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        '*** Test de l'existence d'activités liées au document
        rtmp.DoQuery(sSQL)

        Return rtmp.RecordCount
    End Function

#End Region

#Region "Vue Création 2"

    ''' <summary>
    ''' Loads the template order line grid with only the lines in htLines, whose "DocNum,LineNum"
    ''' values become an OR list of pairs appended to Req_GLineModel.
    ''' </summary>
    Private Shared Sub loadGLineModel(ByVal sFormUID As String, ByRef htLines As Hashtable)
        '***************************************************************************************************************
        ' Chargement de la liste des lignes à traiter
        '***************************************************************************************************************
        SBOforms.Item(sFormUID).Freeze(True)

        ' The resource ends before the WHERE; itemEvent calls this only when the table is not
        ' empty, so at least one condition always follows.
        Dim sSQL As String = TransformReqForCompatibility(My.Resources.res_AssistantFacturation.Req_GLineModel, True, False, False) & " WHERE "

        Dim first As Integer = 0
        For Each sLine As String In htLines.Values
            Dim sDocNum As String = sLine.Split(",")(0)
            Dim sLineNum As String = sLine.Split(",")(1)
            If first <> 0 Then
                sSQL &= " OR "
            End If
            ' Two entries "1250,3" and "1250,4" produce (T0."DocNum" = 1250 AND T1."LineNum" = 3)
            ' OR (T0."DocNum" = 1250 AND T1."LineNum" = 4).
            sSQL &= "(T0.""DocNum"" = " & sDocNum & " AND T1.""LineNum"" = " & sLineNum & ")"
            first += 1
        Next

        '*** Chargement de la table avec le bon type de Select
        CType(SBOforms.Item(sFormUID).Items.Item(sGLineModel).Specific, SAPbouiCOM.Grid).DataTable.ExecuteQuery(sSQL)

        ' Column formatting is applied after the query, since ExecuteQuery rebuilds the grid
        ' columns.
        initGridColonne(sFormUID, sGLineModel)

        SBOforms.Item(sFormUID).Freeze(False)
    End Sub

#End Region

#Region "Vue Création 3"

    ''' <summary>
    ''' For each row ticked "Y" in "Clôturer la ligne", loads the template order and closes the
    ''' matching line with one Update per line; a failed update is reported and the loop carries on.
    ''' </summary>
    Private Shared Sub fermetureLignes(ByVal sFormUID As String)
        '************************************************************************************************
        '*** Clôture des lignes déclarée comme clôturée par la ligne
        Dim gLignesModeles As SAPbouiCOM.Grid = SBOforms.Item(sFormUID).Items.Item(sGLineModel).Specific

        For iCpt As Integer = 0 To gLignesModeles.DataTable.Rows.Count - 1
            If gLignesModeles.DataTable.GetValue("Clôturer la ligne", iCpt) = "Y" Then
                Dim oCmdModeles As SAPbobsCOM.Documents = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oOrders)
                ' The order number is the text before the first "-" of "Commande Modèle + Client";
                ' clsDocs.GetDocEntry with "RDR" gives the key passed to GetByKey.
                oCmdModeles.GetByKey(clsDocs.GetDocEntry("RDR", gLignesModeles.DataTable.GetValue("Commande Modèle + Client", iCpt).ToString.Split("-")(0)))
                'Recherche du numéro de ligne
                Dim oLines As SAPbobsCOM.Document_Lines = oCmdModeles.Lines
                For iCptL As Integer = 0 To oLines.Count - 1
                    oLines.SetCurrentLine(iCptL)
                    ' The grid's "Ligne" value is compared with the order line's LineNum, and only
                    ' that line's status is changed.
                    If oLines.LineNum = gLignesModeles.DataTable.GetValue("Ligne", iCpt).ToString Then
                        oLines.LineStatus = SAPbobsCOM.BoStatus.bost_Close
                        lRetCode = oCmdModeles.Update()
                        If lRetCode <> 0 Then
                            '*** Message d'erreur
                            Call SBOTools.SetStatusBarMessage("La clôture de la ligne a échoué", SAPbouiCOM.BoMessageTime.bmt_Long, True)
                        End If
                        ' Stops scanning once the line is found, since a LineNum occurs once per
                        ' order.
                        Exit For
                    End If
                Next iCptL
            End If
        Next iCpt

    End Sub

#End Region

    ''' <summary>
    ''' Fills the text grid with text-type lines (LineType 'T') of the orders referenced by rows
    ''' with a positive quantity, ordered by LineSeq, and returns False when there are none.
    ''' </summary>
    Private Shared Function loadGTexte(ByVal sFormUID As String) As Boolean
        '***************************************************************************************************************
        ' Chargement de la liste des lignes à traiter
        '***************************************************************************************************************

        SBOforms.Item(sFormUID).Freeze(True)

        ' The WHERE clause opens a parenthesis closed after the OR list, so the LineType condition
        ' applies to every listed order.
        Dim sSQL As String = TransformReqForCompatibility(My.Resources.res_AssistantFacturation.Req_GText, True, False, False) & " WHERE ("

        Dim oGActivites As SAPbouiCOM.Grid = SBOforms.Item(sFormUID).Items.Item(sGActivites).Specific

        Dim Cpt As Integer = 0
        Dim First As Boolean = False
        For Cpt = 0 To oGActivites.DataTable.Rows.Count - 1
            ' Only rows with something to bill add their "Commande" number; the same number may
            ' appear several times in the OR list.
            If oGActivites.DataTable.GetValue("Qté à facturer", Cpt) > 0 Then
                If First = True Then
                    sSQL &= " OR "
                Else
                    First = True
                End If
                sSQL &= " T1.""DocNum"" = " & oGActivites.DataTable.GetValue("Commande", Cpt).ToString
            End If
        Next Cpt

        ' Restricting to LineType 'T' keeps only text lines, and LineSeq keeps them in document
        ' order.
        sSQL &= ") AND ""LineType"" = 'T' ORDER BY T0.""LineSeq"""

        Dim rtmp As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        rtmp.DoQuery(sSQL)

        ' When no text line exists the grid is left untouched and the form is unfrozen before
        ' returning False.
        If rtmp.RecordCount = 0 Then
            SBOforms.Item(sFormUID).Freeze(False)
            Return False 'Aucune ligne de texte à afficher
        End If

        Dim oGTexte As SAPbouiCOM.Grid = SBOforms.Item(sFormUID).Items.Item(sGTexte).Specific

        ' Single selection mode is set before loading, so GridSelect works on a grid that allows
        ' selecting rows.
        oGTexte.SelectionMode = SAPbouiCOM.BoMatrixSelect.ms_Single
        oGTexte.DataTable.ExecuteQuery(sSQL)

        'Initialisation des icones de lecture & Couleurs & Dates
        initGridColonne(sFormUID, sGTexte)

        SBOforms.Item(sFormUID).Freeze(False)
        Return True
    End Function
#End Region

End Class
