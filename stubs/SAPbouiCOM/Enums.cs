// Stand-in of the SAP Business One UI API (SAPbouiCOM): the enums the add-on uses, with the
// members it names. Values follow the SDK numbering where the add-on relies on numbers
// (event types read from FORMEVENTS.txt, item types of the .srf files, CType(5, BoMessageTime)).
namespace SAPbouiCOM
{
    /// <summary>
    /// Each enum declares only some members of the full SAPbouiCOM enum; a number that the library
    /// names but that is left out here, such as 2 in BoEventTypes, still casts to an unnamed value.
    /// </summary>
    public enum BoAppEventTypes { aet_ShutDown = 1, aet_CompanyChanged = 2, aet_ServerTerminition = 4 }
    public enum BoCellClickType { ct_Regular = 0 }
    public enum BoComboDisplayType { cdt_Value = 0, cdt_Description = 1 }
    public enum BoConditionOperation { co_EQUAL = 1, co_NOT_EQUAL = 6, co_IS_NULL = 13 }
    public enum BoConditionRelationship { cr_NONE = 0, cr_AND = 1, cr_OR = 2 }
    public enum BoCreatableObjectType { cot_Conditions = 15 }
    public enum BoDataType { dt_SHORT_TEXT = 9, dt_DATE = 10 }
    public enum BoEventTypes
    {
        et_ITEM_PRESSED = 1, et_GOT_FOCUS = 3, et_LOST_FOCUS = 4, et_COMBO_SELECT = 5, et_CLICK = 6,
        et_DOUBLE_CLICK = 7, et_MATRIX_LINK_PRESSED = 8, et_VALIDATE = 10, et_FORM_LOAD = 16,
        et_FORM_UNLOAD = 17, et_FORM_ACTIVATE = 18, et_FORM_DEACTIVATE = 19, et_FORM_CLOSE = 20,
        et_FORM_RESIZE = 21, et_CHOOSE_FROM_LIST = 27, et_MENU_CLICK = 32, et_FORM_DATA_ADD = 33,
        et_FORM_DATA_UPDATE = 34, et_FORM_DATA_DELETE = 35, et_FORM_DATA_LOAD = 36
    }
    public enum BoExpandType { et_ValueOnly = 1, et_ValueDescription = 2 }
    public enum BoFormItemTypes
    {
        it_BUTTON = 4, it_STATIC = 8, it_EDIT = 16, it_FOLDER = 99, it_COMBO_BOX = 113, it_LINKED_BUTTON = 116,
        it_CHECK_BOX = 121, it_OPTION_BUTTON = 122, it_MATRIX = 127, it_GRID = 128
    }
    public enum BoFormMode { fm_FIND_MODE = 0, fm_OK_MODE = 1, fm_UPDATE_MODE = 2, fm_ADD_MODE = 3, fm_EDIT_MODE = 6 }
    public enum BoFormObjectEnum { fo_Quotation = 23 }
    public enum BoFormTypes { ft_Fixed = 0 }
    public enum BoGridColumnType { gct_EditText = 16, gct_ComboBox = 113 }
    public enum BoLinkedObject { lf_Quotation = 23 }
    public enum BoMatrixSelect { ms_None = 0, ms_Single = 1, ms_Auto = 2 }
    public enum BoMessageTime { bmt_Short = 0, bmt_Medium = 1, bmt_Long = 2 }
    public enum BoModifiersEnum { mt_None = 0, mt_CTRL = 4096 }
    public enum BoOrderType { ot_SelectionOrder = 0, ot_RowOrder = 1 }
    public enum BoSearchKey { psk_Index = 0, psk_ByValue = 1, psk_ByDescription = 2 }
    public enum BoStatusBarMessageType { smt_None = 0, smt_Warning = 1, smt_Error = 2, smt_Success = 3 }
}
