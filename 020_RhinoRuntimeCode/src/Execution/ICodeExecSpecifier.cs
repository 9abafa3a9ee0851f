using Rhino.Runtime.Code.Text;

namespace Rhino.Runtime.Code.Execution
{
  /// <summary>
  /// Reads how a code asks to run (its exec directives) out of it.
  /// </summary>
  public interface ICodeExecSpecifier : ICodeSpecifier<ExecSpecifierResult>, ICodeSpecifier
  {
  }
}
