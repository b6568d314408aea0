// Stand-in of the host's DI API Company (SAPbobsCOM.Company), for the add-on: the host session's company on the
// company database (CompanyDb): business objects, transactions, the last error and the last added key.
using System;
using System.Data.Common;
using System.IO;

namespace SAPbobsCOM
{
    /// <summary>
    /// Unlike the DI API's Company, which must Connect before its business objects can reach the
    /// database, this stub has no Connect: every object it builds works on CompanyDb's shared
    /// connection from the start.
    /// </summary>
    public class Company
    {
        private int lastErrorCode;
        private string lastErrorDescription = "";
        private string newObjectKey = "";
        private bool inTransaction;

        internal DbConnection Cn { get { return CompanyDb.Connection; } }

        public string UserName { get { return CompanyDb.UserName; } }
        public string CompanyDB { get { return CompanyDb.CompanyName; } }
        /// <summary>The database server: here the folder of the company databases.</summary>
        public string Server { get { return CompanyDb.DataDir; } }
        /// <summary>
        /// Stored here but not read by GetAsXML or SaveToFile, which always write one layout; in
        /// the DI API this setting selects the XML format that objects export.
        /// </summary>
        public BoXmlExportTypes XmlExportType { get; set; }
        public bool XMLAsString { get; set; }

        /// <summary>The attachments folder (OADM.AttachPath, else Attachments beside the databases).</summary>
        public string AttachMentPath
        {
            get
            {
                var dt = CompanyDb.Query(Cn, "SELECT AttachPath FROM OADM");
                var p = dt.Rows.Count > 0 ? Convert.ToString(dt.Rows[0][0]) : "";
                if (string.IsNullOrEmpty(p)) p = Path.Combine(CompanyDb.DataDir, "Attachments") + Path.DirectorySeparatorChar;
                return p;
            }
        }

        /// <summary>
        /// Only the types listed below are built; any other throws a COMException, whereas the DI
        /// API's GetBusinessObject serves many more object types, such as journal entries.
        /// </summary>
        public object GetBusinessObject(BoObjectTypes type)
        {
            switch (type)
            {
                case BoObjectTypes.BoRecordset: return new Recordset(this);
                case BoObjectTypes.BoBridge: return new SBObob(this);
                case BoObjectTypes.oUserFields: return new UserFieldsMD(this);
                case BoObjectTypes.oUserTables: return new UserTablesMD(this);
                case BoObjectTypes.oUserKeys: return new UserKeysMD(this);
                case BoObjectTypes.oServiceContracts: return new ServiceContracts(this);
                case BoObjectTypes.oCustomerEquipmentCards: return new CustomerEquipmentCards(this);
                case BoObjectTypes.oContractTemplates: return new ContractTemplates(this);
                case BoObjectTypes.oBusinessPartners: return new BusinessPartners(this);
                case BoObjectTypes.oContacts: return new Contacts(this);
                case BoObjectTypes.oItems: return new Items(this);
                case BoObjectTypes.oServiceCalls: return new ServiceCalls(this);
                case BoObjectTypes.oAttachments2: return new Attachments2(this);
                case BoObjectTypes.oQuotations:
                case BoObjectTypes.oOrders:
                case BoObjectTypes.oDeliveryNotes:
                case BoObjectTypes.oInvoices:
                case BoObjectTypes.oCreditNotes:
                case BoObjectTypes.oReturns:
                case BoObjectTypes.oDrafts:
                case BoObjectTypes.oPurchaseInvoices:
                case BoObjectTypes.oPurchaseDeliveryNotes:
                    return new Documents(this, type);
                default:
                    throw new System.Runtime.InteropServices.COMException("Business object " + type + " is not supported", -2147467263);
            }
        }

        private UserTables userTables;
        public UserTables UserTables { get { return userTables ?? (userTables = new UserTables(this)); } }

        public void StartTransaction()
        {
            if (inTransaction) throw new System.Runtime.InteropServices.COMException("A transaction is already open", -8006);
            CompanyDb.Raw(Cn, "BEGIN");
            inTransaction = true;
        }

        public void EndTransaction(BoWfTransOpt option)
        {
            if (!inTransaction) throw new System.Runtime.InteropServices.COMException("No transaction is open", -5002);
            inTransaction = false;
            CompanyDb.Raw(Cn, option == BoWfTransOpt.wf_Commit ? "COMMIT" : "ROLLBACK");
        }

        public bool InTransaction { get { return inTransaction; } }

        public void GetLastError(out int errCode, out string errMsg)
        {
            errCode = lastErrorCode;
            errMsg = lastErrorDescription;
        }

        public int GetLastErrorCode() { return lastErrorCode; }
        public string GetLastErrorDescription() { return lastErrorDescription; }
        public string GetNewObjectKey() { return newObjectKey; }

        /// <summary>Records the outcome of a DI call: 0 clears the last error.</summary>
        internal int Result(int code, string description)
        {
            lastErrorCode = code;
            lastErrorDescription = code == 0 ? "" : description;
            return code;
        }

        internal void NewKey(object key) { newObjectKey = Convert.ToString(key); }
    }
}
