using System.ComponentModel.DataAnnotations;
using System.Collections.Generic;
using System;

namespace EvnoTix.Models.VRPDB
{
	/// <summary>
	/// Specifies properties required to receive items against a PO
	/// </summary>
	public class ReceiveAgainstPOViewModel : QueryViewModel
    {
		#region Properties
		// Store id
		public string StoreID { get; set; } = "";
		// Purchase order id
		public string PO { get; set; } = "";
		// Upc, item id, or vendor id
		public string Upc { get; set; }
		// Add to reduce the selected item's qty
		[Range(1, Int32.MaxValue, ErrorMessage = "The Quantity must be a number > 0")]
		public int Qty { get; set; } = 1;
		// Is true when adding to reduce the selected item's qty
		public bool IsReduceQty { get; set; }
		// Total Qty when user checks the Summary Only box
		public string TotalQty { get; set; }
		// Tells if Case
		public bool IsCase { get; set; }
		// The list of items received against a PO
		public List<ReceiveAgainstPO> items { get; set; } = new List<ReceiveAgainstPO>();
		// Question displayed after receiving last qty for an item
		public string YesNoQuestion { get; internal set; } = "";
		// Error message displayed when qty > remaining qty of item
		public string ErrorMessage { get; internal set; } = "";

		// Used to put incoming data on Po_receiving or Po_Receiving_Package
		public string RefNo { get; set; } = "";
		// Queue tags after receiving items against a PO
		public bool QueueTags { get; set; } = true;

		#endregion

		#region Constructors

		/// <summary>
		/// Passes appParams through unchanged; the grid line options read by GetTableClasses come
		/// from it.
		/// </summary>
		public ReceiveAgainstPOViewModel(System.Collections.Generic.Dictionary<string, string[]> appParams)
    : base(appParams)
    {
    }
		/// <summary>
		/// This leaves Params null, so GetTableClasses returns an empty string; the property
		/// initializers (Qty 1, QueueTags true, non-null items, empty StoreID, PO and RefNo) still
		/// run.
		/// </summary>
		public ReceiveAgainstPOViewModel()
    {
    }
		#endregion
  }
}
