/*
 * Holds the inputs and display state for a product query: scan and store entry, store-scope flags,
 * vendor price fields and a locations table, on top of the shared query result and parameters.
 * Both constructors set CheckAllStores to true and ShowNoLicensesDialog to false. The two MSRP
 * properties derive, from the MSRP and the sale price, whether the MSRP is shown and which CSS
 * class hides it.
 */
using EvnoTix.Models.Utils;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Data;
using Microsoft.AspNetCore.Http;
using System.Data.SqlClient;

namespace EvnoTix.Models.VRPDB
{
  public class QueryProductViewModel : QueryViewModel
  {
    /// <summary>
    /// Passes an empty dictionary, so Params starts non-null on this path too.
    /// </summary>
    public QueryProductViewModel(): this(new Dictionary<string, string[]>())
    {
    }
    public QueryProductViewModel(Dictionary<string, string[]> appParams) : base(appParams)
    {
      CheckAllStores = true;
      ShowNoLicensesDialog = false;
    }
    public string Scan { get; set; }
    public string Store { get; set; }
    public bool CheckAllStores { get; set; }
    public bool CheckIncludeRTDSTD { get; set; }
    public bool CheckExternalData { get; set; }
    public string VendorMG { get; set; }
    public string VendorSG { get; set; }
    public string VendorId { get; set; }
    [Display(Name = "Price")]
    public decimal VendorSalePrice { get; set; }
    [Display(Name = "Price")]
    public decimal NewVendorSalePrice { get; set; }
    public decimal VendorMSRP { get; set; }
    public bool VendorShowMSRP {
      get {
        // The check is strict: MSRP 10 and price 8 shows the MSRP, but equal prices hide it.
        return VendorMSRP > VendorSalePrice;
      }
    }
    public string VendorShowMSRPClass {
      get {
        // Returns "invisible" when the MSRP is not shown, and an empty class otherwise.
        return (VendorShowMSRP ? "" : "invisible");
      }
    }

    //for lic in query product
    public List<string> AllStores { get; set; }
    //dialog
    public bool ShowNoLicensesDialog { get; set; }

    public string LocationsTableName { get; set; }
    public DataTable Locations { get; set; }
  }
}
