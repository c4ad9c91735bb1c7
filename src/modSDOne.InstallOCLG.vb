' Ensures that table OCLG carries the SD-One user-defined fields and their indexes, creating
' whatever is missing and restoring descriptions that differ from the expected text. For each
' field, CheckInstallOCLG asks SBOTools whether the field exists. If it does not, it builds a
' fresh UserFieldsMD through SBOcomp and adds it; otherwise it compares the stored description and
' renames the field on mismatch. Index checks follow the block of the field they cover. Every
' failed Add, Update, rename or index creation goes to Fatal with SBOcomp's last error text, and
' the ByRef flag modif is only ever set to True so the caller can tell whether the schema changed.
Partial Module modSDOne

    '================================================================================
    '   COMPANY
    '================================================================================

    '================================================================================
    '   INSTALLATION : OBJETS COMMUNS
    '================================================================================
    Private Sub CheckInstallOCLG(ByRef modif As Boolean)
        ' One metadata variable serves every block; it is set to Nothing after each use, so the
        ' next block always starts from a new object obtained from SBOcomp.
        Dim oUDTMD As SAPbobsCOM.UserFieldsMD

        ' Pattern repeated for each field: if absent, the field is created with the Type, SubType
        ' and Size below; if present, only its description is compared and rewritten, so the type,
        ' subtype or size of an existing field is never changed by this routine.
        If Not IXVINOR_SBOClass.SBOTools.UDFExists("OCLG", "IXVINOR_Taux") Then
            oUDTMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDTMD.TableName = "OCLG"
            oUDTMD.Name = "IXVINOR_Taux"
            oUDTMD.Description = "SD-One : Taux horaire"
            ' db_Float with st_Price stores the hourly rate as a price-formatted decimal rather
            ' than a quantity.
            oUDTMD.Type = SAPbobsCOM.BoFieldTypes.db_Float
            oUDTMD.SubType = SAPbobsCOM.BoFldSubTypes.st_Price
            ' Add returns zero on success, so any other code is treated as a failure and reported
            ' with the DI API's last error description.
            If oUDTMD.Add() <> 0 Then Fatal("Impossible de créer le champ 'IXVINOR_Taux' pour la table 'OCLG' : " & SBOcomp.GetLastErrorDescription)
            oUDTMD = Nothing
            ' modif is raised on every creation, rename or update but never reset here, so the
            ' caller must set it to False beforehand to detect changes.
            modif = True
        ElseIf IXVINOR_SBOClass.SBOTools.GetUDFDescription("OCLG", "IXVINOR_Taux") <> "SD-One : Taux horaire" Then
            ' RenameUDF follows the same convention as Add, with a non-zero return meaning
            ' failure.
            If IXVINOR_SBOClass.SBOTools.RenameUDF("OCLG", "IXVINOR_Taux", "SD-One : Taux horaire") <> 0 Then Fatal("Impossible de modifier le champ 'IXVINOR_Taux' pour la table 'OCLG' : " & SBOcomp.GetLastErrorDescription)
            modif = True
        End If
        If Not IXVINOR_SBOClass.SBOTools.UDFExists("OCLG", "IXVINOR_Dossier") Then
            oUDTMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDTMD.TableName = "OCLG"
            oUDTMD.Name = "IXVINOR_Dossier"
            oUDTMD.Description = "SD-One : Dossier"
            oUDTMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' Size 8 limits the dossier reference to 8 characters in this column.
            oUDTMD.Size = 8
            If oUDTMD.Add() <> 0 Then Fatal("Impossible de créer le champ 'IXVINOR_Dossier' pour la table 'OCLG' : " & SBOcomp.GetLastErrorDescription)
            oUDTMD = Nothing
            modif = True
        Else
            ' Same description check as the ElseIf form used for the other fields, written here as
            ' a nested If.
            If IXVINOR_SBOClass.SBOTools.GetUDFDescription("OCLG", "IXVINOR_Dossier") <> "SD-One : Dossier" Then
                If IXVINOR_SBOClass.SBOTools.RenameUDF("OCLG", "IXVINOR_Dossier", "SD-One : Dossier") <> 0 Then Fatal("Impossible de modifier le champ 'IXVINOR_Dossier' pour la table 'OCLG' : " & SBOcomp.GetLastErrorDescription)
                modif = True
            End If
        End If
        ' Index checks run whether or not the field was just created, so an index that is missing
        ' is rebuilt on any later run; creating an index leaves modif unchanged.
        If Not IXVINOR_SBOClass.SBOTools.IndexExists("OCLG", "IDossier") Then
            If IXVINOR_SBOClass.SBOTools.CreateIndex("OCLG", "IDossier", "IXVINOR_Dossier", False) <> 0 Then Fatal("Impossible de créer l'index 'IDossier' pour la table 'OCLG' : " & SBOcomp.GetLastErrorDescription)
        End If

        If Not IXVINOR_SBOClass.SBOTools.UDFExists("OCLG", "IXVINOR_Trajet") Then
            oUDTMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDTMD.TableName = "OCLG"
            oUDTMD.Name = "IXVINOR_Trajet"
            oUDTMD.Description = "SD-One : Trajet (H)"
            oUDTMD.Type = SAPbobsCOM.BoFieldTypes.db_Float
            ' Hour counts use st_Quantity, so they are formatted as quantities while the rate
            ' above is formatted as a price.
            oUDTMD.SubType = SAPbobsCOM.BoFldSubTypes.st_Quantity
            If oUDTMD.Add() <> 0 Then Fatal("Impossible de créer le champ 'IXVINOR_Trajet' pour la table 'OCLG' : " & SBOcomp.GetLastErrorDescription)
            oUDTMD = Nothing
            modif = True
        ElseIf IXVINOR_SBOClass.SBOTools.GetUDFDescription("OCLG", "IXVINOR_Trajet") <> "SD-One : Trajet (H)" Then
            If IXVINOR_SBOClass.SBOTools.RenameUDF("OCLG", "IXVINOR_Trajet", "SD-One : Trajet (H)") <> 0 Then Fatal("Impossible de modifier le champ 'IXVINOR_Trajet' pour la table 'OCLG' : " & SBOcomp.GetLastErrorDescription)
            modif = True
        End If
        ' Same create-or-rename pattern as for the travel hours, holding the effective working
        ' hours.
        If Not IXVINOR_SBOClass.SBOTools.UDFExists("OCLG", "IXVINOR_Effectif") Then
            oUDTMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDTMD.TableName = "OCLG"
            oUDTMD.Name = "IXVINOR_Effectif"
            oUDTMD.Description = "SD-One : Travail effectif (H)"
            oUDTMD.Type = SAPbobsCOM.BoFieldTypes.db_Float
            oUDTMD.SubType = SAPbobsCOM.BoFldSubTypes.st_Quantity
            If oUDTMD.Add() <> 0 Then Fatal("Impossible de créer le champ 'IXVINOR_Effectif' pour la table 'OCLG' : " & SBOcomp.GetLastErrorDescription)
            oUDTMD = Nothing
            modif = True
        ElseIf IXVINOR_SBOClass.SBOTools.GetUDFDescription("OCLG", "IXVINOR_Effectif") <> "SD-One : Travail effectif (H)" Then
            If IXVINOR_SBOClass.SBOTools.RenameUDF("OCLG", "IXVINOR_Effectif", "SD-One : Travail effectif (H)") <> 0 Then Fatal("Impossible de modifier le champ 'IXVINOR_Effectif' pour la table 'OCLG' : " & SBOcomp.GetLastErrorDescription)
            modif = True
        End If
        ' Lunch break hours, built the same way as the two other hour fields.
        If Not IXVINOR_SBOClass.SBOTools.UDFExists("OCLG", "IXVINOR_Pause") Then
            oUDTMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDTMD.TableName = "OCLG"
            oUDTMD.Name = "IXVINOR_Pause"
            oUDTMD.Description = "SD-One : Pause déjeuner (H)"
            oUDTMD.Type = SAPbobsCOM.BoFieldTypes.db_Float
            oUDTMD.SubType = SAPbobsCOM.BoFldSubTypes.st_Quantity
            If oUDTMD.Add() <> 0 Then Fatal("Impossible de créer le champ 'IXVINOR_Pause' pour la table 'OCLG' : " & SBOcomp.GetLastErrorDescription)
            oUDTMD = Nothing
            modif = True
        ElseIf IXVINOR_SBOClass.SBOTools.GetUDFDescription("OCLG", "IXVINOR_Pause") <> "SD-One : Pause déjeuner (H)" Then
            If IXVINOR_SBOClass.SBOTools.RenameUDF("OCLG", "IXVINOR_Pause", "SD-One : Pause déjeuner (H)") <> 0 Then Fatal("Impossible de modifier le champ 'IXVINOR_Pause' pour la table 'OCLG' : " & SBOcomp.GetLastErrorDescription)
            modif = True
        End If

        '=== Document Lié ===
        If Not IXVINOR_SBOClass.SBOTools.UDFExists("OCLG", "IXVINOR_LinkedOrder") Then
            oUDTMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDTMD.TableName = "OCLG"
            oUDTMD.Name = "IXVINOR_LinkedOrder"
            oUDTMD.Description = "SD-One : Document lié"
            oUDTMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDTMD.SubType = SAPbobsCOM.BoFldSubTypes.st_None
            ' The linked document reference is stored as text of at most 20 characters.
            oUDTMD.Size = 20
            If oUDTMD.Add() <> 0 Then Fatal("Impossible de créer le champ 'IXVINOR_LinkedOrder' pour la table 'OCLG' : " & SBOcomp.GetLastErrorDescription)
            oUDTMD = Nothing
            modif = True
        ElseIf IXVINOR_SBOClass.SBOTools.GetUDFDescription("OCLG", "IXVINOR_LinkedOrder") <> "SD-One : Document lié" Then
            If IXVINOR_SBOClass.SBOTools.RenameUDF("OCLG", "IXVINOR_LinkedOrder", "SD-One : Document lié") <> 0 Then Fatal("Impossible de renommer le champ 'IXVINOR_LinkedOrder' de la table 'OCLG' : " & SBOcomp.GetLastErrorDescription)
            modif = True
        End If
        If Not IXVINOR_SBOClass.SBOTools.IndexExists("OCLG", "ILinkOrdr") Then
            ' Built only after IXVINOR_LinkedOrder has been ensured above, so the column exists
            ' when the index is created.
            If IXVINOR_SBOClass.SBOTools.CreateIndex("OCLG", "ILinkOrdr", "IXVINOR_LinkedOrder", False) <> 0 Then Fatal("Impossible de créer l'index 'ILinkedOrder' pour la table 'OCLG' : " & SBOcomp.GetLastErrorDescription)
        End If

        If Not IXVINOR_SBOClass.SBOTools.UDFExists("OCLG", "IXVINOR_LinkedObj") Then
            oUDTMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDTMD.TableName = "OCLG"
            oUDTMD.Name = "IXVINOR_LinkedObj"
            oUDTMD.Description = "SD-One : Type de document"
            oUDTMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDTMD.SubType = SAPbobsCOM.BoFldSubTypes.st_None
            ' Size 2 is just wide enough for the longest listed code, "13" or "17", and "-" also
            ' fits.
            oUDTMD.Size = 2
            ' Each entry is filled in before ValidValues.Add() is called. "-" is listed first and
            ' set as DefaultValue, so a record starts as 'Aucun' unless a document type is chosen.
            oUDTMD.ValidValues.Value = "-"
            oUDTMD.ValidValues.Description = "Aucun"
            oUDTMD.ValidValues.Add()
            oUDTMD.ValidValues.Value = "13"
            oUDTMD.ValidValues.Description = "Facture de prépaiement"
            oUDTMD.ValidValues.Add()
            oUDTMD.ValidValues.Value = "17"
            oUDTMD.ValidValues.Description = "Commande"
            oUDTMD.ValidValues.Add()
            oUDTMD.DefaultValue = "-"
            If oUDTMD.Add() <> 0 Then Fatal("Impossible de créer le champ 'IXVINOR_LinkedObj' pour la table 'OCLG' : " & SBOcomp.GetLastErrorDescription)
            oUDTMD = Nothing
            modif = True
        Else
            ' For a field that already exists, its metadata is loaded by table and numeric field
            ' ID, so its valid values can be inspected and extended.
            oUDTMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            If oUDTMD.GetByKey("OCLG", IXVINOR_SBOClass.SBOTools.GetFieldID("OCLG", "IXVINOR_LinkedObj")) Then
                ' Only a count of exactly 2 triggers the upgrade. For example, a field holding
                ' {13, 17} becomes {13, 17, -} with default "-". At 3 entries, or any other count,
                ' nothing is touched, so repeated runs never add "-" twice.
                If oUDTMD.ValidValues.Count = 2 Then
                    ' Add() comes before the assignments here, so "-" and "Aucun" fill the newly
                    ' appended row instead of overwriting one of the two existing entries.
                    oUDTMD.ValidValues.Add()
                    oUDTMD.ValidValues.Value = "-"
                    oUDTMD.ValidValues.Description = "Aucun"
                    oUDTMD.DefaultValue = "-"
                    ' Update writes the new entry and the default back to the existing field; a
                    ' non-zero result is fatal, as with Add.
                    If oUDTMD.Update() <> 0 Then Fatal("Impossible de mettre à jour le champ 'IXVINOR_LinkedObj' pour la table 'OCLG' : " & SBOcomp.GetLastErrorDescription)
                    modif = True
                End If
            End If
            ' Released whether or not GetByKey found the field. A failed lookup silently skips the
            ' valid-value upgrade but still reaches the description check below.
            oUDTMD = Nothing
            If IXVINOR_SBOClass.SBOTools.GetUDFDescription("OCLG", "IXVINOR_LinkedObj") <> "SD-One : Type de document" Then
                If IXVINOR_SBOClass.SBOTools.RenameUDF("OCLG", "IXVINOR_LinkedObj", "SD-One : Type de document") <> 0 Then Fatal("Impossible de modifier le champ 'IXVINOR_LinkedObj' pour la table 'OCLG' : " & SBOcomp.GetLastErrorDescription)
                modif = True
            End If
        End If
            ' Despite the deeper indentation, this and every remaining block sit outside the
            ' LinkedObj If, so they run on every call.
            If Not IXVINOR_SBOClass.SBOTools.IndexExists("OCLG", "ILinkedObj") Then
                If IXVINOR_SBOClass.SBOTools.CreateIndex("OCLG", "ILinkedObj", "IXVINOR_LinkedObj", False) <> 0 Then Fatal("Impossible de créer l'index 'ILinkedObj' pour la table 'OCLG' : " & SBOcomp.GetLastErrorDescription)
            End If

            If Not IXVINOR_SBOClass.SBOTools.UDFExists("OCLG", "IXVINOR_LinkOrdrL") Then
                oUDTMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                oUDTMD.TableName = "OCLG"
                oUDTMD.Name = "IXVINOR_LinkOrdrL"
                oUDTMD.Description = "SD-One : Ligne de document"
                ' db_Numeric with no size given holds the linked document line as a whole number;
                ' its index follows right after.
                oUDTMD.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
                oUDTMD.SubType = SAPbobsCOM.BoFldSubTypes.st_None
                If oUDTMD.Add() <> 0 Then Fatal("Impossible de créer le champ 'IXVINOR_LinkedOrderLine' pour la table 'OCLG' : " & SBOcomp.GetLastErrorDescription)
                oUDTMD = Nothing
                modif = True
            ElseIf IXVINOR_SBOClass.SBOTools.GetUDFDescription("OCLG", "IXVINOR_LinkOrdrL") <> "SD-One : Ligne de document" Then
                If IXVINOR_SBOClass.SBOTools.RenameUDF("OCLG", "IXVINOR_LinkOrdrL", "SD-One : Ligne de document") <> 0 Then Fatal("Impossible de renommer le champ 'IXVINOR_LinkOrdrL' de la table 'OCLG' : " & SBOcomp.GetLastErrorDescription)
                modif = True
            End If
            If Not IXVINOR_SBOClass.SBOTools.IndexExists("OCLG", "ILinkOrdrL") Then
                If IXVINOR_SBOClass.SBOTools.CreateIndex("OCLG", "ILinkOrdrL", "IXVINOR_LinkOrdrL", False) <> 0 Then Fatal("Impossible de créer l'index 'ILinkOrdrL' pour la table 'OCLG' : " & SBOcomp.GetLastErrorDescription)
            End If

            '=== Tâche lié =============================================================
            If Not IXVINOR_SBOClass.SBOTools.UDFExists("OCLG", "IXVINOR_LinkedTache") Then
                ' Linked task reference, stored like the linked document as text of at most 20
                ' characters and indexed below.
                oUDTMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                oUDTMD.TableName = "OCLG"
                oUDTMD.Name = "IXVINOR_LinkedTache"
                oUDTMD.Description = "SD-One : Tâche liée"
                oUDTMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                oUDTMD.SubType = SAPbobsCOM.BoFldSubTypes.st_None
                oUDTMD.Size = 20
                If oUDTMD.Add() <> 0 Then Fatal("Impossible de créer le champ 'IXVINOR_LinkedTache' pour la table 'OCLG' : " & SBOcomp.GetLastErrorDescription)
                oUDTMD = Nothing
                modif = True
            ElseIf IXVINOR_SBOClass.SBOTools.GetUDFDescription("OCLG", "IXVINOR_LinkedTache") <> "SD-One : Tâche liée" Then
                If IXVINOR_SBOClass.SBOTools.RenameUDF("OCLG", "IXVINOR_LinkedTache", "SD-One : Tâche liée") <> 0 Then Fatal("Impossible de renommer le champ 'IXVINOR_LinkedTache' de la table 'OCLG' : " & SBOcomp.GetLastErrorDescription)
                modif = True
            End If
            If Not IXVINOR_SBOClass.SBOTools.IndexExists("OCLG", "ILinkTache") Then
                ' As with the other indexes, failure here is fatal, and success does not mark
                ' modif.
                If IXVINOR_SBOClass.SBOTools.CreateIndex("OCLG", "ILinkTache", "IXVINOR_LinkedTache", False) <> 0 Then Fatal("Impossible de créer l'index 'ILinkedTache' pour la table 'OCLG' : " & SBOcomp.GetLastErrorDescription)
            End If

            '=== Facturable ============================================================
            If Not IXVINOR_SBOClass.SBOTools.UDFExists("OCLG", "IXVINOR_Facturabl") Then
                ' Billable flag, restricted by valid values to Y or N.
                oUDTMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                oUDTMD.TableName = "OCLG"
                oUDTMD.Name = "IXVINOR_Facturabl"
                oUDTMD.Description = "SD-One : Facturable"
                oUDTMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                oUDTMD.SubType = SAPbobsCOM.BoFldSubTypes.st_None
                oUDTMD.Size = 2
                oUDTMD.ValidValues.Value = "Y"
                oUDTMD.ValidValues.Description = "Oui"
                oUDTMD.ValidValues.Add()
                oUDTMD.ValidValues.Value = "N"
                oUDTMD.ValidValues.Description = "Non"
                ' No DefaultValue is set, unlike IXVINOR_LinkedObj, so a new record gets no preset
                ' Y or N from the field definition.
                oUDTMD.ValidValues.Add()
                If oUDTMD.Add() <> 0 Then Fatal("Impossible de créer le champ 'IXVINOR_Facturabl' pour la table 'OCLG' : " & SBOcomp.GetLastErrorDescription)
                oUDTMD = Nothing
                modif = True
            ElseIf IXVINOR_SBOClass.SBOTools.GetUDFDescription("OCLG", "IXVINOR_Facturabl") <> "SD-One : Facturable" Then
                If IXVINOR_SBOClass.SBOTools.RenameUDF("OCLG", "IXVINOR_Facturabl", "SD-One : Facturable") <> 0 Then Fatal("Impossible de renommer le champ 'IXVINOR_Facturabl' de la table 'OCLG' : " & SBOcomp.GetLastErrorDescription)
                modif = True
            End If
            If Not IXVINOR_SBOClass.SBOTools.IndexExists("OCLG", "IFacturabl") Then
                ' The index on the billable flag is created on any run where it is missing,
                ' including runs where the field already existed.
                If IXVINOR_SBOClass.SBOTools.CreateIndex("OCLG", "IFacturabl", "IXVINOR_Facturabl", False) <> 0 Then Fatal("Impossible de créer l'index 'IFacturabl' pour la table 'OCLG' : " & SBOcomp.GetLastErrorDescription)
            End If

            '=== Faturation HT =========================================================
            If Not IXVINOR_SBOClass.SBOTools.UDFExists("OCLG", "IXVINOR_FactuHT") Then
                ' Pre-tax billing amount, a price-formatted decimal like the hourly rate.
                oUDTMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                oUDTMD.TableName = "OCLG"
                oUDTMD.Name = "IXVINOR_FactuHT"
                oUDTMD.Description = "SD-One : Facturation HT"
                oUDTMD.Type = SAPbobsCOM.BoFieldTypes.db_Float
                ' st_Price here matches IXVINOR_Taux, so both money fields follow price
                ' formatting.
                oUDTMD.SubType = SAPbobsCOM.BoFldSubTypes.st_Price
                If oUDTMD.Add() <> 0 Then Fatal("Impossible de créer le champ 'IXVINOR_FactuHT' pour la table 'OCLG' : " & SBOcomp.GetLastErrorDescription)
                oUDTMD = Nothing
                modif = True
            ElseIf IXVINOR_SBOClass.SBOTools.GetUDFDescription("OCLG", "IXVINOR_FactuHT") <> "SD-One : Facturation HT" Then
                If IXVINOR_SBOClass.SBOTools.RenameUDF("OCLG", "IXVINOR_FactuHT", "SD-One : Facturation HT") <> 0 Then Fatal("Impossible de renommer le champ 'IXVINOR_FactuHT' de la table 'OCLG' : " & SBOcomp.GetLastErrorDescription)
                modif = True
            End If
            If Not IXVINOR_SBOClass.SBOTools.IndexExists("OCLG", "IFactuHT") Then
                ' Last step. On return, modif is True if any field in this routine was created,
                ' renamed or updated, and otherwise keeps the caller's value.
                If IXVINOR_SBOClass.SBOTools.CreateIndex("OCLG", "IFactuHT", "IXVINOR_FactuHT", False) <> 0 Then Fatal("Impossible de créer l'index 'IFactuHT' pour la table 'OCLG' : " & SBOcomp.GetLastErrorDescription)
            End If
    End Sub

End Module
