// Stand-in of the host's DI API enumerations (SAPbobsCOM), for the add-on: the members it uses, with the numbers
// it relies on. Several members are other spellings of one value (written so in the add-on's code).
namespace SAPbobsCOM
{
    public enum BoObjectTypes
    {
        oBusinessPartners = 2, oItems = 4, oInvoices = 13, oCreditNotes = 14, oDeliveryNotes = 15, oReturns = 16, oOrders = 17,
        oPurchaseInvoices = 18, oPurchaseDeliveryNotes = 20, oQuotations = 23, oContacts = 33, oDrafts = 112, oUserFields = 152,
        oUserTables = 153, oUserKeys = 154, oContractTemplates = 170, oCustomerEquipmentCards = 176, oEquipmentCards = 176, oServiceContracts = 190,
        oServiceCalls = 191, oAttachments2 = 221, BoRecordset = 300, BoBridge = 305,
    }

    public enum BoFieldTypes { db_Alpha = 0, db_Memo = 1, db_Numeric = 2, db_Date = 3, db_Float = 4 }

    public enum BoFldSubTypes { st_None = 0, st_Phone = 35, st_Percentage = 37, st_Address = 63, st_Link = 66, st_Image = 73, st_Measurement = 77, st_Price = 80, st_Quantity = 81, st_Rate = 82, st_Sum = 83, st_Time = 84 }

    public enum BoYesNoEnum { tNO = 0, tYES = 1 }

    public enum BoUTBTableType { bott_NoObject = 0, bott_MasterData = 1, bott_MasterDataLines = 2, bott_Document = 3, bott_DocumentLines = 4, bott_NoObjectAutoIncrement = 5 }

    public enum BoWfTransOpt { wf_Commit = 0, wf_RollBack = 1 }

    public enum BoXmlExportTypes { xet_AllNodes = 0, xet_ValidNodesOnly = 1, xet_NodesAsProperties = 2, xet_ExportImportMode = 3 }

    /// <summary>OCTR.CntrcType: C customer, G item group, S serial number.</summary>
    public enum BoContractTypes { ct_Customer = 0, ct_ItemGroup = 1, ct_SerialNumber = 2, cot_FixedAmount = 0, bsctc_Rental = 2 }

    /// <summary>OCTR.SrvcType: R regular, W warranty.</summary>
    public enum BoServiceTypes { st_Regular = 0, st_Warranty = 1, st_Repair = 0, bst_Regular = 0, srt_Regular = 0, sc_Contract = 0, cn_Service = 0, srvcRegular = 0 }

    /// <summary>OCTR.Status: A approved, F frozen, T terminated (3: the only one with a termination date), D draft.</summary>
    public enum BoSvcContractStatus
    {
        scs_Approved = 1, scs_Frozen = 2, scs_Terminated = 3, scs_Draft = 4,
        scs_Open = 1, bcs_Active = 1, bsc_Active = 4, bsc_OK = 4, csOpen = 1, scs_OnHold = 2, bsc_Locked = 2, bsc_Canceled = 3,
    }

    /// <summary>OINS.Status: A active, R returned, T terminated, L loaned, I in repair lab.</summary>
    public enum BoSerialNumberStatus { sns_Active = 0, sns_Returned = 1, sns_Terminated = 2, sns_Loaned = 3, sns_InLab = 4 }
}

// SAPbobsCOM.BoMessageTime.bmt_Short/bmt_Medium are written qualified in the add-on, while files that import both
// SAPbobsCOM and SAPbouiCOM use the bare name BoMessageTime for the UI API's enum. So here BoMessageTime is no type but a
// member of a Visual Basic module: the qualified names reach its values, and the bare name stays the UI API's enum
// (Visual Basic looks for types in the imported namespaces before module members).
namespace SAPbobsCOM
{
    [Microsoft.VisualBasic.CompilerServices.StandardModule]
    public static class DiMessageTime
    {
        public static readonly MessageTimes BoMessageTime = new MessageTimes();
    }

    public sealed class MessageTimes
    {
        public int bmt_Short { get { return 0; } }
        public int bmt_Medium { get { return 1; } }
        public int bmt_Long { get { return 2; } }
    }
}
