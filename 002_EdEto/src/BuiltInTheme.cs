/*
 * Names three editor color themes plus an Unknown value.
 */
namespace Ed.Eto
{
    public enum BuiltInTheme
    {
        VisualStudioLight,
        VisualStudioDark,
        HighContrastBlack,
        Unknown
    }
}
