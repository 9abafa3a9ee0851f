namespace JalleZa.Api
{
    /// <summary>
    /// A group of an inventory. The client reads none of its fields, so the ones the service sends
    /// are skipped.
    /// </summary>
    public class InventoryGroup
    {
    }
}
