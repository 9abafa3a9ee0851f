// Stand-in for the host's string getter: one typed item (quotes keep spaces in it).
namespace Rhino.Input.Custom
{
  public class GetString : GetBaseClass
  {
    public GetString() { }
    public GetResult Get()
    {
      return Read(item => { SetStringResult(item); return GetResult.String; });
    }
    /// <summary>The literal string: options are not looked for.</summary>
    public GetResult GetLiteralString()
    {
      ClearCommandOptions();
      return Get();
    }
  }
}
