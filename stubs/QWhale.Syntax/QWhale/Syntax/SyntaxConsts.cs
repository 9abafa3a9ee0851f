// Stands in for QWhale.Syntax.SyntaxConsts, the editor-wide syntax settings.
namespace QWhale.Syntax
{
    public static class SyntaxConsts
    {
        public static int DefaultCompletionDelay = 500;
    }
}
