' Stand-in for the ERP client's UI API: the enumerations the add-on uses.
Public Enum BoAppEventTypes
    aet_ShutDown = 1
    aet_CompanyChanged = 2
    aet_LanguageChanged = 3
    aet_ServerTerminition = 4
    aet_FontChanged = 5
End Enum
Public Enum BoEventTypes
    et_ALL_EVENTS = 0
    et_ITEM_PRESSED = 1
    et_KEY_DOWN = 2
    et_GOT_FOCUS = 3
    et_LOST_FOCUS = 4
    et_COMBO_SELECT = 5
    et_CLICK = 6
    et_DOUBLE_CLICK = 7
    et_MATRIX_LINK_PRESSED = 8
    et_MATRIX_COLLAPSE_PRESSED = 9
    et_VALIDATE = 10
    et_FORM_LOAD = 16
    et_FORM_UNLOAD = 17
    et_FORM_ACTIVATE = 18
    et_FORM_DEACTIVATE = 19
    et_FORM_CLOSE = 20
    et_FORM_RESIZE = 21
    et_FORM_KEY_DOWN = 22
    et_CHOOSE_FROM_LIST = 27
    et_RIGHT_CLICK = 28
    et_MENU_CLICK = 32
    et_FORM_DATA_ADD = 33
    et_FORM_DATA_UPDATE = 34
    et_FORM_DATA_DELETE = 35
    et_FORM_DATA_LOAD = 36
    et_PICKER_CLICKED = 37
End Enum
Public Enum BoFormItemTypes
    it_BUTTON = 4
    it_STATIC = 8
    it_EDIT = 16
    it_FOLDER = 99
    it_RECTANGLE = 100
    it_ACTIVE_X = 102
    it_PANE_COMBO_BOX = 104
    it_COMBO_BOX = 113
    it_LINKED_BUTTON = 116
    it_PICTURE = 117
    it_EXTEDIT = 118
    it_CHECK_BOX = 121
    it_OPTION_BUTTON = 122
    it_MATRIX = 127
    it_GRID = 128
    it_BUTTON_COMBO = 129
End Enum
Public Enum BoFormMode
    fm_FIND_MODE = 0
    fm_OK_MODE = 1
    fm_UPDATE_MODE = 2
    fm_ADD_MODE = 3
    fm_VIEW_MODE = 4
    fm_PRINT_MODE = 5
End Enum
Public Enum BoDataType
    dt_LONG_NUMBER = 0
    dt_SHORT_NUMBER = 1
    dt_QUANTITY = 2
    dt_PRICE = 3
    dt_RATE = 4
    dt_MEASURE = 5
    dt_SUM = 6
    dt_PERCENT = 7
    dt_LONG_TEXT = 8
    dt_SHORT_TEXT = 9
    dt_DATE = 10
End Enum
Public Enum BoFieldsType
    ft_NotDefined = 0
    ft_AlphaNumeric = 1
    ft_Integer = 2
    ft_Text = 3
    ft_Date = 4
    ft_Float = 5
    ft_ShortNumber = 6
    ft_Quantity = 7
    ft_Price = 8
    ft_Rate = 9
    ft_Measure = 10
    ft_Sum = 11
    ft_Percent = 12
End Enum
Public Enum BoFormObjectEnum
    fo_None = -1
    fo_UserDefinedObject = 0
    fo_BusinessPartner = 2
    fo_Items = 4
    fo_Invoice = 13
    fo_DeliveryNotes = 15
    fo_Order = 17
    fo_PurchaseInvoice = 18
    fo_PurchaseDeliveryNote = 20
    fo_PurchaseOrder = 22
    fo_Quotation = 23
    fo_ContactWithCustAndVend = 33
    fo_Drafts = 112
End Enum
Public Enum BoLinkedObject
    lf_None = -1
    lf_BusinessPartner = 2
    lf_Items = 4
    lf_User = 12
    lf_Invoice = 13
    lf_DeliveryNotes = 15
    lf_Order = 17
    lf_PurchaseInvoice = 18
    lf_PurchaseOrder = 22
    lf_Quotation = 23
    lf_ContactWithCustAndVend = 33
    lf_Employee = 171
End Enum
Public Enum BoMessageTime
    bmt_Short = 0
    bmt_Medium = 1
    bmt_Long = 2
End Enum
Public Enum BoStatusBarMessageType
    smt_None = 0
    smt_Warning = 1
    smt_Error = 2
    smt_Success = 3
End Enum
Public Enum BoMenuType
    mt_STRING = 1
    mt_POPUP = 2
    mt_SEPERATOR = 3
End Enum
Public Enum BoCreatableObjectType
    cot_FormCreationParams = 0
    cot_Conditions = 1
    cot_MenuCreationParams = 2
End Enum
Public Enum BoConditionOperation
    co_NONE = 0
    co_EQUAL = 1
    co_GRATER_THAN = 2
    co_LESS_THAN = 3
    co_GRATER_EQUAL = 4
    co_LESS_EQUAL = 5
    co_NOT_EQUAL = 6
    co_CONTAIN = 7
    co_NOT_CONTAIN = 8
    co_START = 9
    co_END = 10
    co_BETWEEN = 11
    co_NOT_BETWEEN = 12
    co_IS_NULL = 13
    co_NOT_NULL = 14
End Enum
Public Enum BoConditionRelationship
    cr_NONE = 0
    cr_AND = 1
    cr_OR = 2
End Enum
Public Enum BoCellClickType
    ct_Regular = 1
    ct_Collapsed = 2
    ct_Linked = 3
End Enum
Public Enum BoComboDisplayType
    cdt_Value = 0
    cdt_Description = 1
    cdt_both = 2
End Enum
Public Enum BoExpandType
    et_ValueOnly = 0
    et_DescriptionOnly = 1
    et_ValueDescription = 2
End Enum
Public Enum BoGridColumnType
    gct_EditText = 16
    gct_ComboBox = 113
    gct_CheckBox = 121
End Enum
Public Enum BoMatrixSelect
    ms_None = 0
    ms_Single = 1
    ms_Extended = 2
    ms_Auto = 3
End Enum
Public Enum BoOrderType
    ot_RowOrder = 0
    ot_SelectionOrder = 1
End Enum
Public Enum BoSearchKey
    psk_Index = 0
    psk_ByValue = 1
    psk_ByDescription = 2
End Enum
Public Enum BoSeriesMode
    sf_Add = 0
    sf_View = 1
End Enum
Public Enum BoTextStyle
    ts_PLAIN_FONT = 0
    ts_BOLD = 1
    ts_ITALIC = 2
    ts_UNDERLINE = 4
End Enum
Public Enum BoColumnSumType
    bst_None = 0
    bst_Auto = 1
    bst_Manual = 2
End Enum
Public Enum BoFormTypes
    ft_Fixed = 0
    ft_Sizable = 1
    ft_Floating = 2
End Enum
Public Enum BoAutoFormMode
    afm_All = -1
    afm_Ok = 1
    afm_Add = 2
    afm_Find = 4
    afm_View = 8
End Enum
Public Enum BoAutoManagedAttr
    ama_Visible = 1
    ama_Editable = 2
    ama_Left = 3
    ama_Top = 4
End Enum
Public Enum BoModeVisualBehavior
    mvb_False = 0
    mvb_True = 1
    mvb_Default = 2
End Enum
