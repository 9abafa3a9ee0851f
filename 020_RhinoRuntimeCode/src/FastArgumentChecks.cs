/// <summary>
/// Argument checks the language files import statically; they call none yet.
/// </summary>
internal static class FastArgumentChecks
{
}
