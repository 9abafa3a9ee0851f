namespace JalleZa.Api
{
    /// <summary>
    /// Sent by the service as a number; the numbers it sends pass through as they are.
    /// </summary>
    public enum ComponentUnitType
    {
    }
}
