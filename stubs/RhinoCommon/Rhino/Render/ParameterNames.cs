// Stand-in for the host's names of render content fields.
namespace Rhino.Render
{
  public static class ParameterNames
  {
    /// <summary>The fields of a physically based material.</summary>
    public static class PhysicallyBased
    {
      /// <summary>The base colour: the colour the simple material shows as its diffuse colour.</summary>
      public const string BaseColor = "base-color";
    }
  }
}
