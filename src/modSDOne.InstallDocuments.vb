Partial Module modSDOne
    '-------------------------------------------------------------------------------------------------------

    '-------------------------------------------------------------------------------------------------------

    '#########################{ Vérification & outils d'installation }######################################

    '****************************************************************************************
    'Contrôle des UDF OHEM
    '
    Private Sub CheckInstallOHEM(ByRef modif As Boolean)

        ' Each field in this Sub is handled the same way. If UDFExists reports it missing it is
        ' created, and if it exists but GetUDFDescription returns another label it is renamed. A
        ' field that exists with the expected label leaves modif untouched.
        If SBOTools.UDFExists("OHEM", "IXVINOR_Taux") = False Then
            Dim oUserFieldsMD As SAPbobsCOM.UserFieldsMD

            ' A new UserFieldsMD is requested for each field. Its properties are filled in first
            ' and sent to the company by the single Add call.
            oUserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "OHEM"
            oUserFieldsMD.Name = "IXVINOR_Taux"
            oUserFieldsMD.Description = "SD-One : Taux horaire"
            ' The hourly rate is a float with the price subtype, the same pair the letter P maps
            ' to in the InstallSchema parser.
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Float
            oUserFieldsMD.SubType = SAPbobsCOM.BoFldSubTypes.st_Price
            ' Add returns 0 on success. On any other value the text from GetLastErrorDescription
            ' is read at once and handed to Fatal together with the table and field names.
            If oUserFieldsMD.Add() <> 0 Then
                Fatal("Impossible de créer le champ 'IXVINOR_Taux' pour la table 'OHEM' : " & SBOcomp.GetLastErrorDescription)
            End If

            ' A DI API metadata object must be released before the next one is requested through
            ' GetBusinessObject, otherwise the next field creation can fail.
            oUserFieldsMD = Nothing

            ' Passed back to CheckInstall through the ByRef flag, where it triggers the restart
            ' warning.
            modif = True
        ElseIf SBOTools.GetUDFDescription("OHEM", "IXVINOR_Taux") <> "SD-One : Taux horaire" Then
            ' The rename keeps the field name and passes only a new label, so code reading
            ' U_IXVINOR_Taux still uses the same column name.
            If SBOTools.RenameUDF("OHEM", "IXVINOR_Taux", "SD-One : Taux horaire") <> 0 Then
                Fatal("Impossible de renommer le champ 'IXVINOR_Taux' de la table 'OHEM' : " & SBOcomp.GetLastErrorDescription)
            End If

            ' A label change also counts as a modification, so the restart warning follows it as
            ' well.
            modif = True
        End If


        ' Unlike the hourly rate, this field is mandatory and limited to the values Y and N.
        If SBOTools.UDFExists("OHEM", "IXVINOR_ForTemps") = False Then
            Dim oUserFieldsMD As SAPbobsCOM.UserFieldsMD

            oUserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "OHEM"
            oUserFieldsMD.Name = "IXVINOR_ForTemps"
            oUserFieldsMD.Description = "SD-One : Saisie de temps"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' Size 1 holds the single-letter codes Y and N.
            oUserFieldsMD.Size = 1
            ' ValidValues.Add commits "Y" and moves to a fresh entry. "N" gets no Add of its own
            ' because the pending entry is saved by the field's Add below.
            oUserFieldsMD.ValidValues.Value = "Y"
            oUserFieldsMD.ValidValues.Description = "Oui"
            oUserFieldsMD.ValidValues.Add()
            oUserFieldsMD.ValidValues.Value = "N"
            oUserFieldsMD.ValidValues.Description = "Non"
            ' The DI API needs a default value for a mandatory field. Existing employee rows
            ' therefore receive "Y" when the column is created.
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tYES
            oUserFieldsMD.DefaultValue = "Y"

            ' The valid values, the mandatory setting and the default all go to the company in
            ' this one Add.
            If oUserFieldsMD.Add() <> 0 Then
                Fatal("Impossible de créer le champ 'IXVINOR_ForTemps' pour la table 'OHEM' : " & SBOcomp.GetLastErrorDescription)
            End If

            ' Reached after Add whether it succeeded or Fatal was called and returned, so the
            ' object is released on both paths.
            oUserFieldsMD = Nothing

            modif = True
        ElseIf SBOTools.GetUDFDescription("OHEM", "IXVINOR_ForTemps") <> "SD-One : Saisie de temps" Then
            ' Only the label is compared. An existing field with a different size, valid values or
            ' default is left as it is.
            If SBOTools.RenameUDF("OHEM", "IXVINOR_ForTemps", "SD-One : Saisie de temps") <> 0 Then
                Fatal("Impossible de renommer le champ 'IXVINOR_ForTemps' de la table 'OHEM' : " & SBOcomp.GetLastErrorDescription)
            End If

            modif = True
        End If

    End Sub
    '********************************************************************************************************

    '****************************************************************************************
    'Contrôle des UDF OINV
    '
    Private Sub CheckInstallOINV(ByRef modif As Boolean)

        ' This is the case code on the invoice header. The index check after this block relies on
        ' the column being in place by then.
        If SBOTools.UDFExists("OINV", "IXVINOR_Dossier") = False Then
            Dim oUserFieldsMD As SAPbobsCOM.UserFieldsMD

            oUserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "OINV"
            oUserFieldsMD.Name = "IXVINOR_Dossier"
            oUserFieldsMD.Description = "SD-One : Dossier"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' Length 8 is shared by every IXVINOR_Dossier field on OINV, INV1 and ORCT, which
            ' keeps case codes comparable between the header, line and payment tables.
            oUserFieldsMD.Size = 8
            If oUserFieldsMD.Add() <> 0 Then
                Fatal("Impossible de créer le champ 'IXVINOR_Dossier' pour la table 'OINV' : " & SBOcomp.GetLastErrorDescription)
            End If

            oUserFieldsMD = Nothing

            modif = True
        ElseIf SBOTools.GetUDFDescription("OINV", "IXVINOR_Dossier") <> "SD-One : Dossier" Then
            ' Same label check as for the employee fields: a reinstall brings a changed
            ' description back to "SD-One : Dossier".
            If SBOTools.RenameUDF("OINV", "IXVINOR_Dossier", "SD-One : Dossier") <> 0 Then
                Fatal("Impossible de renommer le champ 'IXVINOR_Dossier' de la table 'OINV' : " & SBOcomp.GetLastErrorDescription)
            End If

            modif = True
        End If

        ' Placed after the field check because the index is built on IXVINOR_Dossier. Creating
        ' only the index does not set modif.
        If SBOTools.IndexExists("OINV", "IDossier") = False Then
            ' CreateIndex returns 0 on success, like Add. The last argument is False for all three
            ' IDossier indexes in this file.
            If SBOTools.CreateIndex("OINV", "IDossier", "IXVINOR_Dossier", False) <> 0 Then
                Fatal("Impossible de créer l'index 'IDossier' pour la table 'OINV' : " & SBOcomp.GetLastErrorDescription)
            End If
        End If


        ' Size 8 matches TypeDossier:A8 on @IXVINOR_DOSSIER in InstallSchema, so a folder type
        ' code fits here at full length.
        If SBOTools.UDFExists("OINV", "IXVINOR_TypeDossier") = False Then
            Dim oUserFieldsMD As SAPbobsCOM.UserFieldsMD

            oUserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "OINV"
            oUserFieldsMD.Name = "IXVINOR_TypeDossier"
            oUserFieldsMD.Description = "SD-One : Type de dossier"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 8
            If oUserFieldsMD.Add() <> 0 Then
                Fatal("Impossible de créer le champ 'IXVINOR_TypeDossier' pour la table 'OINV' : " & SBOcomp.GetLastErrorDescription)
            End If

            oUserFieldsMD = Nothing

            modif = True
        ElseIf SBOTools.GetUDFDescription("OINV", "IXVINOR_TypeDossier") <> "SD-One : Type de dossier" Then
            If SBOTools.RenameUDF("OINV", "IXVINOR_TypeDossier", "SD-One : Type de dossier") <> 0 Then
                Fatal("Impossible de renommer le champ 'IXVINOR_TypeDossier' de la table 'OINV' : " & SBOcomp.GetLastErrorDescription)
            End If

            modif = True
        End If

    End Sub
    '********************************************************************************************************

    '****************************************************************************************
    'Contrôle des UDF INV1
    '
    Private Sub CheckInstallINV1(ByRef modif As Boolean)

        ' Invoice lines carry their own case code, labelled "Code dossier" rather than the
        ' header's "Dossier". The rename branch compares against this line label.
        If SBOTools.UDFExists("INV1", "IXVINOR_Dossier") = False Then
            Dim oUserFieldsMD As SAPbobsCOM.UserFieldsMD

            oUserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "INV1"
            oUserFieldsMD.Name = "IXVINOR_Dossier"
            oUserFieldsMD.Description = "SD-One : Code dossier"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 8
            If oUserFieldsMD.Add() <> 0 Then
                Fatal("Impossible de créer le champ 'IXVINOR_Dossier' pour la table 'INV1' : " & SBOcomp.GetLastErrorDescription)
            End If

            oUserFieldsMD = Nothing

            modif = True

        ElseIf SBOTools.GetUDFDescription("INV1", "IXVINOR_Dossier") <> "SD-One : Code dossier" Then
            If SBOTools.RenameUDF("INV1", "IXVINOR_Dossier", "SD-One : Code dossier") <> 0 Then
                Fatal("Impossible de modifier le champ 'IXVINOR_Dossier' pour la table 'INV1' : " & SBOcomp.GetLastErrorDescription)
            End If

            modif = True

        End If

        ' Runs only when both the old and the new price fields exist. The copy must come before
        ' RemoveUDF, because dropping the field drops its column and its values. If only the old
        ' field exists, nothing is copied on this pass: the new field is created below, and the
        ' copy happens on the next run.
        If SBOTools.UDFExists("INV1", "IXVINOR_BasePrice") = True AndAlso SBOTools.UDFExists("INV1", "IXVINOR_BaseAchat") = True Then
            Dim oRC As SAPbobsCOM.Recordset
            oRC = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' The UPDATE has no WHERE clause, so every invoice line gets BaseAchat set to its
            ' BasePrice value, replacing what BaseAchat held before.
            oRC.DoQuery("UPDATE INV1 SET ""U_IXVINOR_BaseAchat"" = ""U_IXVINOR_BasePrice""")
            ' The recordset is released once the single statement has run. No rows are read from
            ' it.
            oRC = Nothing

            ' Reached only after the copy query has run, so the old field is removed last.
            If SBOTools.RemoveUDF("INV1", "IXVINOR_BasePrice") <> 0 Then
                ' If the removal fails, BaseAchat already holds the copied values. The next run
                ' repeats both the copy and the removal, because both fields still exist.
                Fatal("Impossible de supprimer le champ 'IXVINOR_BasePrice' pour la table 'INV1' : " & SBOcomp.GetLastErrorDescription)
            End If

            ' Set even though the net result is one field fewer, so the restart warning also
            ' covers the removal.
            modif = True
        End If

        ' Placed after the migration block so that a database still holding only the old field
        ' gets the new one as well. This field is never renamed, so a different label on an
        ' existing field is left as is.
        If SBOTools.UDFExists("INV1", "IXVINOR_BaseAchat") = False Then
            Dim oUserFieldsMD As SAPbobsCOM.UserFieldsMD

            oUserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "INV1"
            oUserFieldsMD.Name = "IXVINOR_BaseAchat"
            oUserFieldsMD.Description = "SD-One : Px Base Achat (DI)"
            ' This is a price-typed float like BaseTime below. Both labels end in "(DI)".
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Float
            oUserFieldsMD.SubType = SAPbobsCOM.BoFldSubTypes.st_Price
            If oUserFieldsMD.Add() <> 0 Then
                Fatal("Impossible de créer le champ 'IXVINOR_BaseAchat' pour la table 'INV1' : " & SBOcomp.GetLastErrorDescription)
            End If

            oUserFieldsMD = Nothing

            modif = True
        End If

        ' Like BaseAchat, this field has no rename branch, so an existing field keeps whatever
        ' description it has.
        If SBOTools.UDFExists("INV1", "IXVINOR_BaseTime") = False Then
            Dim oUserFieldsMD As SAPbobsCOM.UserFieldsMD

            oUserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "INV1"
            oUserFieldsMD.Name = "IXVINOR_BaseTime"
            oUserFieldsMD.Description = "SD-One : Px Base Temps (DI)"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Float
            oUserFieldsMD.SubType = SAPbobsCOM.BoFldSubTypes.st_Price
            If oUserFieldsMD.Add() <> 0 Then
                Fatal("Impossible de créer le champ 'IXVINOR_BaseTime' pour la table 'INV1' : " & SBOcomp.GetLastErrorDescription)
            End If

            oUserFieldsMD = Nothing

            modif = True
        End If

        ' Same index name and column as on OINV and ORCT, here on the invoice lines. The index
        ' exists only if IXVINOR_Dossier was created or already present above.
        If SBOTools.IndexExists("INV1", "IDossier") = False Then
            ' The call order matters only against the IXVINOR_Dossier block above, which supplies
            ' the indexed column.
            If SBOTools.CreateIndex("INV1", "IDossier", "IXVINOR_Dossier", False) <> 0 Then
                Fatal("Impossible de créer l'index 'IDossier' pour la table 'INV1' : " & SBOcomp.GetLastErrorDescription)
            End If
        End If

        ' This field holds the supplier code on the line. Its label uses a different prefix from
        ' the SD-One fields, and the rename branch restores that prefix.
        If SBOTools.UDFExists("INV1", "IXVINOR_Four") = False Then
            Dim oUserFieldsMD As SAPbobsCOM.UserFieldsMD

            oUserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "INV1"
            oUserFieldsMD.Name = "IXVINOR_Four"
            oUserFieldsMD.Description = "DalvaBex : Fournisseur"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' Length 100 applies to both this field and the name field below.
            oUserFieldsMD.Size = 100
            If oUserFieldsMD.Add() <> 0 Then
                Fatal("Impossible de créer le champ 'IXVINOR_Four' pour la table 'INV1' : " & SBOcomp.GetLastErrorDescription)
            End If

            oUserFieldsMD = Nothing

            modif = True

        ElseIf SBOTools.GetUDFDescription("INV1", "IXVINOR_Four") <> "DalvaBex : Fournisseur" Then
            If SBOTools.RenameUDF("INV1", "IXVINOR_Four", "DalvaBex : Fournisseur") <> 0 Then
                Fatal("Impossible de modifier le champ 'IXVINOR_Four' pour la table 'INV1' : " & SBOcomp.GetLastErrorDescription)
            End If

            modif = True

        End If

        ' The supplier name sits beside the supplier code, with the same size and the same
        ' create-or-rename handling.
        If SBOTools.UDFExists("INV1", "IXVINOR_FourName") = False Then
            Dim oUserFieldsMD As SAPbobsCOM.UserFieldsMD

            oUserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "INV1"
            oUserFieldsMD.Name = "IXVINOR_FourName"
            oUserFieldsMD.Description = "DalvaBex : Nom fournisseur"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 100
            If oUserFieldsMD.Add() <> 0 Then
                Fatal("Impossible de créer le champ 'IXVINOR_FourName' pour la table 'INV1' : " & SBOcomp.GetLastErrorDescription)
            End If

            oUserFieldsMD = Nothing

            modif = True

        ElseIf SBOTools.GetUDFDescription("INV1", "IXVINOR_FourName") <> "DalvaBex : Nom fournisseur" Then
            If SBOTools.RenameUDF("INV1", "IXVINOR_FourName", "DalvaBex : Nom fournisseur") <> 0 Then
                Fatal("Impossible de modifier le champ 'IXVINOR_FourName' pour la table 'INV1' : " & SBOcomp.GetLastErrorDescription)
            End If

            modif = True

        End If

        ' Linked activities are stored as a memo. The rename check compares against the label
        ' given on creation here.
        If SBOTools.UDFExists("INV1", "IXVINOR_LinkAct") = False Then
            Dim oUserFieldsMD As SAPbobsCOM.UserFieldsMD

            oUserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "INV1"
            oUserFieldsMD.Name = "IXVINOR_LinkAct"
            oUserFieldsMD.Description = "SD-One : Activité(s) liée(s)"
            ' A memo field takes no Size. It can hold a list of linked activities of any length.
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Memo
            If oUserFieldsMD.Add() <> 0 Then
                Fatal("Impossible de créer le champ 'IXVINOR_LinkedAct' pour la table 'INV1' : " & SBOcomp.GetLastErrorDescription)
            End If

            oUserFieldsMD = Nothing

            modif = True
        ElseIf SBOTools.GetUDFDescription("INV1", "IXVINOR_LinkAct") <> "SD-One : Activité(s) liée(s)" Then
            If SBOTools.RenameUDF("INV1", "IXVINOR_LinkAct", "SD-One : Activité(s) liée(s)") <> 0 Then
                Fatal("Impossible de modifier le champ 'IXVINOR_LinkAct' pour la table 'INV1' : " & SBOcomp.GetLastErrorDescription)
            End If

            modif = True

        End If

        ' The task link on the line is checked against its own label, like the other INV1 fields.
        If SBOTools.UDFExists("INV1", "IXVINOR_TacheDossier") = False Then
            Dim oUserFieldsMD As SAPbobsCOM.UserFieldsMD

            oUserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "INV1"
            oUserFieldsMD.Name = "IXVINOR_TacheDossier"
            oUserFieldsMD.Description = "SD-One : Tâche liée"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' Length 20, wider than the 8 used for the case code itself.
            oUserFieldsMD.Size = 20
            If oUserFieldsMD.Add() <> 0 Then
                Fatal("Impossible de créer le champ 'IXVINOR_TacheDossier' pour la table 'INV1' : " & SBOcomp.GetLastErrorDescription)
            End If

            oUserFieldsMD = Nothing

            modif = True
        ElseIf SBOTools.GetUDFDescription("INV1", "IXVINOR_TacheDossier") <> "SD-One : Tâche liée" Then
            If SBOTools.RenameUDF("INV1", "IXVINOR_TacheDossier", "SD-One : Tâche liée") <> 0 Then
                Fatal("Impossible de modifier le champ 'IXVINOR_TacheDossier' pour la table 'INV1' : " & SBOcomp.GetLastErrorDescription)
            End If

            modif = True

        End If

    End Sub
    '********************************************************************************************************

    '****************************************************************************************
    'Contrôle des UDF ORCT
    '
    Private Sub CheckInstallORCT(ByRef modif As Boolean)

        ' Incoming payments get the same case-code column as invoices, with the header's label
        ' "SD-One : Dossier".
        If SBOTools.UDFExists("ORCT", "IXVINOR_Dossier") = False Then
            Dim oUserFieldsMD As SAPbobsCOM.UserFieldsMD

            oUserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "ORCT"
            oUserFieldsMD.Name = "IXVINOR_Dossier"
            oUserFieldsMD.Description = "SD-One : Dossier"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 8
            If oUserFieldsMD.Add() <> 0 Then
                Fatal("Impossible de créer le champ 'IXVINOR_Dossier' pour la table 'ORCT' : " & SBOcomp.GetLastErrorDescription)
            End If

            oUserFieldsMD = Nothing

            modif = True

        ElseIf SBOTools.GetUDFDescription("ORCT", "IXVINOR_Dossier") <> "SD-One : Dossier" Then
            If SBOTools.RenameUDF("ORCT", "IXVINOR_Dossier", "SD-One : Dossier") <> 0 Then
                Fatal("Impossible de modifier le champ 'IXVINOR_Dossier' pour la table 'ORCT' : " & SBOcomp.GetLastErrorDescription)
            End If

            modif = True

        End If

        ' The index check runs whether or not the field was just created. It does not affect
        ' modif.
        If SBOTools.IndexExists("ORCT", "IDossier") = False Then
            ' IndexExists and CreateIndex receive the table name along with the index name, as in
            ' the OINV and INV1 checks.
            If SBOTools.CreateIndex("ORCT", "IDossier", "IXVINOR_Dossier", False) <> 0 Then
                Fatal("Impossible de créer l'index 'IDossier' pour la table 'ORCT' : " & SBOcomp.GetLastErrorDescription)
            End If
        End If

    End Sub
    '********************************************************************************************************

    '****************************************************************************************
    'Contrôle des UDF OUSR
    '
    Private Sub CheckInstallOUSR(ByRef modif As Boolean)

        ' This is a flag on users. It is created mandatory with Y/N values like the employee
        ' time-entry flag, but with the opposite default.
        If SBOTools.UDFExists("OUSR", "IXVINOR_AllDossier") = False Then
            Dim oUserFieldsMD As SAPbobsCOM.UserFieldsMD

            oUserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "OUSR"
            oUserFieldsMD.Name = "IXVINOR_AllDossier"
            oUserFieldsMD.Description = "SD-One : Accés total"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            ' Same valid-value pattern as the employee flag: "Y" is committed explicitly, and "N"
            ' is saved with the field.
            oUserFieldsMD.ValidValues.Value = "Y"
            oUserFieldsMD.ValidValues.Description = "Oui"
            oUserFieldsMD.ValidValues.Add()
            oUserFieldsMD.ValidValues.Value = "N"
            oUserFieldsMD.ValidValues.Description = "Non"
            ' Mandatory with default "N", so existing users start without this access until it is
            ' set to "Y".
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tYES
            oUserFieldsMD.DefaultValue = "N"

            If oUserFieldsMD.Add() <> 0 Then
                Fatal("Impossible de créer le champ 'Effectif' pour la table 'OUSR' : " & SBOcomp.GetLastErrorDescription)
            End If

            ' Released after Add on both paths, whether the field was created or Fatal was called
            ' and returned.
            oUserFieldsMD = Nothing

            modif = True
        ElseIf SBOTools.GetUDFDescription("OUSR", "IXVINOR_AllDossier") <> "SD-One : Accés total" Then
            ' Only the label goes to RenameUDF. The valid values, mandatory setting and default
            ' from creation are not sent again.
            If SBOTools.RenameUDF("OUSR", "IXVINOR_AllDossier", "SD-One : Accés total") <> 0 Then
                Fatal("Impossible de modifier le champ 'IXVINOR_AllDossier' pour la table 'OUSR' : " & SBOcomp.GetLastErrorDescription)
            End If

            modif = True

        End If

    End Sub
    '********************************************************************************************************

End Module
