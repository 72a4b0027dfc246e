' Stand-in of the host client's UI API (SAPbouiCOM): the enumerations the add-on uses. Only the names
' matter to callers; the numbers are the stand-in's own, except the item types (the client's codes).
Public Enum BoEventTypes
    et_ITEM_PRESSED = 1
    et_KEY_DOWN
    et_GOT_FOCUS
    et_LOST_FOCUS
    et_COMBO_SELECT
    et_CLICK
    et_DOUBLE_CLICK
    et_MATRIX_LINK_PRESSED
    et_VALIDATE
    et_MATRIX_LOAD
    et_DATASOURCE_LOAD
    et_FORM_LOAD
    et_FORM_UNLOAD
    et_FORM_ACTIVATE
    et_FORM_DEACTIVATE
    et_FORM_CLOSE
    et_FORM_RESIZE
    et_MENU_CLICK
    et_FORM_DATA_ADD
    et_FORM_DATA_UPDATE
    et_FORM_DATA_DELETE
    et_FORM_DATA_LOAD
    et_CHOOSE_FROM_LIST
    et_GRID_SORT
End Enum
Public Enum BoAppEventTypes
    aet_ShutDown = 1
    aet_CompanyChanged
    aet_LanguageChanged
    aet_ServerTerminition
End Enum
Public Enum BoButtonTypes
    bt_Caption
    bt_Image
End Enum
Public Enum BoConditionOperation
    ''' <summary>
    ''' co_EQUAL is the only member here; the library's enumeration also offers other comparisons,
    ''' such as greater than and contains.
    ''' </summary>
    co_EQUAL
End Enum
Public Enum BoCreatableObjectType
    cot_MenuCreationParams
    cot_FormCreationParams
End Enum
Public Enum BoFormItemTypes
    it_BUTTON = 4
    it_STATIC = 8
    it_EDIT = 16
    it_FOLDER = 99
    it_COMBO_BOX = 113
    it_PICTURE = 117
    it_CHECK_BOX = 121
    it_MATRIX = 127
    it_GRID = 128
End Enum
''' <summary>
''' Only four modes exist here; the library's enumeration has more, view mode among them.
''' </summary>
Public Enum BoFormMode
    fm_FIND_MODE
    fm_OK_MODE
    fm_UPDATE_MODE
    fm_ADD_MODE
End Enum
Public Enum BoGridSortType
    gst_Ascending
    gst_Descending
End Enum
Public Enum BoLanguages
    ln_English
    ln_Hebrew
End Enum
Public Enum BoMenuType
    mt_STRING
    mt_POPUP
    mt_SEPERATOR
End Enum
Public Enum BoMessageTime
    bmt_Short
    bmt_Medium
    bmt_Long
End Enum
Public Enum BoSearchKey
    psk_Index
    psk_ByValue
    psk_ByDescription
End Enum
Public Enum BoStatusBarMessageType
    smt_None
    smt_Warning
    smt_Error
    smt_Success
End Enum
Public Enum BoFieldsType
    ft_NotDefined
    ft_AlphaNumeric
    ft_Integer
    ft_Text
    ft_Date
    ft_Float
    ft_ShortNumber
    ft_Quantity
    ft_Price
    ft_Rate
    ft_Measure
    ft_Sum
    ft_Percent
End Enum
Public Enum BoDataType
    dt_SHORT_TEXT
    dt_LONG_TEXT
    dt_SHORT_NUMBER
    dt_LONG_NUMBER
    dt_DATE
    dt_PRICE
    dt_SUM
    dt_QUANTITY
    dt_RATE
    dt_MEASURE
    dt_PERCENT
End Enum
