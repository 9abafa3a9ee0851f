namespace Rhino.Runtime.Code.Execution
{
  /// <summary>
  /// A converter that also moves values between the runtime of a language and .NET (lists of a
  /// language engine into .NET lists and back, say).
  /// </summary>
  public interface IParamValueMarshaller : IParamValueConverter
  {
    object Marsh(ConvertDirection direction, object data);
  }
}
