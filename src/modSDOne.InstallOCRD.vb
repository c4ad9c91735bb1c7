' Upgrade helpers for the SAP Business One database schema, working through the DI API objects on
' SBOcomp and the ADO connection ADOcnSBO. Each helper checks the current state first and acts
' only when a change is still needed. That makes the installation steps safe to repeat. Failures
' from the DI API are passed to Fatal together with SBOcomp's last error text.
Imports ADODB
Imports IXVINOR_ClassLib.Objets
Imports IXVINOR_ClassLib
Imports IXVINOR_SBOClass
Imports System.Runtime.InteropServices


Partial Module modSDOne

#Region "SpecificTools"
    ''' <summary>
    ''' Returns True when the stored description differed and a rename was issued. Returns False
    ''' when it already matches, so a repeated install leaves the field alone.
    ''' </summary>
    Private Function RenameUDF(ByVal pTableName As String, ByVal pUDFName As String, ByVal pNewDescription As String) As Boolean
        If SBOTools.GetUDFDescription(pTableName, pUDFName) <> pNewDescription Then
            If SBOTools.RenameUDF(pTableName, pUDFName, pNewDescription) <> 0 Then
                Fatal("Impossible de renommer le champ '" & pUDFName & "' pour la table '" & pTableName & "' : " & SBOcomp.GetLastErrorDescription)
            End If
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' pNbValidValuesToControl guards against adding the same value twice. If a field holds 2
    ''' values and 2 is passed, a third is added. On the next run the count is 3, so nothing is
    ''' added and the function returns False.
    ''' </summary>
    Private Function AddValidValueInUDF(ByVal pTableName As String, ByVal pUDFName As String, ByVal pValidValueValue As String, ByVal pValidValueDescription As String, ByVal pNbValidValuesToControl As Integer, Optional ByVal pIsDefault As Boolean = False) As Boolean
        Dim oUDF As SAPbobsCOM.UserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

        ' GetByKey needs the numeric field ID, not the field name, so it is looked up first.
        If oUDF.GetByKey(pTableName, SBOTools.GetFieldID(pTableName, pUDFName)) AndAlso oUDF.ValidValues.Count = pNbValidValuesToControl Then
            oUDF.ValidValues.Add()
            oUDF.ValidValues.Value = pValidValueValue
            oUDF.ValidValues.Description = pValidValueDescription
            If pIsDefault Then
                oUDF.DefaultValue = pValidValueValue
            End If
            If oUDF.Update <> 0 Then
                Fatal("Impossible de mettre à jour le champ '" & pUDFName & "' pour la table '" & pTableName & "' : " & SBOcomp.GetLastErrorDescription)
            End If
            oUDF = Nothing
            Return True
        Else
            oUDF = Nothing
            Return False
        End If
    End Function

    ''' <summary>
    ''' Merges two fields by copying values into the kept field and then deleting the old one.
    ''' Copying must come first, or the data would be lost with the removed field.
    ''' </summary>
    Private Function FusionUDFs(ByVal pTableName As String, ByVal pUDFNameToRemove As String, ByVal pUDFNameToWriteValue As String, ByVal pTableNameForValueTransfert As String) As Boolean
        Dim oRS As SAPbobsCOM.Recordset

        If SBOTools.UDFExists(pTableName, pUDFNameToRemove) AndAlso SBOTools.UDFExists(pTableName, pUDFNameToWriteValue) Then
            oRS = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' With no WHERE clause, every row of the transfer table is overwritten, including rows
            ' whose old field is empty.
            oRS.DoQuery("UPDATE " & StrClean(pTableNameForValueTransfert, False) & " SET ""U_" & pUDFNameToWriteValue & """ = ""U_" & pUDFNameToRemove & """")
            oRS = Nothing

            If SBOTools.RemoveUDF(pTableName, pUDFNameToRemove) <> 0 Then
                Fatal("Impossible de supprimer le champ '" & pUDFNameToRemove & "' pour la table '" & pTableName & "' : " & SBOcomp.GetLastErrorDescription)
            End If
            Return True
        Else
            Return False
        End If
    End Function
#End Region

#Region "Queries"
    ''' <summary>
    ''' Returns the HANA or SQL Server text of the same query, depending on the connected database.
    ''' </summary>
    Private ReadOnly Property QrySAP_TachesEnRetard() As String
        Get
            If SBOTools.IsB1HVersion Then
                Return My.Resources.resSQL_HANA.QrySAP_TachesEnRetard
            Else
                Return My.Resources.resSQL_MSSQL.QrySAP_TachesEnRetard
            End If
        End Get
    End Property
#End Region

    ''' <summary>
    ''' True when at least one saved query in OUQR has this exact name in the given category.
    ''' </summary>
    Private Function QueryIsExistsInCategory(ByVal pQueryName As String, ByVal pQueryCategory As Long) As Boolean
        Return (ADOTools.QueryToDataTable(ADOcnSBO, "SELECT ""IntrnalKey"" FROM OUQR WHERE ""QCategory"" = " & pQueryCategory.ToString & " AND ""QName"" = '" & StrClean(pQueryName, False) & "'", "").Rows.Count > 0)
    End Function

    ''' <summary>
    ''' Sets modif to True only when this call created the field, and never resets it.
    ''' </summary>
    Private Sub CheckInstallOCRD(ByRef modif As Boolean)
        Dim oUDF As SAPbobsCOM.UserFieldsMD

        If Not SBOTools.UDFExists("OCRD", "IXVINOR_SD1_PRPCODE") Then
            oUDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUDF.TableName = "OCRD"
            oUDF.Name = "IXVINOR_SD1_PRPCODE"
            oUDF.Description = "SD-One : Code prospect"
            oUDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUDF.Size = 15
            If oUDF.Add <> 0 Then
                Fatal("Impossible de créer le champ 'IXVINOR_SD1_PRPCODE' pour la table 'OCRD' : " & SBOcomp.GetLastErrorDescription)
            End If
            oUDF = Nothing
            modif = True
            ' The backfill runs only in the pass that creates the field. It gives existing rows
            ' with CardType 'L' their own CardCode as prospect code.
            SBOTools.SQLExec("UPDATE OCRD SET U_IXVINOR_SD1_PRPCODE=CardCode where CardType = 'L'")
        End If
    End Sub

End Module
