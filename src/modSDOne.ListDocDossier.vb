Imports System.Security.Cryptography
Imports System.Windows.Forms
Imports SAPbobsCOM
Imports SAPbouiCOM
Imports IXVINOR_ClassLib
Imports IXVINOR_ClassLib.ADOTools
Imports IXVINOR_SBOClass
Imports IXVINOR_CrystalTools
Imports IXVINOR_ZIP
Imports System.Data.SqlClient
Imports ADODB
Imports SD_One_Tools
Imports IXVINOR_SBOClass.SBOTools

Partial Module modSDOne

    ''' <summary>
    ''' Prepares the document list for a dossier. On SQL Server 2005 or 2008 it executes
    ''' IXVINOR_SD1_spPrepareListeDocDossier over ADOcnSBO. On any other server type it runs the
    ''' prepared statement PrepareListeDoc, passing the dossier as parameter 0.
    ''' </summary>
    Public Sub Exec_PrepareListDocDossier(pDossier As String)
        If SBOcomp.DbServerType <> BoDataServerTypes.dst_MSSQL2008 AndAlso SBOcomp.DbServerType <> BoDataServerTypes.dst_MSSQL2005 Then
            With Statement.PreparedStatement("PrepareListeDoc")
                .SetParams(0, pDossier)
                .ExecuteNonQuery()
            End With
        Else
            ADOcnSBO.Execute("EXEC ""IXVINOR_SD1_spPrepareListeDocDossier"" '" & StrClean(pDossier) & "'")
        End If
    End Sub

End Module
