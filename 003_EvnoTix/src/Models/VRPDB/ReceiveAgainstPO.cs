namespace EvnoTix.Models.VRPDB
{
    /// <summary>
    /// One item received against a PO (ReceiveAgainstPOViewModel.items); nothing fills it yet.
    /// </summary>
    public class ReceiveAgainstPO
    {
    }
}
