' Builds the financial summary of one job, identified by the "CodeDos" user data source, and shows
' it on pane 7 of the form. The job code is first passed to Exec_PrepareListDocDossier. One
' grouped query over IXVINOR_SD1_ListeDocs then returns every per-category amount in a single row.
' Each amount becomes a text value in a user data source, using the company decimal separator, and
' its link item is enabled only when the amount is non-zero. Selected amounts are added into
' sales, purchase and production totals, which give the result, the margin percentage and an
' optional configured indicator. Calls to SboForm.Freeze and switches of SboForm.PaneLevel bracket
' the work, and the method expects pane 7 to be active when it is called.
#Region "Imports"

Imports SAPbouiCOM
Imports SAPbobsCOM


Imports IXVINOR_ClassLib
Imports IXVINOR_SBOClass
Imports SD_One_Tools

#End Region

Partial Public Class frmDossier

#Region "Loading"

    ''' <summary>
    ''' With init set to True, every summary field is reset to zero and the method returns without
    ''' querying anything. Otherwise it recomputes all fields from the job's documents. It does
    ''' nothing in find mode, when the form has no user data sources, when the job code is missing
    ''' or empty, or when the active pane is not 7.
    ''' </summary>
    Public Sub LoadSynthese(Optional init As Boolean = False)
        Dim oItms As SAPbouiCOM.Items
        ' DecSep is read from OADM. Every displayed number goes through Replace(",",
        ' DecSep).Replace(".", DecSep), so either separator produced by ToString ends up as the
        ' company separator. For example, 1234.5 with DecSep "," displays as "1234,5".
        Dim Sql As String, oRs As ADODB.Recordset, oRSC As SAPbobsCOM.Recordset, DecSep As String
        ' totCdes accumulates the sales side, TotAchat the purchase side and TotProdu the
        ' production side. Result and margin are derived from these three values once all fields
        ' are filled.
        Dim totCdes As Decimal
        Dim TotAchat As Decimal
        Dim TotProdu As Decimal
        ' IndSup holds the caption of the optional configured indicator. It stays empty when no
        ' indicator is defined.
        Dim IndSup As String
        Try

            ' The pane check also blocks nested calls while the summary is computing, because the
            ' pane is switched to 10 during that time.
            If SboForm.Mode = BoFormMode.fm_FIND_MODE OrElse SboUserDataSources.Count = 0 _
            OrElse SboUserDataSources.Item("CodeDos") Is Nothing OrElse SboUserDataSources.Item("CodeDos").ValueEx.Length = 0 _
            OrElse SboForm.PaneLevel <> 7 Then Exit Sub


            oItms = SboFormItems
            ' The form stays frozen while dozens of fields change, so it is not redrawn after each
            ' one.
            SboForm.Freeze(True)

            ' The init path leaves through Exit Sub inside the Try. That skips the final
            ' Freeze(False) after End Try, so the form has to be unfrozen here before leaving.
            If init Then
                SboUserDataSources.Item("Commande").Value = "0"
                SboUserDataSources.Item("Livraison").Value = "0"
                SboUserDataSources.Item("Facture").Value = "0"
                SboUserDataSources.Item("Acompte").Value = "0"
                SboUserDataSources.Item("DAcompte").Value = "0"
                SboUserDataSources.Item("AcompteC").Value = "0"
                SboUserDataSources.Item("PCommande").Value = "0"
                SboUserDataSources.Item("PLivraison").Value = "0"
                SboUserDataSources.Item("PFacture").Value = "0"
                SboUserDataSources.Item("PAcompte").Value = "0"
                SboUserDataSources.Item("PDAcompte").Value = "0"
                SboUserDataSources.Item("PAcompteC").Value = "0"
                SboUserDataSources.Item("VteSto").Value = "0"
                SboUserDataSources.Item("VarSto").Value = "0"
                SboUserDataSources.Item("ActEnCour").Value = "0"
                SboUserDataSources.Item("NbActEnCou").Value = "0"
                SboUserDataSources.Item("PFactureC").Value = "0"
                SboUserDataSources.Item("FactureC").Value = "0"
                SboUserDataSources.Item("ActClot").Value = "0"
                SboUserDataSources.Item("NbActClot").Value = "0"
                SboUserDataSources.Item("FraisInt").Value = "0"
                SboUserDataSources.Item("Avoir").Value = "0"
                SboUserDataSources.Item("PAvoir").Value = "0"
                SboUserDataSources.Item("TotVentes").Value = "0"
                SboUserDataSources.Item("TotAchat").Value = "0"
                SboUserDataSources.Item("TotProd").Value = "0"
                SboUserDataSources.Item("Encaisse").Value = "0"
                SboUserDataSources.Item("Decaisse").Value = "0"

                SboUserDataSources.Item("IndSup").Value = "0"

                SboUserDataSources.Item("PrcMrge").Value = "0.00 %"

                SboUserDataSources.Item("Resultat").Value = "0"
                SboUserDataSources.Item("IndSup").Value = "0"
                ' A ForeColor of -1 restores the default colour, undoing the red that is applied
                ' when a result is negative.
                oItms.Item("tResult").ForeColor = -1
                oItms.Item("tPrcMarge").ForeColor = -1
                SboForm.Freeze(False)
                Exit Sub
            End If
            ' The form is unfrozen so that the switch to pane 10 is drawn, then frozen again while
            ' the queries run. Pane 7 is restored at the end, or in the Catch if anything fails.
            SboForm.Freeze(False)

            SboForm.PaneLevel = 10

            SboForm.Freeze(True)


            ' Must run before the query below, which reads IXVINOR_SD1_ListeDocs for the same job
            ' code.
            Exec_PrepareListDocDossier(SboUserDataSources.Item("CodeDos").ValueEx)

            ' Every column sums LineTotal, or Quantity for the counts, over the rows whose ObjType
            ' matches that column. The numeric codes follow the usual SAP Business One object
            ' types: 17 sales order, 15 delivery, 13 A/R invoice, 22 purchase order, 20 goods
            ' receipt PO, 18 A/P invoice, 24 incoming payment, 46 outgoing payment, 203 and 204
            ' down payments, 14 and 19 credit memos. An "Open" column needs both the line and the
            ' document open, while a "Closed" column accepts either one closed. VarSto adds '20DC'
            ' rows and subtracts '21D' rows. The ClosedAcpFact columns add the '-RE' rows and
            ' subtract the '-Acp' rows, so 500 on '203-RE' and 200 on '14-Acp' give 300. Rows are
            ' kept when either the full ObjType or its first three characters appear in
            ' ListObjAccess, so '203-F' passes when '203' is listed. Grouping by the job code
            ' yields at most one row, and no row at all when the job has no matching documents.
            Sql = "Select " &
                    "v.""U_IXVINOR_Dossier"", " &
                    "sum (CASE when v.""ObjType""='17' and v.""LineStatus""='O' and v.""DocStatus""='O' then ""LineTotal"" else 0 end) as ""OpenCommandeV"", " &
                    "sum (CASE when v.""ObjType""='15' and v.""LineStatus""='O' and v.""DocStatus""='O' then ""LineTotal"" else 0 end) as ""OpenBLV"", " &
                    "sum (CASE when v.""ObjType""='13' and v.""LineStatus""='O' and v.""DocStatus""='O' then ""LineTotal"" else 0 end) as ""OpenFactV"", " &
                    "sum (CASE when v.""ObjType""='203-F' and v.""LineStatus""='O' and v.""DocStatus""='O' then ""LineTotal"" else 0 end) as ""OpenAcpFactV"", " &
                    "sum (CASE when v.""ObjType""='203-D' and v.""LineStatus""='O' and v.""DocStatus""='O' then ""LineTotal"" else 0 end) as ""OpenAcpDemV"", " &
                    "sum (CASE when v.""ObjType""='22' and v.""LineStatus""='O' and v.""DocStatus""='O' then ""LineTotal"" else 0 end) as ""OpenCommandeA"", " &
                    "sum (CASE when v.""ObjType""='20' and v.""LineStatus""='O' and v.""DocStatus""='O' then ""LineTotal"" else 0 end) as ""OpenBLA"", " &
                    "sum (CASE when v.""ObjType""='18' and v.""LineStatus""='O' and v.""DocStatus""='O' then ""LineTotal"" else 0 end) as ""OpenFactA"", " &
                    "sum (CASE when v.""ObjType""='204-F' and v.""LineStatus""='O' and v.""DocStatus""='O' then ""LineTotal"" else 0 end) as ""OpenAcpFactA"", " &
                    "sum (CASE when v.""ObjType""='204-D' and v.""LineStatus""='O' and v.""DocStatus""='O' then ""LineTotal"" else 0 end) as ""OpenAcpDemA"", " &
                    "sum (CASE when v.""ObjType""='-1' and v.""LineStatus""='O' and v.""DocStatus""='O' then ""LineTotal"" else 0 end) as ""AchatSto"", " &
                    "sum (CASE when v.""ObjType""='-2' and v.""LineStatus""='O' and v.""DocStatus""='O' then ""LineTotal"" else 0 end) as ""OpenActValue"", " &
                    "sum (CASE when v.""ObjType""='-2' and v.""LineStatus""='O' and v.""DocStatus""='O' then ""Quantity"" else 0 end) as ""OpenActQte"", " &
                    "sum (CASE when v.""ObjType""='18' and (v.""LineStatus""='C' or v.""DocStatus""='C') then ""LineTotal"" else 0 end) as ""ClosedFactA"", " &
                    "sum (CASE when v.""ObjType""='24' and (v.""LineStatus""='C' or v.""DocStatus""='C') then ""LineTotal"" else 0 end) as ""ClosedEncaiss"", " &
                    "sum (CASE when v.""ObjType""='13' and (v.""LineStatus""='C' or v.""DocStatus""='C') then ""LineTotal"" else 0 end) as ""ClosedFactV"", " &
                    "sum (CASE when v.""ObjType""='20DC' and (v.""LineStatus""='C' or v.""DocStatus""='C') then ""LineTotal"" else (CASE when v.""ObjType""='21D' and (v.""LineStatus""='C' or v.""DocStatus""='C') then -""LineTotal"" else 0 end) end ) as ""VarSto"", " &
                    "sum (CASE when v.""ObjType""='46' and (v.""LineStatus""='C' or v.""DocStatus""='C') then ""LineTotal"" else 0 end) as ""ClosedDecaiss"", " &
                    "sum (CASE when v.""ObjType""='-2' and (v.""LineStatus""='C' or v.""DocStatus""='C') then ""LineTotal"" else 0 end) as ""ClosedActValue"", " &
                    "sum (CASE when v.""ObjType""='-2' and (v.""LineStatus""='C' or v.""DocStatus""='C') then ""Quantity""  else 0 end) as ""ClosedActQte"", " &
                    "sum (CASE when v.""ObjType""='14-' then ""LineTotal""  else 0 end) as ""AvoirV"", " &
                    "sum (CASE when v.""ObjType""='19-' then ""LineTotal""  else 0 end) as ""AvoirA"", " &
                    "sum (CASE when v.""ObjType"" in ('203-RE','14-Acp') then (case when right( v.""ObjType"",3)<>'Acp' then ""LineTotal"" else -""LineTotal"" end) else 0 end) as ""ClosedAcpFactV"", " &
                    "sum (CASE when v.""ObjType"" in ('204-RE','19-Acp') then (case when right( v.""ObjType"",3)<>'Acp' then ""LineTotal"" else -""LineTotal"" end) else 0 end) as ""ClosedAcpFactA"", " &
                    "sum (CASE when v.""ObjType""='-3' then ""LineTotal"" else 0 end) as Frais " &
                "from ""IXVINOR_SD1_ListeDocs"" v " &
                "where v.""U_IXVINOR_Dossier""='" & IXVINOR_ClassLib.Objets.StrClean(SboUserDataSources.Item("CodeDos").ValueEx, False) & "' " _
                                & "AND (left(v.""ObjType"",3) in(" & ListObjAccess & ") or v.""ObjType"" in(" & ListObjAccess & ")) " & _
                "group by v.""U_IXVINOR_Dossier"""

            ' This query runs on the ADO connection, while the separator lookup below uses a
            ' company Recordset.
            oRs = ADOcnSBO.Execute(Sql)

            ' The totals start at zero on every call, so a refresh never adds to the figures of a
            ' previous run.
            totCdes = 0
            TotAchat = 0
            TotProdu = 0

            oRSC = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
            oRSC.DoQuery("select ""DecSep"" from OADM")
            If Not oRSC.EoF Then DecSep = oRSC.Fields.Item(0).Value.ToString

            ' Every block below follows the same pattern. A non-zero amount is displayed, possibly
            ' added to a total, and its link enabled. Otherwise the field shows "0" and the link
            ' is disabled. EOF is checked in each block because an empty result simply means every
            ' amount is zero.
            If Not oRs.EOF AndAlso oRs.Fields("OpenCommandeV").Value <> 0 Then
                SboUserDataSources.Item("Commande").Value = oRs.Fields("OpenCommandeV").Value.ToString().Replace(",", DecSep).Replace(".", DecSep)
                totCdes += oRs.Fields("OpenCommandeV").Value

                oItms.Item("LnkCdes").Enabled = True
            Else
                SboUserDataSources.Item("Commande").Value = "0"
                oItms.Item("LnkCdes").Enabled = False
            End If
            If Not oRs.EOF AndAlso oRs.Fields("OpenBLV").Value <> 0 Then
                SboUserDataSources.Item("Livraison").Value = oRs.Fields("OpenBLV").Value.ToString().Replace(",", DecSep).Replace(".", DecSep)
                totCdes += oRs.Fields("OpenBLV").Value
                oItms.Item("LnkBL").Enabled = True
            Else
                SboUserDataSources.Item("Livraison").Value = "0"
                oItms.Item("LnkBL").Enabled = False
            End If
            If Not oRs.EOF AndAlso oRs.Fields("OpenFactV").Value <> 0 Then
                SboUserDataSources.Item("Facture").Value = oRs.Fields("OpenFactV").Value.ToString().Replace(",", DecSep).Replace(".", DecSep)
                totCdes += oRs.Fields("OpenFactV").Value
                oItms.Item("LnkFacture").Enabled = True
            Else
                SboUserDataSources.Item("Facture").Value = "0"
                oItms.Item("LnkFacture").Enabled = False
            End If
            ' Down payments, both open and requested, are only displayed. They are never added to
            ' any total.
            If Not oRs.EOF AndAlso oRs.Fields("OpenAcpFactV").Value <> 0 Then
                SboUserDataSources.Item("Acompte").Value = oRs.Fields("OpenAcpFactV").Value.ToString().Replace(",", DecSep).Replace(".", DecSep)
                oItms.Item("LnkAcpts").Enabled = True
            Else
                SboUserDataSources.Item("Acompte").Value = "0"
                oItms.Item("LnkAcpts").Enabled = False
            End If
            If Not oRs.EOF AndAlso oRs.Fields("OpenAcpDemV").Value <> 0 Then
                SboUserDataSources.Item("DAcompte").Value = oRs.Fields("OpenAcpDemV").Value.ToString().Replace(",", DecSep).Replace(".", DecSep)
                oItms.Item("LnkDAcpts").Enabled = True
            Else
                SboUserDataSources.Item("DAcompte").Value = "0"
                oItms.Item("LnkDAcpts").Enabled = False
            End If
            ' Open purchase orders, goods receipts and A/P invoices make up the base of TotAchat.
            If Not oRs.EOF AndAlso oRs.Fields("OpenCommandeA").Value <> 0 Then
                SboUserDataSources.Item("PCommande").Value = oRs.Fields("OpenCommandeA").Value.ToString().Replace(",", DecSep).Replace(".", DecSep)
                TotAchat += oRs.Fields("OpenCommandeA").Value
                oItms.Item("LnkPCdes").Enabled = True
            Else
                SboUserDataSources.Item("PCommande").Value = "0"
                oItms.Item("LnkPCdes").Enabled = False
            End If
            If Not oRs.EOF AndAlso oRs.Fields("OpenBLA").Value <> 0 Then
                SboUserDataSources.Item("PLivraison").Value = oRs.Fields("OpenBLA").Value.ToString().Replace(",", DecSep).Replace(".", DecSep)
                TotAchat += oRs.Fields("OpenBLA").Value
                oItms.Item("LnkPBL").Enabled = True
            Else
                SboUserDataSources.Item("PLivraison").Value = "0"
                oItms.Item("LnkPBL").Enabled = False
            End If
            If Not oRs.EOF AndAlso oRs.Fields("OpenFactA").Value <> 0 Then
                SboUserDataSources.Item("PFacture").Value = oRs.Fields("OpenFactA").Value.ToString().Replace(",", DecSep).Replace(".", DecSep)
                TotAchat += oRs.Fields("OpenFactA").Value
                oItms.Item("LnkPFactur").Enabled = True
            Else
                SboUserDataSources.Item("PFacture").Value = "0"
                oItms.Item("LnkPFactur").Enabled = False
            End If
            If Not oRs.EOF AndAlso oRs.Fields("OpenAcpFactA").Value <> 0 Then
                SboUserDataSources.Item("PAcompte").Value = oRs.Fields("OpenAcpFactA").Value.ToString().Replace(",", DecSep).Replace(".", DecSep)
                oItms.Item("LnkPAcpts").Enabled = True
            Else
                SboUserDataSources.Item("PAcompte").Value = "0"
                oItms.Item("LnkPAcpts").Enabled = False
            End If
            If Not oRs.EOF AndAlso oRs.Fields("OpenAcpDemA").Value <> 0 Then
                SboUserDataSources.Item("PDAcompte").Value = oRs.Fields("OpenAcpDemA").Value.ToString().Replace(",", DecSep).Replace(".", DecSep)
                oItms.Item("LnkPDAcpts").Enabled = True
            Else
                SboUserDataSources.Item("PDAcompte").Value = "0"
                oItms.Item("LnkPDAcpts").Enabled = False
            End If

            ' This amount is shown in the "VteSto" field. It counts as a purchase cost only when
            ' the "ValAchat" option is "Y", but it is displayed either way.
            If Not oRs.EOF AndAlso oRs.Fields("AchatSto").Value <> 0 Then
                SboUserDataSources.Item("VteSto").Value = oRs.Fields("AchatSto").Value.ToString().Replace(",", DecSep).Replace(".", DecSep)
                If SboUserDataSources.Item("ValAchat").ValueEx = "Y" Then TotAchat += oRs.Fields("AchatSto").Value
                oItms.Item("LnkVteSto").Enabled = True
            Else
                SboUserDataSources.Item("VteSto").Value = "0"
                oItms.Item("LnkVteSto").Enabled = False
            End If
            ' The open value counts as production cost only when "ValActCour" is "Y". The quantity
            ' is always displayed next to the value.
            If Not oRs.EOF AndAlso oRs.Fields("OpenActValue").Value <> 0 Then
                SboUserDataSources.Item("ActEnCour").Value = oRs.Fields("OpenActValue").Value.ToString().Replace(",", DecSep).Replace(".", DecSep)
                SboUserDataSources.Item("NbActEnCou").Value = oRs.Fields("OpenActQte").Value.ToString().Replace(",", DecSep).Replace(".", DecSep)
                If SboUserDataSources.Item("ValActCour").ValueEx = "Y" Then TotProdu += oRs.Fields("OpenActValue").Value
                oItms.Item("LnkAct").Enabled = True
            Else
                SboUserDataSources.Item("ActEnCour").Value = "0"
                SboUserDataSources.Item("NbActEnCou").Value = "0"
                oItms.Item("LnkAct").Enabled = False
            End If

            ' Closed A/P invoices also go into TotAchat, so open and closed invoices together give
            ' the full purchase cost.
            If Not oRs.EOF AndAlso oRs.Fields("ClosedFactA").Value <> 0 Then
                SboUserDataSources.Item("PFactureC").Value = oRs.Fields("ClosedFactA").Value.ToString().Replace(",", DecSep).Replace(".", DecSep)
                TotAchat += oRs.Fields("ClosedFactA").Value

                oItms.Item("LnkPFactC").Enabled = True
            Else
                SboUserDataSources.Item("PFactureC").Value = "0"
                oItms.Item("LnkPFactC").Enabled = False
            End If
            ' Incoming and outgoing payments are shown for information only and never change the
            ' result.
            If Not oRs.EOF AndAlso oRs.Fields("ClosedEncaiss").Value <> 0 Then
                SboUserDataSources.Item("Encaisse").Value = oRs.Fields("ClosedEncaiss").Value.ToString().Replace(",", DecSep).Replace(".", DecSep)
                oItms.Item("LnkEncaiss").Enabled = True
            Else
                SboUserDataSources.Item("Encaisse").Value = "0"
                oItms.Item("LnkEncaiss").Enabled = False
            End If
            ' Closed A/R invoices join the open ones in totCdes. With 6000 open and 4000 closed,
            ' sales reach 10000 before credit memos.
            If Not oRs.EOF AndAlso oRs.Fields("ClosedFactV").Value <> 0 Then
                SboUserDataSources.Item("FactureC").Value = oRs.Fields("ClosedFactV").Value.ToString().Replace(",", DecSep).Replace(".", DecSep)

                totCdes += oRs.Fields("ClosedFactV").Value
                oItms.Item("LnkFactC").Enabled = True
            Else
                SboUserDataSources.Item("FactureC").Value = "0"
                oItms.Item("LnkFactC").Enabled = False
            End If

            ' The stock variation can be negative, because '21D' rows are subtracted in the query.
            ' In that case it lowers TotAchat.
            If Not oRs.EOF AndAlso oRs.Fields("VarSto").Value <> 0 Then
                SboUserDataSources.Item("VarSto").Value = oRs.Fields("VarSto").Value.ToString().Replace(",", DecSep).Replace(".", DecSep)
                oItms.Item("LnkVarSto").Enabled = True
                TotAchat += oRs.Fields("VarSto").Value
            Else
                SboUserDataSources.Item("VarSto").Value = "0"
                oItms.Item("LnkVarSto").Enabled = False
            End If
            If Not oRs.EOF AndAlso oRs.Fields("ClosedDecaiss").Value <> 0 Then
                SboUserDataSources.Item("Decaisse").Value = oRs.Fields("ClosedDecaiss").Value.ToString().Replace(",", DecSep).Replace(".", DecSep)
                oItms.Item("LnkDecaiss").Enabled = True
            Else
                SboUserDataSources.Item("Decaisse").Value = "0"
                oItms.Item("LnkDecaiss").Enabled = False
            End If
            ' The closed value counts as production cost only when "ValActClot" is "Y".
            If Not oRs.EOF AndAlso oRs.Fields("ClosedActValue").Value <> 0 Then
                SboUserDataSources.Item("ActClot").Value = oRs.Fields("ClosedActValue").Value.ToString().Replace(",", DecSep).Replace(".", DecSep)
                SboUserDataSources.Item("NbActClot").Value = oRs.Fields("ClosedActQte").Value.ToString().Replace(",", DecSep).Replace(".", DecSep)
                If SboUserDataSources.Item("ValActClot").ValueEx = "Y" Then TotProdu += oRs.Fields("ClosedActValue").Value
                oItms.Item("LnkActC").Enabled = True
            Else
                SboUserDataSources.Item("ActClot").Value = "0"
                SboUserDataSources.Item("NbActClot").Value = "0"
                oItms.Item("LnkActC").Enabled = False
            End If

            ' The fee amount has no link item. It is added to production cost only when "ValFrais"
            ' is "Y".
            If Not oRs.EOF AndAlso oRs.Fields("Frais").Value <> 0 Then
                SboUserDataSources.Item("FraisInt").Value = oRs.Fields("Frais").Value.ToString().Replace(",", DecSep).Replace(".", DecSep)
                If SboUserDataSources.Item("ValFrais").ValueEx = "Y" Then TotProdu += oRs.Fields("Frais").Value
            Else
                SboUserDataSources.Item("FraisInt").Value = "0"
            End If

            ' Credit memos reduce their side of the totals. For example, 10000 of invoices with a
            ' 1500 sales credit memo gives totCdes = 8500.
            If Not oRs.EOF AndAlso oRs.Fields("AvoirV").Value <> 0 Then
                SboUserDataSources.Item("Avoir").Value = oRs.Fields("AvoirV").Value.ToString().Replace(",", DecSep).Replace(".", DecSep)
                totCdes -= oRs.Fields("AvoirV").Value
                oItms.Item("LnkAvoir").Enabled = True
            Else
                SboUserDataSources.Item("Avoir").Value = "0"
                oItms.Item("LnkAvoir").Enabled = False
            End If
            If Not oRs.EOF AndAlso oRs.Fields("AvoirA").Value <> 0 Then
                SboUserDataSources.Item("PAvoir").Value = oRs.Fields("AvoirA").Value.ToString().Replace(",", DecSep).Replace(".", DecSep)
                TotAchat -= oRs.Fields("AvoirA").Value
                oItms.Item("LnkPAvoir").Enabled = True
            Else
                SboUserDataSources.Item("PAvoir").Value = "0"
                oItms.Item("LnkPAvoir").Enabled = False
            End If

            ' Closed down payments, like open ones, are displayed without affecting any total.
            If Not oRs.EOF AndAlso oRs.Fields("ClosedAcpFactV").Value <> 0 Then
                SboUserDataSources.Item("AcompteC").Value = oRs.Fields("ClosedAcpFactV").Value.ToString().Replace(",", DecSep).Replace(".", DecSep)
                oItms.Item("LnkAcptC").Enabled = True
            Else
                SboUserDataSources.Item("AcompteC").Value = "0"
                oItms.Item("LnkAcptC").Enabled = False
            End If
            If Not oRs.EOF AndAlso oRs.Fields("ClosedAcpFactA").Value <> 0 Then
                SboUserDataSources.Item("PAcompteC").Value = oRs.Fields("ClosedAcpFactA").Value.ToString().Replace(",", DecSep).Replace(".", DecSep)
                oItms.Item("LnkPAcptC").Enabled = True
            Else
                SboUserDataSources.Item("PAcompteC").Value = "0"
                oItms.Item("LnkPAcptC").Enabled = False
            End If
            ' The recordset is closed only after every column has been read, since all blocks
            ' above read from the same row.
            oRs.Close()

            ' The three totals are displayed as computed, without rounding. Only the result and
            ' the margin are rounded to two decimals.
            SboUserDataSources.Item("TotVentes").Value = totCdes.ToString().Replace(",", DecSep).Replace(".", DecSep)
            SboUserDataSources.Item("TotAchat").Value = TotAchat.ToString().Replace(",", DecSep).Replace(".", DecSep)
            SboUserDataSources.Item("TotProd").Value = TotProdu.ToString().Replace(",", DecSep).Replace(".", DecSep)
            ' Result = sales − purchases − production. With sales 8500, purchases 5000 and
            ' production 1200, the result is 2300.
            SboUserDataSources.Item("Resultat").Value = Math.Round(totCdes - TotAchat - TotProdu, 2).ToString().Replace(",", DecSep).Replace(".", DecSep)
            ' The margin is the result as a percentage of sales: 2300 / 8500 × 100 = 27.058…,
            ' shown as "27.06 % ". When sales are zero, a fixed "0.00 % " is shown instead of
            ' dividing by zero.
            If totCdes <> 0 Then
                SboUserDataSources.Item("PrcMrge").Value = Math.Round(((totCdes - TotAchat - TotProdu) / totCdes * 100), 2).ToString().Replace(",", DecSep).Replace(".", DecSep) & " % "
            Else
                SboUserDataSources.Item("PrcMrge").Value = "0.00 % "
            End If

            IndSup = ""
            ' When a margin indicator is configured, MargeISupR is treated as an SQL expression.
            ' {COUT} is replaced with purchases plus production and {VENTE} with sales, each cast
            ' to NUMERIC(19,6). For the figures above, {COUT} becomes 6200 and {VENTE} becomes
            ' 8500.
            If clsParamGeneraux.MargeDossierParams.isDefined Then
                IndSup = clsParamGeneraux.MargeDossierParams.MargeISupN
                Dim sRequeteI As String = clsParamGeneraux.MargeDossierParams.MargeISupR
                sRequeteI = sRequeteI.Replace("{COUT}", "CAST(" & IXVINOR_ClassLib.Objets.ValClean((TotAchat + TotProdu), False, True, True) & " AS NUMERIC(19,6))")
                sRequeteI = sRequeteI.Replace("{VENTE}", "CAST(" & IXVINOR_ClassLib.Objets.ValClean((totCdes), False, True, True) & " AS NUMERIC(19,6))")
                ' On SAP HANA a SELECT needs a FROM clause, so " FROM DUMMY " is appended there.
                ' Other databases get the bare SELECT.
                oRSC.DoQuery("SELECT " + sRequeteI + IIf(SBOTools.IsB1HVersion, " FROM DUMMY ", ""))
                ' Reads the first column only. A NULL result makes CDec throw. The Catch then logs
                ' it, the fields filled earlier keep their values, and the pane goes back to 7.
                SboUserDataSources.Item("IndSup").Value = Math.Round(CDec(oRSC.Fields.Item(0).Value), 2).ToString().Replace(",", DecSep).Replace(".", DecSep)
                ' The label shows the configured indicator name followed by " : ". The label and
                ' its value are shown only when an indicator is defined.
                SboFormItems.Item("lIndSup").Specific.caption = IndSup & " : "
                SboFormItems.Item("lIndSup").Visible = True
                SboFormItems.Item("tIndSup").Visible = True
            Else
                ' With no indicator defined, both items are hidden, and "IndSup" keeps whatever
                ' value it held before.
                SboFormItems.Item("lIndSup").Visible = False
                SboFormItems.Item("tIndSup").Visible = False
            End If
            ' The company recordset is released here. It was used both for the separator and for
            ' the indicator query.
            oRSC = Nothing

            ' The result and indicator values are set to bold every time, not only when they
            ' change.
            oItms.Item("tResult").TextStyle = BoTextStyle.ts_BOLD
            oItms.Item("tIndSup").TextStyle = BoTextStyle.ts_BOLD
            ' A negative result turns both the result and the margin red. Otherwise both go back
            ' to the default colour (-1), so a colour left over from an earlier job is cleared.
            If totCdes - TotAchat - TotProdu < 0 Then
                oItms.Item("tPrcMarge").ForeColor = RGB(255, 0, 0)
                oItms.Item("tResult").ForeColor = RGB(255, 0, 0)
            Else
                oItms.Item("tPrcMarge").ForeColor = -1
                oItms.Item("tResult").ForeColor = -1
            End If

            ' Switching back to pane 7 shows the filled summary. It also lets the guard at the top
            ' accept the next call.
            SboForm.PaneLevel = 7
        Catch ex As Exception
            ' On any error the exception is logged and pane 7 is restored. Fields written before
            ' the failure keep their new values, and later fields keep their previous ones.
            LogError("frmDossier.LoadSynthese", ex, "")
            SboForm.PaneLevel = 7
        End Try
        ' This runs after both normal completion and a caught exception, so the form is unfrozen
        ' on both paths.
        SboForm.Freeze(False)
    End Sub

#End Region

End Class
