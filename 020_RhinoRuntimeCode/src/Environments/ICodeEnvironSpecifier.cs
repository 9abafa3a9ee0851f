using Rhino.Runtime.Code.Text;

namespace Rhino.Runtime.Code.Environments
{
  /// <summary>
  /// Reads the environment a code names (venv, env directives) out of it.
  /// </summary>
  public interface ICodeEnvironSpecifier : ICodeSpecifier<EnvironSpecifierResult>, ICodeSpecifier
  {
  }
}
