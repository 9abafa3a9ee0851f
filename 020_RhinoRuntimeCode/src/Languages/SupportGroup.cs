/*
 * Kinds of language support, numbered implicitly in declaration order.
 */
namespace Rhino.Runtime.Code.Languages;

public enum SupportGroup
{
    Diagnose,
    Format,
    Hover,
    Complete
}
