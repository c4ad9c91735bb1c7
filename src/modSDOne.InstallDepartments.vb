' Makes sure the SD-One user fields exist on the department table (OUDP) and the item group table
' (OITB), and prepares base settings. The two CheckInstall routines create each missing field
' through the DI API, call Fatal if creation fails, and set the caller's modif flag whenever the
' schema changes. PreParamBase reads U_IXVINOR_Cpt and U_IXVINOR_Next, so those OUDP fields must
' exist before it runs. It seeds a weekly timetable if none exists, then moves each department's
' next folder number past the folder codes already used, and finally reimports the standard
' reports.
Imports SAPbobsCOM
Imports SAPbouiCOM
Imports SD_One_Tools
Imports System.Reflection
Imports IXVINOR_Waiter

Imports Microsoft.VisualBasic.Devices
Imports Microsoft.VisualBasic
Imports IXVINOR_ClassLib.Objets


Partial Module modSDOne

#Region "Control Table"

    ''' <summary>
    ''' Each of the three fields is checked and created on its own, so a partial earlier install
    ''' only adds the missing ones; modif is only ever set to True here, never reset.
    ''' </summary>
    Private Sub CheckInstallOUDP(ByRef modif As Boolean)
        If Not IXVINOR_SBOClass.SBOTools.UDFExists("OUDP", "IXVINOR_Next") Then
            Dim oUserField As SAPbobsCOM.UserFieldsMD
            oUserField = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserField.TableName = "OUDP"
            oUserField.Name = "IXVINOR_Next"
            oUserField.Description = "Prochain N° Dossier"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha

            ' The length of 5 is what PreParamBase relies on when it slices this value with
            ' Substring(0, 5 - cpt) and Substring(3, 5).
            oUserField.Size = 5
            oUserField.Mandatory = BoYesNoEnum.tYES
            oUserField.DefaultValue = "00000"

            ' Add returns a nonzero code on failure, and the reason is then read from the company
            ' object's last error.
            If oUserField.Add <> 0 Then
                Fatal("Impossible de créer le champ 'IXVINOR_Next' pour la table 'OUDP' : " & SBOcomp.GetLastErrorDescription)
            End If
            oUserField = Nothing
            modif = True
        End If

        If Not IXVINOR_SBOClass.SBOTools.UDFExists("OUDP", "IXVINOR_Cpt") Then
            Dim oUserField As SAPbobsCOM.UserFieldsMD
            oUserField = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserField.TableName = "OUDP"
            oUserField.Name = "IXVINOR_Cpt"
            oUserField.Description = "Compteur x dernier caractères"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Numeric

            oUserField.Mandatory = BoYesNoEnum.tYES
            ' The default of 5 makes the whole of IXVINOR_Next the counter, so no part of it joins
            ' the code prefix.
            oUserField.DefaultValue = 5

            If oUserField.Add <> 0 Then
                Fatal("Impossible de créer le champ 'IXVINOR_Cpt' pour la table 'OUDP' : " & SBOcomp.GetLastErrorDescription)
            End If
            oUserField = Nothing
            modif = True
        End If

        If Not IXVINOR_SBOClass.SBOTools.UDFExists("OUDP", "IXVINOR_DefFolder") Then
            Dim oUserField As SAPbobsCOM.UserFieldsMD
            oUserField = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserField.TableName = "OUDP"
            oUserField.Name = "IXVINOR_DefFolder"
            oUserField.Description = "SD-One : Onglet par défaut"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha

            oUserField.Size = 5
            oUserField.Mandatory = BoYesNoEnum.tYES
            ' The default "-1" matches the first valid value, the one with an empty description.
            oUserField.DefaultValue = "-1"
            oUserField.ValidValues.Value = "-1"
            oUserField.ValidValues.Description = ""
            oUserField.ValidValues.Add()
            oUserField.ValidValues.Value = "1"
            oUserField.ValidValues.Description = "Généralités"
            oUserField.ValidValues.Add()
            oUserField.ValidValues.Value = "2"
            oUserField.ValidValues.Description = "Suivi des tâches"
            oUserField.ValidValues.Add()
            oUserField.ValidValues.Value = "3"
            oUserField.ValidValues.Description = "Documents"
            oUserField.ValidValues.Add()
            oUserField.ValidValues.Value = "4"
            oUserField.ValidValues.Description = "Suivi des temps"
            oUserField.ValidValues.Add()
            oUserField.ValidValues.Value = "5"
            oUserField.ValidValues.Description = "Frais Interne"
            oUserField.ValidValues.Add()
            oUserField.ValidValues.Value = "6"
            oUserField.ValidValues.Description = "Pièces jointes"
            oUserField.ValidValues.Add()
            oUserField.ValidValues.Value = "7"
            oUserField.ValidValues.Description = "Synthèse"
            oUserField.ValidValues.Add()
            oUserField.ValidValues.Value = "8"
            oUserField.ValidValues.Description = "Zones utilisateurs"
            oUserField.ValidValues.Add()
            ' In the DI API each ValidValues.Add appends a fresh row after the current one, so
            ' this last entry is filled in place and needs no Add of its own.
            oUserField.ValidValues.Value = "9"
            oUserField.ValidValues.Description = "Marges"

            If oUserField.Add <> 0 Then
                Fatal("Impossible de créer le champ 'IXVINOR_DefFolder' pour la table 'OUDP' : " & SBOcomp.GetLastErrorDescription)
            End If
            oUserField = Nothing
            modif = True
        End If
    End Sub

    ''' <summary>
    ''' Unlike the OUDP fields, an existing IXVINOR_Temps field also has its description checked and
    ''' renamed if it differs, which also sets modif.
    ''' </summary>
    Private Sub CheckInstallOITB(ByRef modif As Boolean)
        If Not IXVINOR_SBOClass.SBOTools.UDFExists("OITB", "IXVINOR_Temps") Then
            Dim oUserField As SAPbobsCOM.UserFieldsMD
            oUserField = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserField.TableName = "OITB"
            oUserField.Name = "IXVINOR_Temps"
            oUserField.Description = "SD-One : Groupe M.O."
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserField.Size = 1
            oUserField.ValidValues.Value = "Y"
            oUserField.ValidValues.Description = "Oui"
            oUserField.ValidValues.Add()
            oUserField.ValidValues.Value = "N"
            oUserField.ValidValues.Description = "Non"
            oUserField.Mandatory = BoYesNoEnum.tYES
            oUserField.DefaultValue = "N"
            If oUserField.Add <> 0 Then
                Fatal("Impossible de créer le champ 'IXVINOR_Temps' pour la table 'OITB' : " & SBOcomp.GetLastErrorDescription)
            End If
            oUserField = Nothing
            modif = True
        Else
            ' The comparison is an exact string match, so any change in case or spacing in the
            ' stored description triggers a rename.
            If IXVINOR_SBOClass.SBOTools.GetUDFDescription("OITB", "IXVINOR_Temps") <> "SD-One : Groupe M.O." Then
                If IXVINOR_SBOClass.SBOTools.RenameUDF("OITB", "IXVINOR_Temps", "SD-One : Groupe M.O.") <> 0 Then
                    Fatal("Impossible de modifier le champ 'IXVINOR_Temps' pour la table 'OITB' : " & SBOcomp.GetLastErrorDescription)
                End If
                modif = True
            End If
        End If
    End Sub

    Private Sub PreParamBase()
        Dim oRs As SAPbobsCOM.Recordset
        Dim oRs2 As SAPbobsCOM.Recordset
        oRs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        oRs2 = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)


        'est-ce déjà fait ?
        If clsParamHoraires.Count = 0 Then
            Dim UDT As SAPbobsCOM.UserTable = SBOcomp.UserTables.Item("IXVINOR_ParamHoraires")
            Dim d As SAPbobsCOM.ValidValue
            ' One row is added per valid value of U_Jour; the day abbreviation picks the Code from
            ' "01" to "07", and the value's description becomes the row Name.
            For Each d In UDT.UserFields.Fields.Item("U_Jour").ValidValues
                Select Case d.Value
                    Case "Lun"
                        UDT.Code = "01"
                    Case "Mar"
                        UDT.Code = "02"
                    Case "Mer"
                        UDT.Code = "03"
                    Case "Jeu"
                        UDT.Code = "04"
                    Case "Ven"
                        UDT.Code = "05"
                    Case "Sam"
                        UDT.Code = "06"
                    Case "Dim"
                        UDT.Code = "07"
                End Select
                UDT.Name = d.Description
                UDT.UserFields.Fields.Item("U_Jour").Value = d.Value
                ' Weekdays get 9:00 to 18:00 with Effectif 8 and Trajet 1; Saturday and Sunday get
                ' zeros and no start or end time. The date 1900-01-01 only carries the time of
                ' day.
                If d.Value <> "Sam" And d.Value <> "Dim" Then
                    UDT.UserFields.Fields.Item("U_HeureDebut").Value = New Date(1900, 1, 1, 9, 0, 0)
                    UDT.UserFields.Fields.Item("U_HeureFin").Value = New Date(1900, 1, 1, 18, 0, 0)
                    UDT.UserFields.Fields.Item("U_Trajet").Value = 1
                    UDT.UserFields.Fields.Item("U_Effectif").Value = 8
                    UDT.UserFields.Fields.Item("U_Pause").Value = 0
                Else
                    UDT.UserFields.Fields.Item("U_Trajet").Value = 0
                    UDT.UserFields.Fields.Item("U_Effectif").Value = 0
                    UDT.UserFields.Fields.Item("U_Pause").Value = 0
                End If
                ' A failed insert throws, which leaves the whole routine, department renumbering
                ' included, because this block is outside the Try below.
                If UDT.Add <> 0 Then
                    Throw New Exception(SBOcomp.GetLastErrorDescription)
                End If
            Next
            UDT = Nothing
        End If

        oRs.DoQuery("SELECT * FROM OUDP")
        While Not oRs.EoF
            'Récup info depuis UDP
            Dim cpt As Int32 = oRs.Fields.Item("U_IXVINOR_Cpt").Value
            ' Folder codes are 8 characters: a 3-character department prefix, then (5 - cpt)
            ' leading characters of U_IXVINOR_Next, then cpt counter digits. With cpt 3 and Next
            ' "24001", tcode is 5 and the counter starts at character 6.
            Dim tcode As Int32 = 8 - oRs.Fields.Item("U_IXVINOR_Cpt").Value
            ' The Name is padded with three spaces before the first three characters are taken, so
            ' a name such as "RD" gives the prefix "RD ".
            Dim _PrefixeUDP As String = Left(oRs.Fields.Item("Name").Value.ToString & "   ", 3).Substring(0, 3)
            ' With cpt 3 and Next "24001", this adds "24", so a department named "Marketing" gets
            ' the prefix "Mar24" of length tcode 5. With cpt 5 nothing is added.
            _PrefixeUDP += oRs.Fields.Item("U_IXVINOR_Next").Value.ToString.Substring(0, 5 - cpt)
            Dim query As String = ""
            ' Both dialects compute the same result: take the codes whose first tcode characters
            ' equal the prefix and whose remainder is numeric, then return the largest remainder
            ' plus one, or '0' when none match. The HANA form tests for numeric text by trimming
            ' digits, signs and dots and checking that nothing is left.
            If (SBOTools.IsB1HVersion) Then
                query = "SELECT COALESCE(MAX(CAST(SUBSTRING(""Code"", " & (tcode + 1).ToString & ", LENGTH(""Code"") - " & tcode.ToString & ") AS INTEGER) + 1), '0') FROM ""@IXVINOR_DOSSIER"" WHERE SUBSTRING(""Code"", 1, " & tcode.ToString & ") = '" & StrClean(_PrefixeUDP, False) & "' AND LENGTH(LTRIM(SUBSTRING(""Code"", " & (tcode + 1).ToString & ", LENGTH(""Code"") - " & tcode.ToString & "), ' +-.0123456789')) = 0"
            Else
                query = "SELECT COALESCE(MAX(CAST(SUBSTRING(""Code"", " & (tcode + 1).ToString & ", len(Code)-" & tcode.ToString & ") as integer)+1),'0') from ""@IXVINOR_DOSSIER"" where substring(Code,1," & tcode.ToString & ")='" & _PrefixeUDP.Replace("'", "''") & "' and isnumeric(substring(Code," & (tcode + 1).ToString & ",len(Code)-" & tcode.ToString & "))=1"
            End If
            Try
                'Recup le num max du chanp cherché
                oRs2.DoQuery(query)
                ' MAX with COALESCE always yields a single row, so this branch runs whenever the
                ' query succeeds.
                If Not oRs2.EoF Then
                    'Si il y en a un
                    _PrefixeUDP += oRs2.Fields.Item(0).Value.ToString.PadLeft(cpt, "0")

                    'Update UDP U_IXVINOR_Next
                    If _PrefixeUDP <> Left(oRs.Fields.Item("Name").Value.ToString & "   ", 3).Substring(0, 3) & oRs.Fields.Item("U_IXVINOR_Next").Value.ToString Then
                        ' Substring(3, 5) keeps the five characters after the department prefix,
                        ' "24042" in the example. The EXISTS guard only writes the value when the
                        ' current Next is already used by a folder, so an unused Next stays as it
                        ' is.
                        oRs2.DoQuery("UPDATE OUDP SET ""U_IXVINOR_Next"" = '" & _PrefixeUDP.Substring(3, 5).Replace("'", "''") & "' WHERE ""Name"" = '" & oRs.Fields.Item("Name").Value.ToString.Replace("'", "''") & "' AND EXISTS(SELECT 1 FROM ""@IXVINOR_DOSSIER"" WHERE ""Code"" = '" & (Left(oRs.Fields.Item("Name").Value.ToString & "   ", 3).Substring(0, 3) & oRs.Fields.Item("U_IXVINOR_Next").Value.ToString).Replace("'", "''") & "')")
                    End If
                End If
            Catch ex As Exception
                SBOTools.StatusBarSetText("SD-One : problème de calcul du prochain numéro pour " & oRs.Fields.Item("Name").Value.ToString & vbCrLf & ex.Message & vbCrLf & "Stacktrace=" & ex.StackTrace & vbCrLf & "Source=" & ex.Source & vbCrLf & "TargetSite=" & ex.TargetSite.Name, CType(5, SAPbouiCOM.BoMessageTime), SAPbouiCOM.BoStatusBarMessageType.smt_Warning)
            End Try

            oRs.MoveNext()
        End While
        oRs = Nothing
        oRs2 = Nothing

        ' Report import runs after all departments are processed, whether or not any of them
        ' failed.
        If frmParamGeneraux.ImportStandardRpt() Then
            ' Shown only when ImportStandardRpt returns True.
            SBOapp.MessageBox("Les paramètres standard d'impressions de SD-One ont été rétablis. Les états modifiés spécifiquement ont été sauvegardés dans le repertoire " & "SaveReport_" & StdReportVersion, 1, "Ok", "", "")
        End If
    End Sub
#End Region
End Module
