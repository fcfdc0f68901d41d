' Stand-in for the ERP host's DI API (SAPbobsCOM): the enumerations the add-on uses.
Public Enum BoObjectTypes
    oInvoices = 13
    oDeliveryNotes = 15
    oOrders = 17
    oPurchaseInvoices = 18
    oPurchaseDeliveryNotes = 20
    oPurchaseOrders = 22
    oQuotations = 23
    oContacts = 33
    oDrafts = 112
    oUserTables = 153
    oUserFields = 152
    oUserQueries = 160
    oQueryCategories = 167
    oFormattedSearches = 219
    oAttachments2 = 221
    BoRecordset = 300
    oBridge = 305
    BoBridge = 305
End Enum
Public Enum BoDataServerTypes
    dst_MSSQL2005 = 4
    dst_MSSQL2008 = 6
    dst_HANADB = 9
End Enum
Public Enum BoFieldTypes
    db_Alpha = 0
    db_Memo = 1
    db_Numeric = 2
    db_Date = 3
    db_Float = 4
End Enum
Public Enum BoFldSubTypes
    st_None = 0
    st_Time = 84
    st_Rate = 82
    st_Sum = 83
    st_Price = 80
    st_Quantity = 81
    st_Percentage = 37
    st_Measurement = 77
    st_Link = 66
End Enum
Public Enum BoUTBTableType
    ''' <summary>
    ''' Only bott_NoObject is defined here, while the DI API's BoUTBTableType also has document,
    ''' document lines, master data, master data lines and auto-increment table types.
    ''' </summary>
    bott_NoObject = 0
End Enum
Public Enum BoYesNoEnum
    tNO = 0
    tYES = 1
End Enum
Public Enum BoUPTOptions
    bou_FullNone = 0
    bou_FullReadNone = 1
End Enum
Public Enum BoWfTransOpt
    wf_Commit = 0
    wf_RollBack = 1
End Enum
Public Enum BoActivities
    cn_Conversation = 0
    cn_Meeting = 1
    cn_Task = 2
    cn_Note = 3
    cn_Campaign = 4
    cn_Other = 5
End Enum
Public Enum BoAddrDocTypes
    bodt_None = -1
End Enum
Public Enum BoStatus
    bost_Open = 0
    bost_Close = 1
End Enum
Public Enum BoDocSpecialLineType
    dslt_Text = 0
End Enum
Public Enum BoFormattedSearchActionEnum
    bofsa_None = 0
    bofsa_Query = 1
End Enum
Public Enum BoMoneyPrecisionTypes
    mpt_Sum = 0
    mpt_Price = 1
    mpt_Rate = 2
    mpt_Quantity = 3
    mpt_Percent = 4
    mpt_Measure = 5
End Enum
Public Enum BoXmlExportTypes
    xet_ExportImportMode = 3
End Enum
Public Enum ServiceTypes
    FormPreferencesService = 1
End Enum
Public Enum FormPreferencesServiceDataInterfaces
    fpsdiColumnsPreferencesParams = 0
End Enum
