/*
 * A copy instruction holding only a path; Resolve always reports success.
 */
namespace Commands.Commands.ImportExportSettings;

public record struct SimpleCopy(string Path) : ICopyInstruction
{
    public readonly bool Resolve(string a)
    {
        return true;
    }
}
