/*
 * Defines a COM-identified enumeration of four product sources: domestic purchase, company import,
 * imported goods bought domestically, and company production.
 */
using System;
using System.Runtime.InteropServices;
namespace SAPbobsCOM
{
    [Guid("B30769DE-E3AB-44C0-941A-2D295DDCF384")]
    public enum BoProductSources
    {
        /// <summary>
        /// Numbering starts at 1, so a default-initialized value of 0 matches no named member.
        /// </summary>
        bps_PurchasedFromDomVendor = 1,
        bps_ImportedByCompany = 2,
        bps_ImportedGoodsPurchasedFromDomVendor = 3,
        bps_ProducedByCompany = 4,
    }
}
