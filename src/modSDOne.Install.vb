Partial Module modSDOne

    ''' <summary>
    ''' The add-on's user tables and the fields it reads that no CheckInstall* Sub creates. One line per table:
    ''' "@TABLE|description|fields" (a user table) or "ERP table||fields". A field is name:type[size][=default][{value=description;...}]
    ''' with type A alpha, M memo, N numeric, D date, T time, P price, Q quantity, S sum, F Y/N flag.
    ''' </summary>
    Private ReadOnly InstallSchema As String() = {
        "@IXVINOR_DOSSIER|SD-One : Dossiers|Libelle:A100 CardCode:A15 Contact:N CodeAdresse:A50 Adresse:M CodeProjet:A20 Service:N Responsable:N " &
            "Commercial:N TypeDossier:A8 Status:A10 DateDebut:D DateFin:D Retenue:S DateRete:D AchSto:F=Y FraisInt:F=Y ActClot:F=Y ActEnCour:F=Y " &
            "DateCrea:D UserCrea:A25 DateMaj:D UserMaj:A25",
        "@IXVINOR_DOSSIERSTATUS|SD-One : Statuts de dossier|AuthStatus:A50",
        "@IXVINOR_DOSSIERSTYPE|SD-One : Types de dossier|",
        "@IXVINOR_DOSSIERZU|SD-One : ZU des dossiers|FieldID:A50 Description:A100 PosX:N IsDisplayed:F=N IsReadOnly:F=N " &
            "DisplayType:A3=ZU{ZU=Onglet Zones utilisateur;GEN=Onglet Généralités}",
        "@IXVINOR_DOSSIER_PJ|SD-One : Pièces jointes|Dossier:A20 FileName:A254 FileExt:A10 FileAccess:A254",
        "@IXVINOR_MARGES_PARAMS|SD-One : Documents de marge|Dossier:A20 DocType:N DocEntry:N Type:A10",
        "@IXVINOR_TACHE|SD-One : Tâches|Description:A100 TacheSup:A50 Ordre:N Commentaire:M Partenaire:A15 Service:N Responsable:N Contenus:M TypeAct:N Sujet:N",
        "@IXVINOR_TACHESTATUS|SD-One : Statuts de tâche|Retard:F=N UpdateDate:F=N",
        "@IXVINOR_TACHESDOSSIERS|SD-One : Tâches par type|IdTache:A50 TypeDossier:A8 Ordre:N",
        "@IXVINOR_SUIVITACHE|SD-One : Suivi des tâches|Dossier:A20 Tache:A50 ShortDesc:A100 Description:A254 CardCode:A15 Contact:A50 DebDate:D " &
            "FinDatePrev:D FinDate:D Status:A10 Commentaires:M Ordre:N Service:A11 Responsable:A11 NbActivites:N LineNum:N Type:N Sujet:N",
        "@IXVINOR_FRAISTYPE|SD-One : Types de frais|Description:A100 PrixBase:P Defaut:F=N",
        "@IXVINOR_FRAIS|SD-One : Frais des dossiers|Dossier:A20 DateFrais:D Type:A20 Descriptif:A254 Prix:P",
        "@IXVINOR_PARAMHORAIRES|SD-One : Horaires|Jour:A3{Lun=Lundi;Mar=Mardi;Mer=Mercredi;Jeu=Jeudi;Ven=Vendredi;Sam=Samedi;Dim=Dimanche} " &
            "HeureDebut:T HeureFin:T Effectif:Q Trajet:Q Pause:Q",
        "@IXVINOR_PARAMTEMPS|SD-One : Valorisation temps|TypeDossier:A8 Effectif:F=Y Trajet:F=Y Pause:F=N",
        "@IXVINOR_PARAMGENERAUX|SD-One : Paramètres généraux|CheminRpt:A254 RepScan:A254 RechAv:F NbNiveau:A5 ManualDoss:F SerieMod:A100 MsgHdrLine:F " &
            "CtrVente:F RegrZU:A50 RegrSQL:M RegrName:A100 RegMethod:A10 TimeMarge:A10 ValConso:A10 DosAchSto:F DosFrais:F DosActClot:F DosActCour:F " &
            "MargeISupN:A100 MargeISupR:M AVCBloque:F AVCRetype:F AVCRecode:F AVCRecSQL:M ASSVCSQL:M ASSVCZU:A254 SQLLogin:A50 SQLPasswd:A50",
        "@IXVINOR_PARAMTAB|SD-One : Tables annexes|Name:A50 DisplayName:A100 Visible:F=Y",
        "@IXVINOR_OPTSAISIE|SD-One : Options ZU activités|FieldID:A50 Description:A100 IsDisplayed:F=N",
        "@IXVINOR_SD_IMPR|SD-One : Impressions|RptFile:A254 ParamFile:A254 MenuName:A100 FormType:A50 IsMenu:F=Y Ordre:N Active:F=Y UseActiveX:F=N",
        "@IXVINOR_ACTIVITE|SD-One : Activités|",
        "@IXVINOR_FAMILLE2|SD-One : Familles niveau 2|Famille1:N Famille2:A100",
        "@IXVINOR_FAMILLE3|SD-One : Familles niveau 3|Famille2:A50 Famille3:A100",
        "@IXVINOR_FAMILLE4|SD-One : Familles niveau 4|Famille3:A50 Famille4:A100",
        "OITB||IXVINOR_Activite:A20",
        "OITM||IXVINOR_Famille2:A50 IXVINOR_Famille3:A50 IXVINOR_Famille4:A50"}

    ''' <summary>
    ''' Creates what is missing of the add-on's tables and fields (a second run changes nothing), then the base settings.
    ''' </summary>
    Public Sub CheckInstall()
        ' One flag goes ByRef through the nine CheckInstall* Subs and the schema loop. Any
        ' creation or rename sets it to True, and it decides whether the restart warning is shown.
        Dim modif As Boolean = False
        ' For OITB, CheckInstallOITB handles IXVINOR_Temps and the schema line "OITB||..." adds
        ' only IXVINOR_Activite, so the two never create the same field.
        CheckInstallOCRD(modif) : CheckInstallOCLG(modif) : CheckInstallOHEM(modif) : CheckInstallOINV(modif) : CheckInstallINV1(modif)
        CheckInstallORCT(modif) : CheckInstallOUSR(modif) : CheckInstallOUDP(modif) : CheckInstallOITB(modif)

        ' Lines are processed in array order. Within a line the table is created before its
        ' fields, because a user field needs its table.
        For Each sLine As String In InstallSchema
            ' Splitting on "|" gives table, description and field list.
            ' "OITB||IXVINOR_Activite:A20" yields an empty description. "@IXVINOR_ACTIVITE|...|"
            ' yields an empty field list, which matches nothing in the loop below.
            Dim p() As String = sLine.Split("|"c)
            ' Only names starting with "@" are tables to create, so ERP lines skip this block.
            ' UDTExists and TableName take the name without the "@".
            If p(0).StartsWith("@") AndAlso Not SBOTools.UDTExists(p(0).Substring(1)) Then
                Dim oUDT As SAPbobsCOM.UserTablesMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
                oUDT.TableName = p(0).Substring(1)
                oUDT.TableDescription = p(1)
                oUDT.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
                If oUDT.Add() <> 0 Then Fatal("Impossible de créer la table '" & p(0) & "' : " & SBOcomp.GetLastErrorDescription)
                oUDT = Nothing
                ' A new table sets the flag even when its field list is empty.
                modif = True
            End If

            ' Splits the field list on whitespace except inside braces. A token runs up to a space
            ' or "{", then may take a whole "{...}" block, so "Onglet Zones utilisateur" stays
            ' inside the DisplayType token.
            For Each oField As Text.RegularExpressions.Match In Text.RegularExpressions.Regex.Matches(p(2), "[^\s{]+(?:\{[^}]*\})?")
                ' Groups are 1 name, 2 type letter, 3 size digits, 4 default up to "{", and 5 the
                ' valid values. "DisplayType:A3=ZU{ZU=Onglet Zones utilisateur;GEN=Onglet
                ' Généralités}" gives DisplayType, A, 3, ZU and the text between the braces.
                Dim m As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(oField.Value, "^(\w+):([AMNDTPQSF])(\d*)(?:=([^{]*))?(?:\{(.*)\})?$")
                Dim sName As String = m.Groups(1).Value
                ' Field lookups use the full table name, "@" included. An existing field is left
                ' as is: no rename and no change to its size, default or values.
                If SBOTools.UDFExists(p(0), sName) Then Continue For

                Dim oUDF As SAPbobsCOM.UserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                oUDF.TableName = p(0)
                oUDF.Name = sName
                ' User-table fields take their bare name as label. ERP fields get "SD-One : " plus
                ' the name without "IXVINOR_", so IXVINOR_Famille2 on OITM becomes "SD-One :
                ' Famille2".
                oUDF.Description = If(p(0).StartsWith("@"), sName, "SD-One : " & sName.Replace("IXVINOR_", ""))
                Dim sValid As String = m.Groups(5).Value
                Select Case m.Groups(2).Value
                    Case "A", "F" : oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                    Case "M" : oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Memo
                    Case "N" : oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
                    Case "D" : oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Date
                    Case "T" : oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Date : oUDF.SubType = SAPbobsCOM.BoFldSubTypes.st_Time
                    ' Case Else covers P, Q and S, each a float with the price, quantity or sum
                    ' subtype.
                    Case Else : oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Float
                        oUDF.SubType = If(m.Groups(2).Value = "P", SAPbobsCOM.BoFldSubTypes.st_Price, If(m.Groups(2).Value = "Q", SAPbobsCOM.BoFldSubTypes.st_Quantity, SAPbobsCOM.BoFldSubTypes.st_Sum))
                End Select
                ' A flag ignores any size digits or braces and gets EditSize 1 with the list
                ' Y=Oui;N=Non. "AchSto:F=Y" becomes a one-character field with those two values
                ' and default Y. "RechAv:F" gets the same list and no default.
                If m.Groups(2).Value = "F" Then
                    oUDF.EditSize = 1
                    sValid = "Y=Oui;N=Non"
                ElseIf m.Groups(3).Value <> "" Then
                    ' Otherwise the digits give the size, as in A100 or A3. Types written without
                    ' digits, such as N or D, get no EditSize here.
                    oUDF.EditSize = CInt(m.Groups(3).Value)
                End If
                ' RemoveEmptyEntries makes an empty list, or a trailing ";", yield no entry, so
                ' fields without braces get no valid values.
                Dim vv() As String = sValid.Split({";"c}, StringSplitOptions.RemoveEmptyEntries)
                For i As Integer = 0 To vv.Length - 1
                    ' ValidValues.Add commits the pending entry and opens the next; the last one is saved with the field.
                    If i > 0 Then oUDF.ValidValues.Add()
                    ' Each entry splits on "=": the left part is the stored value and the right
                    ' part its description, as in "Lun=Lundi".
                    oUDF.ValidValues.Value = vv(i).Split("="c)(0)
                    oUDF.ValidValues.Description = vv(i).Split("="c)(1)
                Next
                ' The default is the text after "=" up to "{". Without "=" no default is set.
                If m.Groups(4).Value <> "" Then oUDF.DefaultValue = m.Groups(4).Value

                If oUDF.Add() <> 0 Then Fatal("Impossible de créer le champ '" & sName & "' pour la table '" & p(0) & "' : " & SBOcomp.GetLastErrorDescription)
                oUDF = Nothing
                modif = True
            Next
        Next

        ' Tables and fields are read by the client at its start: a change needs a restart to show everywhere.
        If modif Then SBOTools.StatusBarSetText("SD-One : tables et champs installés. Redémarrer le client pour les voir dans tous les écrans.", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Warning)

        ' Runs after all tables and fields above are in place, whether or not anything changed. It
        ' fills the working-hours table and reads the OUDP counter fields.
        PreParamBase()
    End Sub

End Module
