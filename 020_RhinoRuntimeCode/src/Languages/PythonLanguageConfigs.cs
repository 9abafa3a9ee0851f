/*
 * Context options that hold the Python language support settings.
 */
using Rhino.Runtime.Code.Execution;

namespace Rhino.Runtime.Code.Languages;

public class PythonLanguageConfigs : ContextOptions
{
  public PythonLanguageSupportConfigs Server { get; } = new PythonLanguageSupportConfigs();
}
