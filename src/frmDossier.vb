' Opens SAP Business One dossier forms and loads a dossier into them, either from a direct call or
' after a selection in frmSelect. Load builds a new frmDossier with the requested code and runs
' its LoadInThread on a background thread. The shared thread T lets a new load start only when no
' earlier load thread is still running. The shared ColForms table maps form UIDs to their
' frmDossier instances, and the frmSelect handlers use it to find the form that started the
' selection.
Imports SAPbouiCOM
Imports SAPbobsCOM
Imports IXVINOR_SBOClass
Imports IXVINOR_SBOClass.SBOTools
Imports IXVINOR_ClassLib

Public Partial Class frmDossier

#Region "Champs"
    Private Shared IXVINOR_Dossiers As Integer = 0
    Private Shared IXVINOR_Sel As Integer = 0

    '#################################################################################################
    '### DECLARATION DES CHAMPS OBLIGATOIRES                                                       ###
    '### Chaque ligne est composée ("Identifiant champs:Libellé")                                  ###
    '#################################################################################################
    Private Shared Champ_Obligatoires() As String = New String() {"tNewDos:Code Dossier", _
                                                                "cTypeDoss:Type Dossier", _
                                                                "tCodeCli:Code client", _
                                                                "cService:Service", _
                                                                "tDebDos:Date de début", _
                                                                "cStatDos:Statut", _
                                                                "cOwner:Responsable", _
                                                                "cComercial:Commercial", _
                                                                "tLibDos:Libellé"}
    ''' <summary>
    ''' Code of the dossier to open. It is set by Load or by the selection handler before
    ''' LoadInThread runs, and it stays Nothing when no code is given.
    ''' </summary>
    Private CodeDossier As String = Nothing
    ''' <summary>
    ''' Holds "N" or "Y". Load sets it to "Y" only when creating from an order that has both a
    ''' DocEntry and a dossier type.
    ''' </summary>
    Private modeCreation As String = "N"
    Private docEntryCommande As String = Nothing
    Private typeDossierCmd As String = Nothing
    Private Shared ExpandedTask As Boolean = False

    'Gestion des threads
    Private Shared T As Threading.Thread = Nothing

    Private Shared ReadOnly Property DefaultFolder() As String
        Get
            ' The user name passes through StrClean before it is joined into the SQL text. The
            ' query finds the user's department through OUSR.Department.
            Dim DefFolder As String = SBOTools.GetSelect("Select OUDP.""U_IXVINOR_DefFolder"" from OUDP inner join OUSR on OUDP.""Code"" = OUSR.""Department"" where OUSR.""USER_CODE"" = '" & StrClean(modSDOne.SBOcomp.UserName, False) & "'")
            ' A result of "-1", or none (a user without department), counts as no department folder,
            ' and the folder then falls back to "1".
            If DefFolder <> "-1" AndAlso DefFolder <> "" Then Return DefFolder
            Return "1"
        End Get
    End Property

    Private FormUid As String
    Private SboForm As SAPbouiCOM.Form
    Private SboFormItems As SAPbouiCOM.Items
    Private SboUserDataSources As SAPbouiCOM.UserDataSources
    Private ZeGridMarge As SAPbouiCOM.Grid
    Private ZeGridDoc As SAPbouiCOM.Grid
    Private ZeGridFrais As SAPbouiCOM.Grid
    Private ZeGridTemp As SAPbouiCOM.Grid
    Private ZeGridTache As SAPbouiCOM.Grid
    Private HasGenZuAdded As Boolean = False
    ''' <summary>
    ''' Keyed by form UID, with frmDossier instances as values. Both handlers check ContainsKey, so
    ''' selections made for unregistered forms are ignored.
    ''' </summary>
    Private Shared ColForms As New Hashtable
    Private Shared WithEvents FrmSelect As frmSelect
#End Region

    ''' <summary>
    ''' Acts only when exactly one item is selected. The Collection is 1-based, so Colselected(1) is
    ''' that item. A fresh form is loaded here on the calling thread, not on T.
    ''' </summary>
    Private Shared Sub FrmSelect_SelectComplete_Continue(ParentFormUid As String, Colselected As Collection) Handles FrmSelect.SelectComplete_Continue
        If ColForms.ContainsKey(ParentFormUid) AndAlso Colselected.Count = 1 Then
            Dim dossierForm As New frmDossier With {.CodeDossier = Colselected(1).ToString()}
            dossierForm.LoadInThread()
        End If
    End Sub

    Private Shared Sub FrmSelect_SelectCompleted(ParentFormUid As String, Colselected As Collection) Handles FrmSelect.SelectCompleted
        ' Also requires the parent form to still exist in the UI. The form is brought to front
        ' before the chosen dossier is reloaded into it.
        If ColForms.ContainsKey(ParentFormUid) AndAlso SBOTools.FormExists(ParentFormUid) AndAlso Colselected.Count = 1 Then
            CType(ColForms(ParentFormUid), frmDossier).SboForm.Select()
            CType(ColForms(ParentFormUid), frmDossier).LoadDossier(Colselected(1).ToString(), False)
        End If
    End Sub

    Public Shared Sub Load(Optional pCodeDossier As String = Nothing, Optional creation As Boolean = False, Optional DocEntryCmd As String = Nothing, Optional TypeDosCmd As String = Nothing)
        Dim dossierForm As New frmDossier
        dossierForm.CodeDossier = pCodeDossier
        If creation Then
            ' Creation needs the order's DocEntry. Without it, a status-bar error is shown and
            ' nothing opens.
            If DocEntryCmd <> "" And DocEntryCmd <> Nothing Then
                dossierForm.modeCreation = "Y"
                dossierForm.docEntryCommande = DocEntryCmd
                ' A blank dossier type also aborts, with its own status-bar message.
                If TypeDosCmd <> "" Then
                    dossierForm.typeDossierCmd = TypeDosCmd
                Else
                    SBOTools.SetStatusBarMessage("La ZU SD-One 'Type de dossier' dans la commande n'est pas renseigné", BoMessageTime.bmt_Short, True)
                    Return
                End If
                ' If an earlier load thread is still alive, no thread starts and the request ends
                ' without loading.
                If T Is Nothing OrElse Not T.IsAlive Then
                    T = New Threading.Thread(AddressOf dossierForm.LoadInThread)
                    T.Start()
                    Return
                End If
            Else
                SBOTools.SetStatusBarMessage("Impossible de créer la dossier car la commande n'est pas créer.", BoMessageTime.bmt_Short, True)
                Return
            End If
        ElseIf T Is Nothing OrElse Not T.IsAlive Then
            T = New Threading.Thread(AddressOf dossierForm.LoadInThread)
            T.Start()
        End If
    End Sub

End Class
