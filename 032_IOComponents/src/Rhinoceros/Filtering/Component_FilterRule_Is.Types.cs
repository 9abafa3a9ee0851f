namespace IOComponents.Rhinoceros.Filtering
{
  public partial class Component_FilterRule_Is
  {
    /// <summary>
    /// Markers for the type aliases that test a state of the value rather than its type.
    /// </summary>
    static class Types
    {
      /// <summary>The key is not defined on the content.</summary>
      public interface IMissing { }
      /// <summary>The value is an empty collection.</summary>
      public interface IEmpty { }
      /// <summary>The value is null or an empty collection.</summary>
      public interface IVoid { }
      /// <summary>The value is a date without a time of day.</summary>
      public interface IPureDate { }
      /// <summary>The value is a time of day without a date.</summary>
      public interface IPureTime { }
    }
  }
}
