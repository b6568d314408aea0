// Stand-in of the host's DI API business objects (SAPbobsCOM), for the add-on: service contracts (OCTR/CTR1), customer
// equipment cards (OINS), marketing documents (OQUT/QUT1, ORDR/RDR1, ODLN/DLN1, OINV/INV1, ODRF/DRF1...), business
// partners (OCRD/OCRB), contacts (OCLG), items (OITM), service calls (OSCL), contract templates (OCTT), attachments
// (OATC/ATC1) and SBObob; each reads and writes its rows of the company database.
using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;

namespace SAPbobsCOM
{
    /// <summary>
    /// Business objects here keep a header row, and some a list of line rows, which they read and
    /// write through the shared DiObject and DiLines bases, with each property mapped to a table
    /// column. Codes turns enum values into the one-letter codes kept in those columns, and turns
    /// codes back into enum values, giving a default for any code it does not know. Check overrides
    /// return an error message or null. BeforeSave overrides fill in defaults such as the status,
    /// the dates and the document number, and look up names in OCRD or OITM. SBObob runs its SQL
    /// directly on the company connection.
    /// </summary>
    internal static class Codes
    {
        internal static string Of(BoSvcContractStatus s) { return s == BoSvcContractStatus.scs_Frozen ? "F" : s == BoSvcContractStatus.scs_Terminated ? "T" : s == BoSvcContractStatus.scs_Draft ? "D" : "A"; }
        internal static BoSvcContractStatus Status(string c) { return c == "F" ? BoSvcContractStatus.scs_Frozen : c == "T" ? BoSvcContractStatus.scs_Terminated : c == "D" ? BoSvcContractStatus.scs_Draft : BoSvcContractStatus.scs_Approved; }
        internal static string Of(BoContractTypes t) { return t == BoContractTypes.ct_ItemGroup ? "G" : t == BoContractTypes.ct_Customer ? "C" : "S"; }
        internal static BoContractTypes ContractType(string c) { return c == "G" ? BoContractTypes.ct_ItemGroup : c == "C" ? BoContractTypes.ct_Customer : BoContractTypes.ct_SerialNumber; }
        internal static string Of(BoServiceTypes t) { return t == BoServiceTypes.st_Warranty ? "W" : "R"; }
        internal static BoServiceTypes ServiceType(string c) { return c == "W" ? BoServiceTypes.st_Warranty : BoServiceTypes.st_Regular; }
        private const string Sns = "ARTLI";
        internal static string Of(BoSerialNumberStatus s) { return Sns.Substring((int)s, 1); }
        internal static BoSerialNumberStatus Serial(string c) { int i = Sns.IndexOf(string.IsNullOrEmpty(c) ? "A" : c, StringComparison.Ordinal); return (BoSerialNumberStatus)Math.Max(0, i); }
        internal static string YN(BoYesNoEnum v) { return v == BoYesNoEnum.tYES ? "Y" : "N"; }
        internal static BoYesNoEnum YN(string v) { return v == "Y" ? BoYesNoEnum.tYES : BoYesNoEnum.tNO; }

        internal static bool Exists(Company co, string table, string col, object value)
        {
            return Row.Load(co, table, "[" + col + "] = @p0", value).Count > 0;
        }
    }

    public class ServiceContracts : DiObject
    {
        private readonly ServiceContract_Lines lines;
        internal ServiceContracts(Company co) : base(co, "OCTR", "ContractID") { lines = new ServiceContract_Lines(this); }
        internal override string ObjectCode { get { return "190"; } }

        public ServiceContract_Lines Lines { get { return lines; } }
        public bool GetByKey(int contractID) { return Load(contractID); }
        public int ContractID { get { return Head.Int("ContractID"); } }
        // another customer brings its own name (filled on save)
        public string CustomerCode { get { return Head.Str("CstmrCode"); } set { if (value != Head.Str("CstmrCode")) Head.Set("CstmrName", ""); Head.Set("CstmrCode", value); } }
        public string CustomerName { get { return Head.Str("CstmrName"); } set { Head.Set("CstmrName", value); } }
        public int ContactCode { get { return Head.Int("CntctCode"); } set { Head.Set("CntctCode", value); } }
        public DateTime StartDate { get { return Head.Date("StartDate"); } set { Head.Set("StartDate", value); } }
        public DateTime EndDate { get { return Head.Date("EndDate"); } set { Head.Set("EndDate", value); } }
        public DateTime TerminationDate { get { return Head.Date("TermDate"); } set { Head.Set("TermDate", value); } }
        public BoSvcContractStatus Status { get { return Codes.Status(Head.Str("Status")); } set { Head.Set("Status", Codes.Of(value)); } }
        public BoContractTypes ContractType { get { return Codes.ContractType(Head.Str("CntrcType")); } set { Head.Set("CntrcType", Codes.Of(value)); } }
        public BoServiceTypes ServiceType { get { return Codes.ServiceType(Head.Str("SrvcType")); } set { Head.Set("SrvcType", Codes.Of(value)); } }
        public string Description { get { return Head.Str("Descriptio"); } set { Head.Set("Descriptio", value); } }
        public string Remarks { get { return Head.Str("Remarks2"); } set { Head.Set("Remarks2", value); } }
        public int Owner { get { return Head.Int("Owner"); } set { Head.Set("Owner", value); } }
        public string ContractTemplate { get { return Head.Str("CntrcTmplt"); } set { Head.Set("CntrcTmplt", value); } }
        public int AttachmentEntry { get { return Head.Int("AtcEntry"); } set { Head.Set("AtcEntry", value); } }

        internal override string Check()
        {
            if (Head.Empty("CstmrCode")) return "Enter a customer code (OCTR.CstmrCode)";
            if (!Codes.Exists(Co, "OCRD", "CardCode", Head["CstmrCode"])) return "Customer " + Head["CstmrCode"] + " does not exist (OCRD)";
            if (Head.Empty("ContractID") && !Head.Empty("CntrcTmplt"))
            {
                // a new contract on a template starts today and lasts the template's duration
                var tt = Row.Load(Co, "OCTT", "TmpltName = @p0", Head["CntrcTmplt"]);
                if (Head.Empty("StartDate")) Head.Set("StartDate", DateTime.Today);
                if (Head.Empty("EndDate") && tt.Count > 0 && !(tt[0]["Duration"] is DBNull)) Head.Set("EndDate", Head.Date("StartDate").AddMonths(Convert.ToInt32(tt[0]["Duration"])).AddDays(-1));
            }
            if (Head.Empty("StartDate") || Head.Empty("EndDate")) return "Enter the start and end dates of the contract";
            if (Head.Date("EndDate") < Head.Date("StartDate")) return "The end date is earlier than the start date";
            return null;
        }

        internal override void BeforeSave(bool adding)
        {
            if (Head.Empty("Status")) Head["Status"] = "A";
            if (Head.Empty("CntrcType")) Head["CntrcType"] = "S";
            if (Head.Empty("SrvcType")) Head["SrvcType"] = "R";
            if (Head.Empty("CstmrName"))
            {
                var bp = Row.Load(Co, "OCRD", "CardCode = @p0", Head["CstmrCode"]);
                if (bp.Count > 0) Head["CstmrName"] = bp[0]["CardName"];
            }
        }

        internal override void LoadLines() { lines.Load(Head["ContractID"]); }
        internal override void SaveLines() { lines.Save(); }
        internal override string XmlName { get { return "ServiceContracts"; } }
        internal override string[,] XmlMap { get { return map; } }
        internal override DiLines XmlLines { get { return lines; } }
        internal override string XmlLinesName { get { return "ServiceContract_Lines"; } }
        internal override string[,] XmlLinesMap { get { return ServiceContract_Lines.Map; } }
        private static readonly string[,] map = {
            { "ContractID", "ContractID" }, { "CustomerCode", "CstmrCode" }, { "CustomerName", "CstmrName" }, { "ContactCode", "CntctCode" },
            { "StartDate", "StartDate" }, { "EndDate", "EndDate" }, { "TerminationDate", "TermDate" }, { "Status", "Status" }, { "ContractType", "CntrcType" },
            { "ServiceType", "SrvcType" }, { "Description", "Descriptio" }, { "Remarks", "Remarks2" }, { "Owner", "Owner" }, { "ContractTemplate", "CntrcTmplt" },
            { "AttachmentEntry", "AtcEntry" } };
    }

    public class ServiceContract_Lines : DiLines
    {
        internal ServiceContract_Lines(ServiceContracts owner) : base(owner, "CTR1", "ContractID", "Line") { }
        internal static readonly string[,] Map = {
            { "ItemCode", "ItemCode" }, { "ItemName", "ItemName" }, { "ItemGroup", "ItemGroup" }, { "InternalSerialNum", "InternalSN" }, { "ManufacturerSerialNum", "ManufSN" },
            { "StartDate", "StartDate" }, { "EndDate", "EndDate" }, { "TerminationDate", "TermDate" }, { "EquipmentCardNum", "InsID" } };
        internal override bool IsEmpty(Row r) { return r.Empty("ItemCode") && r.Empty("InternalSN") && r.Empty("ItemGroup") && r.Empty("InsID"); }
        // The host numbers contract lines from 1: the add-on keeps only the first one with "Line>1".
        internal override int FirstLine { get { return 1; } }

        public object ItemCode { get { return R.Str("ItemCode"); } set { R.Set("ItemCode", value); } }
        public object ItemName { get { return R.Str("ItemName"); } set { R.Set("ItemName", value); } }
        public object ItemGroup { get { return R.Int("ItemGroup"); } set { R.Set("ItemGroup", value); } }
        public object InternalSerialNum { get { return R.Str("InternalSN"); } set { R.Set("InternalSN", value); } }
        public object ManufacturerSerialNum { get { return R.Str("ManufSN"); } set { R.Set("ManufSN", value); } }
        public DateTime StartDate { get { return R.Date("StartDate"); } set { R.Set("StartDate", value); } }
        public DateTime EndDate { get { return R.Date("EndDate"); } set { R.Set("EndDate", value); } }
        public DateTime TerminationDate { get { return R.Date("TermDate"); } set { R.Set("TermDate", value); } }

        internal new void Save()
        {
            // a line given by item and serial number is linked to its equipment card, as the host does
            foreach (var r in Rows)
                if (r.Empty("InsID") && !r.Empty("ItemCode") && !r.Empty("InternalSN"))
                {
                    var cards = Row.Load(Owner.Co, "OINS", "itemCode = @p0 AND internalSN = @p1", r["ItemCode"], r["InternalSN"]);
                    if (cards.Count > 0) { r["InsID"] = cards[0]["insID"]; if (r.Empty("ManufSN")) r["ManufSN"] = cards[0]["manufSN"]; if (r.Empty("ItemName")) r["ItemName"] = cards[0]["itemName"]; }
                }
            base.Save();
        }
    }

    public class CustomerEquipmentCards : DiObject
    {
        internal CustomerEquipmentCards(Company co) : base(co, "OINS", "insID") { }
        internal override string ObjectCode { get { return "176"; } }

        public bool GetByKey(int equipmentCardNum) { return Load(equipmentCardNum); }
        // another customer brings its own name (filled on save)
        public string CustomerCode { get { return Head.Str("customer"); } set { if (value != Head.Str("customer")) Head.Set("custmrName", ""); Head.Set("customer", value); } }
        public string CustomerName { get { return Head.Str("custmrName"); } set { Head.Set("custmrName", value); } }
        public string ItemCode { get { return Head.Str("itemCode"); } set { Head.Set("itemCode", value); } }
        public string ItemDescription { get { return Head.Str("itemName"); } set { Head.Set("itemName", value); } }
        public string InternalSerialNum { get { return Head.Str("internalSN"); } set { Head.Set("internalSN", value); } }
        public string ManufacturerSerialNum { get { return Head.Str("manufSN"); } set { Head.Set("manufSN", value); } }
        public string InstallLocation { get { return Head.Str("instLction"); } set { Head.Set("instLction", value); } }
        public string Street { get { return Head.Str("street"); } set { Head.Set("street", value); } }
        public string Block { get { return Head.Str("block"); } set { Head.Set("block", value); } }
        public string County { get { return Head.Str("county"); } set { Head.Set("county", value); } }
        public string City { get { return Head.Str("city"); } set { Head.Set("city", value); } }
        public string ZipCode { get { return Head.Str("zip"); } set { Head.Set("zip", value); } }
        public string CountryCode { get { return Head.Str("country"); } set { Head.Set("country", value); } }
        public string StateCode { get { return Head.Str("state"); } set { Head.Set("state", value); } }
        public int AttachmentEntry { get { return Head.Int("AtcEntry"); } set { Head.Set("AtcEntry", value); } }
        public int ReplaceSN { get { return Head.Int("replcIns"); } set { Head.Set("replcIns", value); } }
        public int ReplacedBySN { get { return Head.Int("repByIns"); } set { Head.Set("repByIns", value); } }
        public BoSerialNumberStatus StatusOfSerialNumber { get { return Codes.Serial(Head.Str("status")); } set { Head.Set("status", Codes.Of(value)); } }

        internal override string Check()
        {
            if (Head.Empty("customer")) return "Enter a customer code (OINS.customer)";
            if (Head.Empty("itemCode")) return "Enter an item code (OINS.itemCode)";
            if (Head.Empty("internalSN") && Head.Empty("manufSN")) return "Enter a serial number (OINS.internalSN)";
            return null;
        }

        internal override void BeforeSave(bool adding)
        {
            if (Head.Empty("status")) Head["status"] = "A";
            var item = Row.Load(Co, "OITM", "ItemCode = @p0", Head["itemCode"]);
            if (item.Count > 0) { if (Head.Empty("itemName")) Head["itemName"] = item[0]["ItemName"]; if (Head.Empty("ItemGroup")) Head["ItemGroup"] = item[0]["ItmsGrpCod"]; }
            var bp = Row.Load(Co, "OCRD", "CardCode = @p0", Head["customer"]);
            if (bp.Count > 0 && Head.Empty("custmrName")) Head["custmrName"] = bp[0]["CardName"];
        }
    }

    public interface IDataBrowser
    {
        void ReadXml(string fileName, int index);
    }

    internal class DataBrowser : IDataBrowser
    {
        private readonly DiObject owner;
        internal DataBrowser(DiObject owner) { this.owner = owner; }
        /// <summary>
        /// This stub ignores the index argument and reads the whole file into the owner, whereas
        /// the DI API's ReadXml loads the object at that index of the file.
        /// </summary>
        public void ReadXml(string fileName, int index) { owner.ReadXml(fileName); }
    }

    /// <summary>The properties of a document (the host's XML names them; read-only ones can't be imported).</summary>
    public interface IDocuments
    {
        int DocEntry { get; }
        int DocNum { get; set; }
        int Series { get; set; }
        DateTime DocDate { get; set; }
        DateTime DocDueDate { get; set; }
        DateTime TaxDate { get; set; }
        string CardCode { get; set; }
        string CardName { get; set; }
        int ContactPersonCode { get; set; }
        string NumAtCard { get; set; }
        string Address { get; set; }
        string Address2 { get; set; }
        string ShipToCode { get; set; }
        string PayToCode { get; set; }
        int SalesPersonCode { get; set; }
        string JournalMemo { get; set; }
        string Comments { get; set; }
        string PaymentMethod { get; set; }
        int PaymentGroupCode { get; set; }
        int TransportationCode { get; set; }
        string Project { get; set; }
        string Indicator { get; set; }
        string FederalTaxID { get; set; }
        string BPChannelCode { get; set; }
        int BPChannelContact { get; set; }
        double DocTotal { get; }
        double VatSum { get; }
        string DocumentStatus { get; }
        string Cancelled { get; }
        string DocCurrency { get; set; }
        BoObjectTypes DocObjectCode { get; set; }
        Document_Lines Lines { get; }
        UserFields UserFields { get; }
        IDataBrowser Browser { get; }
    }

    public interface IDocument_Lines
    {
        int LineNum { get; }
        string ItemCode { get; set; }
        string ItemDescription { get; set; }
        double Quantity { get; set; }
        double UnitPrice { get; set; }
        double Price { get; set; }
        double DiscountPercent { get; set; }
        double LineTotal { get; set; }
        string VatGroup { get; set; }
        int SalesPersonCode { get; set; }
        string WarehouseCode { get; set; }
        string LineStatus { get; }
        UserFields UserFields { get; }
    }

    public class Documents : DiObject, IDocuments
    {
        private static readonly Dictionary<BoObjectTypes, string> tables = new Dictionary<BoObjectTypes, string> {
            { BoObjectTypes.oQuotations, "QUT" }, { BoObjectTypes.oOrders, "RDR" }, { BoObjectTypes.oDeliveryNotes, "DLN" }, { BoObjectTypes.oInvoices, "INV" },
            { BoObjectTypes.oCreditNotes, "RIN" }, { BoObjectTypes.oReturns, "RDN" }, { BoObjectTypes.oDrafts, "DRF" }, { BoObjectTypes.oPurchaseInvoices, "PCH" }, { BoObjectTypes.oPurchaseDeliveryNotes, "PDN" } };
        private readonly Document_Lines lines;
        private readonly BoObjectTypes type;

        internal Documents(Company co, BoObjectTypes type) : base(co, "O" + tables[type], "DocEntry")
        {
            this.type = type;
            lines = new Document_Lines(this, tables[type] + "1");
        }

        public Document_Lines Lines { get { return lines; } }
        public IDataBrowser Browser { get { return new DataBrowser(this); } }
        public bool GetByKey(int docEntry) { return Load(docEntry); }
        public int DocEntry { get { return Head.Int("DocEntry"); } }
        public int DocNum { get { return Head.Int("DocNum"); } set { Head.Set("DocNum", value); } }
        public int Series { get { return Head.Int("Series"); } set { Head.Set("Series", value); } }
        public DateTime DocDate { get { return Head.Date("DocDate"); } set { Head.Set("DocDate", value); } }
        public DateTime DocDueDate { get { return Head.Date("DocDueDate"); } set { Head.Set("DocDueDate", value); } }
        public DateTime TaxDate { get { return Head.Date("TaxDate"); } set { Head.Set("TaxDate", value); } }
        public string CardCode { get { return Head.Str("CardCode"); } set { Head.Set("CardCode", value); } }
        public string CardName { get { return Head.Str("CardName"); } set { Head.Set("CardName", value); } }
        public string NumAtCard { get { return Head.Str("NumAtCard"); } set { Head.Set("NumAtCard", value); } }
        public string Address { get { return Head.Str("Address"); } set { Head.Set("Address", value); } }
        public string Address2 { get { return Head.Str("Address2"); } set { Head.Set("Address2", value); } }
        public string ShipToCode { get { return Head.Str("ShipToCode"); } set { Head.Set("ShipToCode", value); } }
        public string PayToCode { get { return Head.Str("PayToCode"); } set { Head.Set("PayToCode", value); } }
        public int SalesPersonCode { get { return Head.Int("SlpCode"); } set { Head.Set("SlpCode", value); } }
        public string JournalMemo { get { return Head.Str("JrnlMemo"); } set { Head.Set("JrnlMemo", value); } }
        public string Comments { get { return Head.Str("Comments"); } set { Head.Set("Comments", value); } }
        public string PaymentMethod { get { return Head.Str("PeyMethod"); } set { Head.Set("PeyMethod", value); } }
        public int PaymentGroupCode { get { return Head.Int("GroupNum"); } set { Head.Set("GroupNum", value); } }
        public int TransportationCode { get { return Head.Int("TrnspCode"); } set { Head.Set("TrnspCode", value); } }
        public string Project { get { return Head.Str("Project"); } set { Head.Set("Project", value); } }
        public string Indicator { get { return Head.Str("Indicator"); } set { Head.Set("Indicator", value); } }
        public string FederalTaxID { get { return Head.Str("LicTradNum"); } set { Head.Set("LicTradNum", value); } }
        public string BPChannelCode { get { return Head.Str("BPChCode"); } set { Head.Set("BPChCode", value); } }
        public int BPChannelContact { get { return Head.Int("BPChCntc"); } set { Head.Set("BPChCntc", value); } }
        public double DocTotal { get { return Head.Dbl("DocTotal"); } }
        public double VatSum { get { return Head.Dbl("VatSum"); } }
        public string DocumentStatus { get { return Head.Str("DocStatus"); } }
        public string Cancelled { get { return Head.Str("CANCELED"); } }
        public string DocCurrency { get { return Head.Str("DocCur"); } set { Head.Set("DocCur", value); } }
        public int ContactPersonCode { get { return Head.Int("CntctCode"); } set { Head.Set("CntctCode", value); } }
        public BoObjectTypes DocObjectCode { get { return (BoObjectTypes)Head.Int("ObjType"); } set { Head.Set("ObjType", (int)value); } }

        /// <summary>Closes an open document (DocStatus C).</summary>
        public int Close()
        {
            if (!Loaded) return Co.Result(-5002, "No matching records found (ODBC -2028)");
            if (Head.Str("DocStatus") == "C") return Co.Result(-5002, "Document is already closed");
            Head["DocStatus"] = "C";
            return Update();
        }

        internal override string ObjectCode { get { return ((int)type).ToString(); } }

        internal override string Check()
        {
            if (Head.Empty("CardCode")) return "Enter a business partner code (" + Table + ".CardCode)";
            if (!Codes.Exists(Co, "OCRD", "CardCode", Head["CardCode"])) return "Business partner " + Head["CardCode"] + " does not exist (OCRD)";
            foreach (var r in lines.Rows) if (!lines.IsEmpty(r)) return null;
            return "Enter at least one line with an item (" + lines.Table + ".ItemCode)";
        }

        internal override void BeforeSave(bool adding)
        {
            if (Head.Empty("ObjType")) Head["ObjType"] = (long)(int)type;
            if (adding)
            {
                if (Head.Empty("DocDate")) Head.Set("DocDate", DateTime.Today);
                if (Head.Empty("DocDueDate")) Head["DocDueDate"] = Head["DocDate"];
                if (Head.Empty("TaxDate")) Head["TaxDate"] = Head["DocDate"];
                Head["DocStatus"] = "O";
                Head["CANCELED"] = "N";
                if (Head.Empty("DocNum")) Head["DocNum"] = (long)NextDocNum();
                var bp = Row.Load(Co, "OCRD", "CardCode = @p0", Head["CardCode"]);
                if (bp.Count > 0 && Head.Empty("CardName")) Head["CardName"] = bp[0]["CardName"];
            }
            double total = 0;
            foreach (var r in lines.Rows)
            {
                if (lines.IsEmpty(r)) continue;
                if (r.Empty("Quantity")) r["Quantity"] = 1.0;
                r["Price"] = r.Dbl("PriceBefDi") * (1 - r.Dbl("DiscPrcnt") / 100);
                r["LineTotal"] = Math.Round(r.Dbl("Quantity") * r.Dbl("Price"), 2);
                if (r.Empty("LineStatus")) r["LineStatus"] = "O";
                total += r.Dbl("LineTotal");
            }
            // This stub does not work out VatSum from the lines. The total is the sum of the line
            // totals, each rounded to two decimals, plus whatever VatSum the header already holds.
            // The DI API instead computes each line's tax from its tax group. For example,
            // quantity 3 at unit price 10 with a 10% discount gives a price of 9 and a line total
            // of 27.
            Head["DocTotal"] = total + Head.Dbl("VatSum");
        }

        // the next number of the document's series (NNM1), else of the table
        private int NextDocNum()
        {
            var objType = (Head.Empty("ObjType") ? (int)type : Head.Int("ObjType")).ToString();
            var series = Head.Empty("Series")
                ? Row.Load(Co, "NNM1", "ObjectCode = @p0 ORDER BY Series", objType)
                : Row.Load(Co, "NNM1", "Series = @p0", Head["Series"]);
            if (series.Count == 0) return (int)NextNumber(Table, "DocNum");
            var s = series[0];
            int next = Math.Max(s.Int("NextNumber"), (int)NextNumber(Table, "DocNum"));
            if (Head.Empty("Series")) Head["Series"] = s["Series"];
            s["NextNumber"] = (long)(next + 1);
            s.Update(Co, "Series");
            return next;
        }

        internal override void LoadLines() { lines.Load(Head["DocEntry"]); }
        internal override void SaveLines() { lines.Save(); }
        internal override string XmlName { get { return "Documents"; } }
        internal override string[,] XmlMap { get { return map; } }
        internal override DiLines XmlLines { get { return lines; } }
        internal override string XmlLinesName { get { return "Document_Lines"; } }
        internal override string[,] XmlLinesMap { get { return Document_Lines.Map; } }
        private static readonly string[,] map = {
            { "DocEntry", "DocEntry" }, { "DocNum", "DocNum" }, { "Series", "Series" }, { "DocDate", "DocDate" }, { "DocDueDate", "DocDueDate" }, { "TaxDate", "TaxDate" },
            { "CardCode", "CardCode" }, { "CardName", "CardName" }, { "ContactPersonCode", "CntctCode" }, { "NumAtCard", "NumAtCard" }, { "Address", "Address" },
            { "Address2", "Address2" }, { "ShipToCode", "ShipToCode" }, { "PayToCode", "PayToCode" }, { "SalesPersonCode", "SlpCode" }, { "JournalMemo", "JrnlMemo" },
            { "Comments", "Comments" }, { "PaymentMethod", "PeyMethod" }, { "PaymentGroupCode", "GroupNum" }, { "TransportationCode", "TrnspCode" },
            { "Project", "Project" }, { "Indicator", "Indicator" }, { "FederalTaxID", "LicTradNum" }, { "BPChannelCode", "BPChCode" }, { "BPChannelContact", "BPChCntc" },
            { "DocTotal", "DocTotal" }, { "VatSum", "VatSum" }, { "DocumentStatus", "DocStatus" }, { "Cancelled", "CANCELED" }, { "DocCurrency", "DocCur" } };

        // written always, as the host writes them
        internal override IEnumerable<KeyValuePair<string, string>> XmlAlways()
        {
            return new[] {
                new KeyValuePair<string, string>("DocumentSubType", "bod_None"),
                new KeyValuePair<string, string>("DocObjectCode", ((BoObjectTypes)(Head.Empty("ObjType") ? (int)type : Head.Int("ObjType"))).ToString()),
                new KeyValuePair<string, string>("WareHouseUpdateType", "dwh_No"),
                new KeyValuePair<string, string>("NumberOfInstallments", "1"),
                new KeyValuePair<string, string>("DocDueDate", Head.Empty("DocDueDate") ? "" : Head.Date("DocDueDate").ToString("yyyyMMdd", TSql.Inv)) };
        }
    }

    public class Document_Lines : DiLines, IDocument_Lines
    {
        internal Document_Lines(Documents owner, string table) : base(owner, table, "DocEntry", "LineNum") { }
        internal static readonly string[,] Map = {
            { "LineNum", "LineNum" }, { "ItemCode", "ItemCode" }, { "ItemDescription", "Dscription" }, { "Quantity", "Quantity" }, { "UnitPrice", "PriceBefDi" },
            { "Price", "Price" }, { "DiscountPercent", "DiscPrcnt" }, { "LineTotal", "LineTotal" }, { "VatGroup", "VatGroup" }, { "SalesPersonCode", "SlpCode" },
            { "WarehouseCode", "WhsCode" }, { "LineStatus", "LineStatus" } };
        internal override bool IsEmpty(Row r) { return r.Empty("ItemCode"); }

        public int LineNum { get { return R.Int("LineNum"); } }
        public string WarehouseCode { get { return R.Str("WhsCode"); } set { R.Set("WhsCode", value); } }
        public string LineStatus { get { return R.Str("LineStatus"); } }
        public string ItemCode { get { return R.Str("ItemCode"); } set { R.Set("ItemCode", value); if (R.Empty("Dscription")) { var it = Row.Load(Owner.Co, "OITM", "ItemCode = @p0", R["ItemCode"]); if (it.Count > 0) R["Dscription"] = it[0]["ItemName"]; } } }
        public string ItemDescription { get { return R.Str("Dscription"); } set { R.Set("Dscription", value); } }
        public double Quantity { get { return R.Dbl("Quantity"); } set { R.Set("Quantity", value); } }
        public double UnitPrice { get { return R.Dbl("PriceBefDi"); } set { R.Set("PriceBefDi", value); } }
        public double Price { get { return R.Dbl("Price"); } set { R.Set("Price", value); } }
        public double DiscountPercent { get { return R.Dbl("DiscPrcnt"); } set { R.Set("DiscPrcnt", value); } }
        public double LineTotal { get { return R.Dbl("LineTotal"); } set { R.Set("LineTotal", value); } }
        public string VatGroup { get { return R.Str("VatGroup"); } set { R.Set("VatGroup", value); } }
        public int SalesPersonCode { get { return R.Int("SlpCode"); } set { R.Set("SlpCode", value); } }
    }

    public class BusinessPartners : DiObject
    {
        private readonly BPBankAccounts banks;
        internal BusinessPartners(Company co) : base(co, "OCRD", "CardCode") { banks = new BPBankAccounts(this); }

        public bool GetByKey(string cardCode) { return Load(cardCode); }
        public string CardCode { get { return Head.Str("CardCode"); } set { Head.Set("CardCode", value); } }
        public string CardName { get { return Head.Str("CardName"); } set { Head.Set("CardName", value); } }
        public BPBankAccounts BPBankAccounts { get { return banks; } }
        internal override object NextKey() { return null; }
        internal override string Check() { return Head.Empty("CardName") ? "Enter a name (OCRD.CardName)" : null; }
        internal override void LoadLines() { banks.Load(Head["CardCode"]); }
        internal override void SaveLines() { banks.Save(); }
    }

    public class BPBankAccounts : DiLines
    {
        internal BPBankAccounts(BusinessPartners owner) : base(owner, "OCRB", "CardCode", "AbsEntry") { }
        internal override bool IsEmpty(Row r) { return r.Empty("Account") && r.Empty("IBAN") && r.Empty("BankCode"); }
        public int InternalKey { get { return R.Int("AbsEntry"); } }
        public string MandateID { get { return R.Str("MandateId"); } set { R.Set("MandateId", value); } }

        // bank accounts keep their keys: update the existing rows, add the new ones
        internal new void Save()
        {
            foreach (var r in Rows)
            {
                if (IsEmpty(r)) continue;
                r["CardCode"] = Owner.Head["CardCode"];
                if (r.Empty("AbsEntry")) { r["AbsEntry"] = Owner.NextNumber("OCRB", "AbsEntry"); r.Insert(Owner.Co); }
                else r.Update(Owner.Co, "AbsEntry");
            }
        }
    }

    public class ContractTemplates : DiObject
    {
        internal ContractTemplates(Company co) : base(co, "OCTT", "TmpltName") { }
        public bool GetByKey(string name) { return Load(name); }
        internal override object NextKey() { return null; }
    }

    public class Contacts : DiObject
    {
        internal Contacts(Company co) : base(co, "OCLG", "ClgCode") { }
        internal override string ObjectCode { get { return "33"; } }
        public bool GetByKey(int contactCode) { return Load(contactCode); }
    }

    public class Items : DiObject
    {
        internal Items(Company co) : base(co, "OITM", "ItemCode") { }
        public bool GetByKey(string itemCode) { return Load(itemCode); }
        public string ItemCode { get { return Head.Str("ItemCode"); } set { Head.Set("ItemCode", value); } }
        public string ItemName { get { return Head.Str("ItemName"); } set { Head.Set("ItemName", value); } }
        public BoYesNoEnum ManageSerialNumbers { get { return Codes.YN(Head.Str("ManSerNum")); } set { Head.Set("ManSerNum", Codes.YN(value)); } }
        internal override object NextKey() { return null; }
        internal override string Check() { return Head.Empty("ItemName") ? "Enter an item name (OITM.ItemName)" : null; }
    }

    public class ServiceCalls : DiObject
    {
        internal ServiceCalls(Company co) : base(co, "OSCL", "callID") { }
        internal override string ObjectCode { get { return "191"; } }
        public bool GetByKey(int serviceCallID) { return Load(serviceCallID); }
        public string CustomerCode { get { return Head.Str("customer"); } set { Head.Set("customer", value); } }
        public int ContactCode { get { return Head.Int("contctCode"); } set { Head.Set("contctCode", value); } }
        public string ItemCode { get { return Head.Str("itemCode"); } set { Head.Set("itemCode", value); } }
        public string InternalSerialNum { get { return Head.Str("internalSN"); } set { Head.Set("internalSN", value); } }
        public string ManufacturerSerialNum { get { return Head.Str("manufSN"); } set { Head.Set("manufSN", value); } }
        public int ContractID { get { return Head.Int("ContractID"); } set { Head.Set("ContractID", value); } }
        public int Status { get { return Head.Int("status"); } set { Head.Set("status", value); } }
    }

    public class Attachments2 : DiObject
    {
        private readonly Attachments2_Lines lines;
        internal Attachments2(Company co) : base(co, "OATC", "AbsEntry") { lines = new Attachments2_Lines(this); }
        internal override string ObjectCode { get { return "221"; } }
        public Attachments2_Lines Lines { get { return lines; } }
        public bool GetByKey(int absEntry) { return Load(absEntry); }
        internal override void LoadLines() { lines.Load(Head["AbsEntry"]); }
        internal override string Check()
        {
            foreach (var r in lines.Rows)
            {
                if (lines.IsEmpty(r) || !r.Empty("trgtPath")) continue;
                var src = Source(r, r.Str("FileName") + (r.Empty("FileExt") ? "" : "." + r.Str("FileExt")));
                if (!File.Exists(src)) return "File not found: " + src;
            }
            return null;
        }

        // the source file of a line; the host takes a Windows path ("c:\dir\") too
        private static string Source(Row r, string name) { return Path.Combine(r.Str("srcPath").Replace('\\', '/'), name); }

        // copies each new line's file into the attachments folder, then saves the lines
        internal override void SaveLines()
        {
            var dir = Co.AttachMentPath;
            Directory.CreateDirectory(dir);
            foreach (var r in lines.Rows)
            {
                if (lines.IsEmpty(r) || !r.Empty("trgtPath")) continue;
                var name = r.Str("FileName") + (r.Empty("FileExt") ? "" : "." + r.Str("FileExt"));
                var target = Path.Combine(dir, name);
                if (File.Exists(target) && r.Str("Override") != "Y") throw new COMException("The file " + name + " already exists in the attachments folder", -10);
                // a source already in the attachments folder stays where it is
                if (Path.GetFullPath(Source(r, name)) != Path.GetFullPath(target)) File.Copy(Source(r, name), target, true);
                r["trgtPath"] = dir.TrimEnd('/', '\\');
                r.Set("Date", DateTime.Today);
            }
            lines.Save();
        }
    }

    public class Attachments2_Lines : DiLines
    {
        internal Attachments2_Lines(Attachments2 owner) : base(owner, "ATC1", "AbsEntry", "Line") { }
        internal override bool IsEmpty(Row r) { return r.Empty("FileName"); }
        public string FileName { get { return R.Str("FileName"); } set { R.Set("FileName", value); } }
        public string FileExtension { get { return R.Str("FileExt"); } set { R.Set("FileExt", value); } }
        public string SourcePath { get { return R.Str("srcPath"); } set { R.Set("srcPath", value); } }
        public BoYesNoEnum Override { get { return Codes.YN(R.Str("Override")); } set { R.Set("Override", Codes.YN(value)); } }
    }

    /// <summary>The host's bridge object: permissions and valid values.</summary>
    public class SBObob
    {
        private readonly Company co;
        internal SBObob(Company co) { this.co = co; }

        /// <summary>Field 0: the user's permission (BoPermission: 0 full, 1 read only, 2 none); a superuser has them all.</summary>
        public Recordset GetSystemPermission(string userCode, string permissionID)
        {
            using (var cmd = co.Cn.CreateCommand())
            {
                cmd.CommandText = "SELECT CASE COALESCE(P.Permission, CASE U.SUPERUSER WHEN 'Y' THEN 'F' ELSE 'N' END) WHEN 'F' THEN 0 WHEN 'R' THEN 1 ELSE 2 END AS Permission " +
                    "FROM OUSR U LEFT JOIN USR3 P ON P.UserLink = U.USERID AND P.PermId = @perm WHERE U.USER_CODE = @user";
                CompanyDb.Param(cmd, "@perm", permissionID);
                CompanyDb.Param(cmd, "@user", userCode);
                return Recordset.Of(co, CompanyDb.Load(cmd));
            }
        }

        public string ConvertEnumValueToValidValue(string enumName, int enumValue)
        {
            if (string.Equals(enumName, "BoPermission", StringComparison.OrdinalIgnoreCase)) return enumValue == 0 ? "F" : enumValue == 1 ? "R" : "N";
            if (string.Equals(enumName, "BoYesNoEnum", StringComparison.OrdinalIgnoreCase)) return enumValue == 1 ? "Y" : "N";
            throw new COMException("Unknown enumeration " + enumName, -10);
        }

        /// <summary>The valid values (FldValue, Descr) of a user field.</summary>
        public Recordset GetFieldValidValues(string tableName, string fieldName)
        {
            using (var cmd = co.Cn.CreateCommand())
            {
                cmd.CommandText = "SELECT V.FldValue, V.Descr FROM CUFD F JOIN UFD1 V ON V.TableID = F.TableID AND V.FieldID = F.FieldID " +
                    "WHERE F.TableID = @t AND ('U_' || F.AliasID = @f OR F.AliasID = @f) ORDER BY V.IndexID";
                CompanyDb.Param(cmd, "@t", tableName);
                CompanyDb.Param(cmd, "@f", fieldName);
                return Recordset.Of(co, CompanyDb.Load(cmd));
            }
        }
    }
}
