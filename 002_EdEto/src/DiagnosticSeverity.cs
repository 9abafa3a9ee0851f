/*
 * Diagnostic severity levels, numbered from Error at zero to Hint at three.
 */
namespace Ed.Eto
{
    public enum DiagnosticSeverity
    {
        Error = 0,
        Warning = 1,
        Information = 2,
        Hint = 3
    }
}
