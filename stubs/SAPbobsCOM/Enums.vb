' Stand-in for the SAP Business One DI API (SAPbobsCOM): the enumerations the add-on uses, with the SDK's values.
Namespace SAPbobsCOM
    ''' <summary>
    ''' Only the object types the add-on needs are listed here, while the SDK's BoObjectTypes has
    ''' many more members. ServiceTypes likewise holds just the form preferences service.
    ''' </summary>
    Public Enum BoObjectTypes
        oBusinessPartners = 2 : oItems = 4 : oUsers = 12 : oInvoices = 13 : oCreditNotes = 14 : oDeliveryNotes = 15 : oReturns = 16
        oOrders = 17 : oPurchaseInvoices = 18 : oPurchaseCreditNotes = 19 : oPurchaseDeliveryNotes = 20 : oPurchaseReturns = 21
        oPurchaseOrders = 22 : oQuotations = 23 : oIncomingPayments = 24 : oContacts = 33 : oVendorPayments = 46 : oInventoryGenEntry = 59
        oInventoryGenExit = 60 : oStockTransfer = 67 : oDrafts = 112 : oUserFields = 152 : oUserTables = 153 : oDownPayments = 203
        oUserQueries = 110 : oQueryCategories = 134 : oPurchaseDownPayments = 204 : oAttachments2 = 221 : BoRecordset = 300 : BoBridge = 305
        oReturnRequest = 234000031 : oGoodsReturnRequest = 234000032 : oPurchaseQuotations = 540000006 : oPurchaseRequest = 1470000113
    End Enum
    Public Enum BoDataServerTypes
        dst_MSSQL = 1 : dst_DB_2 = 2 : dst_SYBASE = 3 : dst_MSSQL2005 = 4 : dst_MAXDB = 5 : dst_MSSQL2008 = 6 : dst_MSSQL2012 = 7
        dst_MSSQL2014 = 8 : dst_HANADB = 9 : dst_MSSQL2016 = 10 : dst_MSSQL2017 = 11 : dst_MSSQL2019 = 15
    End Enum
    Public Enum BoYesNoEnum
        tNO = 0 : tYES = 1
    End Enum
    Public Enum BoStatus
        bost_Open = 0 : bost_Close = 1 : bost_Paid = 2 : bost_Delivered = 3
    End Enum
    Public Enum BoWfTransOpt
        wf_RollBack = 0 : wf_Commit = 1
    End Enum
    Public Enum BoXmlExportTypes
        xet_AllNodes = 0 : xet_ValidNodesOnly = 1 : xet_NodesAsProperties = 2 : xet_ExportImportMode = 3
    End Enum
    Public Enum BoMoneyPrecisionTypes
        mpt_Sum = 0 : mpt_Price = 1 : mpt_Rate = 2 : mpt_Quantity = 3 : mpt_Percent = 4 : mpt_Measure = 5 : mpt_Tax = 6
    End Enum
    Public Enum BoDocSpecialLineType
        dslt_Text = 0 : dslt_Subtotal = 1
    End Enum
    Public Enum BoActivities
        cn_Conversation = 0 : cn_Meeting = 1 : cn_Task = 2 : cn_Other = 3 : cn_Note = 4 : cn_Campaign = 5
    End Enum
    Public Enum BoFieldTypes
        db_Alpha = 0 : db_Memo = 1 : db_Numeric = 2 : db_Date = 3 : db_Float = 4
    End Enum
    Public Enum BoFldSubTypes
        st_None = 0 : st_Phone = 35 : st_Percentage = 37 : st_Address = 63 : st_Link = 66 : st_Checkbox = 67 : st_Image = 73
        st_Measurement = 77 : st_Price = 80 : st_Quantity = 81 : st_Rate = 82 : st_Sum = 83 : st_Time = 84
    End Enum
    Public Enum BoUTBTableType
        bott_NoObject = 0 : bott_Document = 1 : bott_DocumentLines = 2 : bott_MasterData = 3 : bott_MasterDataLines = 4 : bott_NoObjectAutoIncrement = 5
    End Enum
    Public Enum ServiceTypes
        FormPreferencesService = 32
    End Enum
    Public Enum FormPreferencesServiceDataInterfaces
        fpsdiColumnsPreferencesParams = 0
    End Enum
End Namespace
